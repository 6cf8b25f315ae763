''' <summary>
''' Splash form that shows the product version and a status line, which any thread may update.
''' </summary>
Public Class Form_SplashNew

    Protected Delegate Sub UploadData(ByVal status As String)

    Private Sub Form_SplashNew_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Label_Version.Text = ("Version: " + System.Windows.Forms.Application.ProductVersion) & ""
        Me.Label_Status.Text = ""
        Me.Text = ""
    End Sub

    Public Sub SetSplashStatus(ByVal status As String)
        If Me.InvokeRequired Then
            ' A call from another thread re-runs this method on the form's UI thread, because the
            ' label may only be changed there.
            Invoke(New UploadData(AddressOf SetSplashStatus), status)
            Exit Sub
        End If

        Me.Label_Status.Text = status.Trim

    End Sub

End Class
