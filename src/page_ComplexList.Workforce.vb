Imports System.ComponentModel
Imports DDS

Partial Public Class page_ComplexList
    Inherits ui_Page_Template

    Private Sub Paint_Workforces(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)

        ' The row runs from dx to 5 pixels short of the visible clip's right edge and is one group
        ' height tall. Every call below draws inside this rectangle.
        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' The state defaults to True unless mGroupsState already holds one for this station's key,
        ' so a user's expand or collapse choice survives repaints. SetGroup then records the state
        ' again.
        Dim group_state As Boolean = True
        Dim group_key As String = station("key") & "_workforces"
        If mGroupsState.Contains(group_key) Then group_state = mGroupsState(group_key).state
        SetGroup(group_key, group_state, False)

        ' Drawing and hit-tracking happen only when the row meets the visible clip. dy is still
        ' advanced afterwards, so rows below keep their positions while this one is scrolled out
        ' of view.
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim groups() As uiTRACKED_ITEM = Nothing
            ' The fractional product is converted to Integer; e.g. a cell width of 100 gives 150 +
            ' 3 + 1 = 154.
            Dim col_width As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
            Dim col1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, col_width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim all_cols() As uiGROUP_COLUMN = Nothing

            ' description node
            Dim node As xml_node = station.Item("calculator.workforces")
            Dim state As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            Dim total_percent As Single = 0.0F
            ' Warnings are fetched up front; Nothing means the column gets no warning tooltip
            ' further down.
            Dim exclamations As Collection = GetStationWorkforceExclamations(station)

            ' Guarding on need > 0 avoids division by zero, and the ratio is capped so a surplus
            ' never shows above 100%. e.g. 150 of 200 gives "75% (150 / 200)", while 300 of 200
            ' gives "100% (300 / 200)".
            If node.Item("need") > 0 Then
                total_percent = station.Item("workexist") / node.Item("need")
                If total_percent > 1.0F Then total_percent = 1.0F
            End If
            col1.Font = uiF_BOLD
            col1.Text = Format(total_percent, "##0%") & " (" & station.Item("workexist") & " / " & node.Item("need") & ")"
            ' Cases are tested in order, so zero workers is caught before the below-need case. 0
            ' of 200 is red with the exclamation icon, 150 of 200 is orange with the icon, and 200
            ' or more is green, or black when need or production is zero.
            Select Case station.Item("workexist")
                Case 0
                    If node.Item("need") > 0 Then
                        col1.ForeColor = Color.Red
                        state = uiSTYLES_STATE_ICON.ProductionExclamation
                    Else
                        col1.ForeColor = Color.Black
                    End If
                Case Is < node.Item("need")
                    col1.ForeColor = Color.Orange
                    state = uiSTYLES_STATE_ICON.ProductionExclamation
                Case Else
                    col1.ForeColor = Color.Green
                    If node.Item("need") = 0 Or station.Item("calculator.production") = 0 Then col1.ForeColor = Color.Black
            End Select
            ' A zero need overrides every colour chosen above, so 0 of 0 ends gray rather than
            ' black.
            If node.Item("need") = 0 Then col1.ForeColor = Color.Gray
            Dim buttons() As String = Nothing
            ' Increase, decrease and edit buttons are offered only when there is a need to fill.
            If node.Item("need") > 0 Then buttons = New String() {"button_increase", "button_decrease", "button_edit"}
            ' An unused workforce wins over everything above: gray text, the Unused icon and no
            ' buttons.
            If station.Item("workunused") = 1 Then
                col1.ForeColor = Color.Gray
                state = uiSTYLES_STATE_ICON.Unused
                buttons = Nothing
            End If

            all_cols = {col1}
            Dim label As String = Languages.GetText("{1001,9415}")
            ' With no per-race child nodes there is nothing to expand, so a plain item is drawn
            ' and the buttons are dropped even when need is positive. Otherwise a collapsible
            ' caption carries the buttons.
            If station.Item("calculator.workforces").Nodes.Count = 0 Then
                buttons = Nothing
                groups = uiDraw_GroupItem(True, label, all_cols, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, False, False, buttons, Nothing, state, Nothing, Nothing, True)
            Else
                groups = uiDraw_GroupCaption(True, label, all_cols, group_state, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, buttons, False, False, False, state, Nothing, Nothing)
            End If

            ' Only items added to mTrackedItems become hoverable or clickable; item styles not
            ' matched here are drawn but not tracked.
            For Each item As uiTRACKED_ITEM In groups
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' The collapser carries the group key and current state so a click can
                        ' toggle this station's workforce group.
                        item.Tag = New uiGROUP(group_key, group_state, Nothing, Nothing)
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Dim cparam() As Object = {station, "workexist"}
                        ' Tips and a new ToolTip are assigned only while mHoldButton is False.
                        If mHoldButton = False Then
                            If item.Tag = "button_decrease" Then item.Tip = Languages.GetText("{1001,6702}: {1001,9415}").Trim
                            If item.Tag = "button_increase" Then item.Tip = Languages.GetText("{1001,3106}: {1001,9415}").Trim
                            If item.Tag = "button_edit" Then item.Tip = Languages.GetText("{1001,3105}: {1001,9415}").Trim
                            item.ToolTip = New ToolTip
                        End If
                        ' The tag becomes a pair: the button name, then {station, "workexist"}.
                        ' Whoever handles the tracked item therefore gets both the button and the
                        ' station field it acts on.
                        item.Tag = {item.Tag, cparam}
                        item.BackColor = mGroupBackColor
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.Text
                        ' Text items without a tip are left untracked.
                        If item.Tip.Length = 0 Then Continue For
                        item.ToolTip = New ToolTip
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' The column becomes a tracked text item with an active tooltip only when
                        ' there are warnings. Its tag is cleared because it no longer acts as a
                        ' column.
                        If exclamations Is Nothing Then Continue For
                        SetStateTooltipCallback(item, station, exclamations)
                        item.Style = uiSTYLES_TRACKED_ITEM.Text
                        item.ToolTip.Active = True
                        item.Tag = Nothing
                        mTrackedItems.Add(item)

                End Select
            Next
        End If

        ' Advancing the ByRef dy is how the caller stacks rows one below another.
        dy += rect.Height

        ' Per-race rows are drawn only when the stored group state is False. Each is indented by
        ' one cell height, and each advances dy itself.
        If group_state = False Then
            ' Keying by translated race name lists the rows alphabetically in the current
            ' language. SortedList.Add throws ArgumentException if two work units translate to the
            ' same name.
            Dim all_workunits As New SortedList(Of String, xml_node)
            For Each node As xml_node In station.Item("calculator.workforces").Nodes
                Dim race_node As xml_node = Races(node.Item("race"))
                Dim race_label As String = Languages.GetText(race_node.Item("name"))
                all_workunits.Add(race_label, node)
            Next
            For Each item As KeyValuePair(Of String, xml_node) In all_workunits
                Paint_Workforce(g, dx + uiSIZE_CELL_HEIGHT, dy, station, item.Value)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Draws one race's line under the workforce group: its current value against the work unit's
    ''' amount, with increase and decrease buttons but no edit button.
    ''' </summary>
    Private Sub Paint_Workforce(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node, ByVal workunit As xml_node)

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim groups() As uiTRACKED_ITEM = Nothing
            Dim col_width As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
            Dim col1 As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_CENTER, mBackColor, mForeColor, col_width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim all_cols() As uiGROUP_COLUMN = Nothing

            ' These exits return before dy is advanced at the end, so no height is reserved for
            ' the row.
            If (station Is Nothing) Or (workunit Is Nothing) Then Exit Sub

            ' description node
            If station.Item("calculator.workforces") Is Nothing Then Exit Sub

            Dim race_id As String = workunit.Item("race")
            Dim race_label As String = Languages.GetText(Races(race_id)("name"))
            Dim max As Integer = workunit.Item("amount")
            Dim value As Integer = workunit.Item("value")
            Dim buttons() As String = {"button_increase", "button_decrease"}


            ' The format puts literal spaces between digit groups, and Trim drops the leading ones
            ' left by shorter numbers; e.g. 1234 of 5000 shows "1 234 / 5 000".
            col1.Text = Format(value, "### ### ### ##0").Trim & " / " & Format(max, "### ### ### ##0").Trim
            all_cols = {col1}

            groups = uiDraw_GroupItem(True, race_label, all_cols, g, rect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, buttons, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            If groups IsNot Nothing Then
                For Each item As uiTRACKED_ITEM In groups
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            ' Food warnings depend on the race and on the value shown, so they are
                            ' fetched separately for each row.
                            Dim exclamations As Collection = GetStationFoodExclamations(station, race_id, value)
                            If exclamations Is Nothing Then Continue For
                            SetStateTooltipCallback(item, station, exclamations)
                            item.Style = uiSTYLES_TRACKED_ITEM.Text
                            item.ToolTip.Active = True
                            item.Tag = Nothing
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            ' The field key adds the race id to "workexist ", which keeps a
                            ' per-race adjustment apart from the station-wide "workexist" key used
                            ' by the group buttons.
                            Dim cparam() As Object = {station, "workexist " & race_id}
                            If mHoldButton = False Then
                                If item.Tag = "button_decrease" Then item.Tip = Languages.GetText("{1001,6702}: {1001,9415}").Trim
                                If item.Tag = "button_increase" Then item.Tip = Languages.GetText("{1001,3106}: {1001,9415}").Trim
                                item.ToolTip = New ToolTip
                            End If
                            item.Tag = {item.Tag, cparam}
                            item.BackColor = mBackColor
                            mTrackedItems.Add(item)

                    End Select
                Next
            End If
        End If

        ' increase dy by height
        dy += rect.Height

    End Sub

    ''' <summary>
    ''' Draws the drone row: max and value from GetStationUnits, colour-coded, with that call's
    ''' warnings shown as a tooltip.
    ''' </summary>
    Private Sub Paint_Drones(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim drones_max As Integer = station.Item("calculator.drones_max")

            Dim col_width As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
            Dim col1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, col_width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim all_cols() As uiGROUP_COLUMN = Nothing
            Dim max, value As Long
            ' Both counts start at zero and the warnings at Nothing, so anything GetStationUnits
            ' leaves unset reads as zero or as no warnings.
            max = 0 : value = 0


            Dim exclamations As Collection = Nothing
            GetStationUnits(station, max, value, exclamations)

            col1.BackColor = mBackColor

            If (TypeOf (station.Item("parent")) IsNot xml_node) Then col1.ForeColor = Color.Gray
            col1.Font = uiF_BOLD
            col1.Text = max & " / " & value

            ' Later assignments win: green, then orange when max is below value, red when max is
            ' 0, gray when value is 0, and blue whenever parent is not an xml_node. e.g. 3 / 5 is
            ' orange, 0 / 5 is red, and 0 / 0 is gray.
            col1.ForeColor = Color.Green
            If max < value Then col1.ForeColor = Color.Orange
            If max = 0 Then col1.ForeColor = Color.Red
            If value = 0 Then col1.ForeColor = Color.Gray
            If (TypeOf (station.Item("parent")) IsNot xml_node) Then col1.ForeColor = Color.Blue


            all_cols = {col1}

            ' This row has no buttons, so only the warning column and text items with tips are
            ' tracked.
            Dim groups() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,8}"), all_cols, g, rect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            For Each item As uiTRACKED_ITEM In groups
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If exclamations Is Nothing Then Continue For
                        SetStateTooltipCallback(item, station, exclamations)
                        item.Style = uiSTYLES_TRACKED_ITEM.Text
                        item.ToolTip.Active = True
                        item.Tag = Nothing
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length = 0 Then Continue For
                        item.ToolTip = New ToolTip
                        mTrackedItems.Add(item)

                End Select
            Next
        End If

        dy += rect.Height

    End Sub


    ''' <summary>
    ''' Draws the radar range row from module_Station.Analyzer_Station_Radar, with no buttons or
    ''' state icon.
    ''' </summary>
    Private Sub Paint_RadarRange(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim col_width As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
            Dim col1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, col_width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim all_cols() As uiGROUP_COLUMN = Nothing

            col1.BackColor = mBackColor
            col1.Font = uiF_BOLD
            ' The range is divided by 1000, formatted with grouped digits and followed by
            ' translated unit text; e.g. 45000 shows "45" plus the unit.
            col1.Text = Format(module_Station.Analyzer_Station_Radar(station) / 1000, "### ### ### ##0").Trim & Languages.GetText(" {1001,108}")

            all_cols = {col1}

            Dim groups() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,2426}"), all_cols, g, rect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            For Each item As uiTRACKED_ITEM In groups
                Select Case item.Style
                    ' Only text items that carry a tip get a ToolTip and are tracked.
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length = 0 Then Continue For
                        item.ToolTip = New ToolTip
                        mTrackedItems.Add(item)

                End Select
            Next
        End If

        ' dy advances even when the row lies outside the clip, so the layout below stays fixed.
        dy += rect.Height
    End Sub


End Class
