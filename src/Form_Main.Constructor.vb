Imports System
Imports System.ComponentModel
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Windows.Forms

Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form


#Region "Fields - X4 Complexes"


#End Region


#Region "Fields - maps"

#End Region


#Region "Fields - Military"

    Private mEventEnabled As Boolean = True

#End Region


#Region "Fields - Misc. features"


#End Region


#Region "Fields - Threads"


#End Region



    ''' <summary>
    ''' The culture is set before InitializeComponent so that values formatted while the controls
    ''' are built already use the decimal point.
    ''' </summary>
    Sub New()

        ' calling this to make sure that this thread is set to us-en (formats numbers to have decimal point etc.)
        ' always, even if system settings are different.
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("en-us")
        Globalization.CultureInfo.CurrentUICulture = Globalization.CultureInfo.GetCultureInfo("en-us")
        ' The Default... cultures apply to threads started later, such as the task operation
        ' thread, so setting only the current culture would leave those threads on the system
        ' number format.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = Globalization.CultureInfo.GetCultureInfo("en-us")
        Globalization.CultureInfo.DefaultThreadCurrentUICulture = Globalization.CultureInfo.GetCultureInfo("en-us")

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

End Class
