''' <summary>
''' Shows a construction plan before it is exported: its entries in a page_ConstructionPlan, and
''' its name and description for editing.
''' </summary>
Public Class form_ContructionPlanEditor
    Private mResult As DialogResult
    Private mPlan As xml_node
    Private mConstructionPlan As page_ConstructionPlan

    ''' <summary>
    ''' Shows the form modally for the plan and blocks until it closes; it returns mResult, not the
    ''' value from the parameterless ShowDialog. Only OK writes the name and description back.
    ''' </summary>
    Public Overloads Function ShowDialog(plan As xml_node) As DialogResult
        Me.Font = ui_draw.uiF_NORMAL
        Button_OK.Text = module_translate.Languages.GetText("{101,1}")
        Button_Cancel.Text = module_translate.Languages.GetText("{101,2}")
        Label_Name.Text = module_translate.Languages.GetText("{1001,2809}:")
        Label_Description.Text = module_translate.Languages.GetText("{1001,2404}:")
        Text = module_translate.Languages.GetText("{1001,7969}").Trim
        ' Reset on every call so that closing by the title bar or Cancel reports Cancel.
        mResult = DialogResult.Cancel

        mPlan = plan
        TextBox_Name.Text = CStr(plan("name"))
        TextBox_Description.Text = CStr(plan("description"))
        ' Created once and reused on later calls.
        If mConstructionPlan Is Nothing Then mConstructionPlan = New page_ConstructionPlan(Panel_Plan, Scroll_Plan, Nothing)
        mConstructionPlan.Plan = plan
        Me.ShowDialog()
        Return mResult
    End Function


    Private Sub Button_OK_Click(sender As Object, e As EventArgs) Handles Button_OK.Click
        mPlan("name") = TextBox_Name.Text.Trim
        ' An empty description is left out of the plan, as GetConstructionPlan does for a station
        ' without a note.
        If TextBox_Description.Text.Trim.Length > 0 Then
            mPlan("description") = TextBox_Description.Text.Trim
        ElseIf mPlan.Attributes.Contains("description") Then
            mPlan.Attributes.Remove("description")
        End If
        mResult = DialogResult.OK
        Me.Close()
    End Sub


    Private Sub Button_Cancel_Click(sender As Object, e As EventArgs) Handles Button_Cancel.Click
        Me.Close()
    End Sub


End Class
