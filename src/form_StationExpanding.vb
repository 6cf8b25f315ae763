''' <summary>
''' Shows a station in a page_StationExpanding, hosted on the form's panel and scrollbar, as a modal
''' dialog. ShowDialog(station) presets the result to Cancel, assigns the station and blocks. Only
''' the OK button changes the result, and callers read Expandings after the dialog closes.
''' </summary>
Public Class form_StationExpanding
    Private mResult As DialogResult
    Private WithEvents mStationExpanding As page_StationExpanding

    ''' <summary>
    ''' Shows the form modally for the station and blocks until it closes; it returns mResult,
    ''' not the value from the parameterless ShowDialog.
    ''' </summary>
    Public Overloads Function ShowDialog(station As xml_node) As DialogResult
            Me.Font = ui_draw.uiF_NORMAL
            Button_OK.Text = module_translate.Languages.GetText("{101,1}")
            Button_Cancel.Text = module_translate.Languages.GetText("{101,2}")
            Text = module_translate.Languages.GetText("{30188,24}").Trim
            ' Reset on every call, so closing by Cancel or the window's close box reports Cancel.
            mResult = DialogResult.Cancel

            ' The page is created once and reused on later calls, and only its Station is
            ' replaced.
            If mStationExpanding Is Nothing Then mStationExpanding = New page_StationExpanding(Panel_Expanding, Scroll_Expanding, Nothing)
            mStationExpanding.Station = station
            Me.ShowDialog()
            Return mResult

    End Function


    Public ReadOnly Property Expandings As xml_node
        Get
            Dim mExpandings As xml_node = Nothing
            ' Returns Nothing until the first ShowDialog call has created the page.
            If mStationExpanding IsNot Nothing Then
                mExpandings = mStationExpanding.Expandings
            End If
            Return mExpandings
        End Get
    End Property


    Private Sub Button_OK_Click(sender As Object, e As EventArgs) Handles Button_OK.Click
        mResult = DialogResult.OK
        Me.Close()
    End Sub


    Private Sub Button_Cancel_Click(sender As Object, e As EventArgs) Handles Button_Cancel.Click
        Me.Close()
    End Sub


End Class
