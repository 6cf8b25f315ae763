Imports System.Runtime.InteropServices

''' <summary>
''' Calls into the Windows API that the forms need beside Windows Forms.
''' </summary>
Public Class WindowsApi

    <StructLayout(LayoutKind.Sequential)>
    Private Structure FLASHWINFO
        Public cbSize As UInteger
        Public hwnd As IntPtr
        Public dwFlags As UInteger
        Public uCount As UInteger
        Public dwTimeout As UInteger
    End Structure

    Private Const FLASHW_CAPTION As UInteger = 1
    Private Const FLASHW_TRAY As UInteger = 2

    <DllImport("user32.dll")>
    Private Shared Function FlashWindowEx(ByRef pwfi As FLASHWINFO) As Boolean
    End Function

    ''' <summary>
    ''' Flashes the window's caption and/or its taskbar button count times. Only Windows has a
    ''' taskbar to flash; elsewhere nothing happens.
    ''' </summary>
    Public Shared Sub FlashWindow(ByVal hwnd As IntPtr, ByVal caption As Boolean, ByVal tray As Boolean, ByVal count As Integer)
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return
        Dim info As New FLASHWINFO
        info.cbSize = CUInt(Marshal.SizeOf(info))
        info.hwnd = hwnd
        info.dwFlags = If(caption, FLASHW_CAPTION, 0UI) Or If(tray, FLASHW_TRAY, 0UI)
        info.uCount = CUInt(count)
        FlashWindowEx(info)
    End Sub

End Class
