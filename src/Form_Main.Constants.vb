Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Threading
Imports X4Builder.ui_draw
Imports X4Builder.SoundFX

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form

#Region "Constants"

    ''' <summary>
    ''' Current Beta Version label
    ''' </summary>
    Public Const BetaVersion As String = ""

    ''' <summary>
    ''' Secret Code
    ''' </summary>
    Const mSecretCode As String = "ANDRON"

#End Region

#Region "Properties"






    ''' <summary>
    ''' Drop List Highloght
    ''' </summary>
    Private WithEvents mDropList As Form_DropList

#End Region

#Region "File Watcher"

#End Region

#Region "Animator"

#End Region

#Region "Complex Threads"

#End Region

    'Required by the Windows Form Designer

End Class
