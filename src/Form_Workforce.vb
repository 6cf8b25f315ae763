Public Class Form_Workforce

    ' NOTE: Wenn Änderungen an dieser Datei vorgenommen werden, 
    '  die generische Übersetzung der Applikation aktualisieren 
    '  in den Ressourcen. Um die aktuelle Übersetzungsdatei zu generieren, 
    '  Visualstudio starten mit geöffneter Form und oben in Menü "Extras"
    '  "Übersetzung generieren" klicken.

    Private mValue As Integer = 0
    Private mMax As Integer = 0
    Private mMin As Integer = 0
    Private mResult As DialogResult

    ''' <summary>
    ''' Shows the dialog modally starting at val and returns OK only via OK or Enter; Value then
    ''' holds the accepted number.
    ''' </summary>
    Public ReadOnly Property ShowPan(ByVal val As Integer, ByVal max As Integer, ByVal caption As String, Optional ByVal min As Integer = 0) As DialogResult
        Get
            mValue = val
            mMax = max
            mMin = min
            Me.Text = Languages.GetText(caption)
            ' The bounds must be set first, because this assignment runs the range check in
            ' TextChanged.
            Me.TextBox_Value.Text = val
            Me.Label_Max.Text = Languages.GetText("{1001,19}: ") & max.ToString
            mResult = Windows.Forms.DialogResult.Cancel
            Me.ShowDialog()
            Return mResult
        End Get
    End Property

    Public ReadOnly Property Value As String
        Get
            Return mValue
        End Get
    End Property

    Private Sub Form_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' NOTE: Wenn Änderungen an dieser Datei vorgenommen werden, 
        '  die generische Übersetzung der Applikation aktualisieren 
        '  in den Ressourcen.

        Me.Font = ui_draw.uiF_NORMAL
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

    Private Sub TextBox_Value_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox_Value.KeyPress
        ' Only digits and control keys pass, so no minus sign can be typed.
        If ((Char.IsNumber(e.KeyChar) = False) AndAlso (Char.IsControl(e.KeyChar) = False)) Then
            e.Handled = True
        ElseIf e.KeyChar = vbCr Then
            e.Handled = True
            Button_OK_Click(sender, Nothing)
        End If
    End Sub

    Private Sub TextBox_Value_TextChanged(sender As Object, e As EventArgs) Handles TextBox_Value.TextChanged
        Dim newValue As Integer = mValue
        If Integer.TryParse(sender.Text, newValue) Then
            ' With max 50, typing 7 after 5 gives 57, so the box reverts to 5.
            If (newValue >= mMin) And (newValue <= mMax) Then
                mValue = newValue
            Else
                sender.Text = mValue
            End If
        ElseIf sender.Text.Length = 0 Then
            ' A cleared box falls back to the minimum, so it never stays blank.
            mValue = mMin
            sender.Text = mValue
        End If
    End Sub
End Class
