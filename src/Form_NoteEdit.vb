Public Class Form_NoteEdit

    ' NOTE: Wenn Änderungen an dieser Datei vorgenommen werden, 
    '  die generische Übersetzung der Applikation aktualisieren 
    '  in den Ressourcen. Um die aktuelle Übersetzungsdatei zu generieren, 
    '  Visualstudio starten mit geöffneter Form und oben in Menü "Extras"
    '  "Übersetzung generieren" klicken.

    Private mNote As String = ""
    Private mResult As DialogResult

    ''' <summary>
    ''' Shows the dialog modally with the given note, Nothing showing as an empty box, and returns
    ''' OK only after the OK button.
    ''' </summary>
    Public ReadOnly Property Item(ByVal note As String) As DialogResult
        Get
            If note IsNot Nothing Then
                Me.TextBox_Note.Text = note
            Else
                Me.TextBox_Note.Text = ""
            End If
            ' Reset before each showing so Escape or the close box report Cancel, not an earlier
            ' OK.
            mResult = Windows.Forms.DialogResult.Cancel
            Me.ShowDialog()
            Return mResult
        End Get
    End Property

    Public ReadOnly Property Note As String
        Get
            ' An empty box comes back as Nothing, mirroring how Nothing is loaded.
            If Me.TextBox_Note.Text.Length > 0 Then Return Me.TextBox_Note.Text
            Return Nothing
        End Get
    End Property

    Private Sub Form_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Me.Font = ui_draw.uiF_NORMAL
        Me.Text = Languages.GetText("{1001,3105}: {1001,2404}")
        Me.Button_OK.Text = Languages.GetText("{101,1}")
        Me.Button_Cancel.Text = Languages.GetText("{101,2}")
    End Sub

    Private Sub Button_OK_Click(sender As Object, e As EventArgs) Handles Button_OK.Click
        mResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Button_Cancel_Click(sender As Object, e As EventArgs) Handles Button_Cancel.Click
        Me.Close()
    End Sub
End Class
