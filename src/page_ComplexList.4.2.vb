' Paints the workforce, drone and radar rows that appear under each station in the complex list.
' Every painter takes the Graphics, an x offset and a ByRef y offset. It draws only when its row
' overlaps the visible clip, but it advances dy by the row height either way, so the rows below
' keep their positions while scrolling. Each drawing call returns tracked items, and the painter
' registers them in mTrackedItems. Before registering, buttons get a station-and-field tag, and
' columns that have exclamations become tooltip-bearing text items. The workforce header reads its
' collapsed state from mGroupsState and, when expanded, calls Paint_Workforce once per race.
Imports System.Drawing
Imports System.Windows.Forms
Imports X4Builder.ui_draw
Imports X4Builder.module_faction
Imports X4Builder.module_icon
Imports X4Builder.module_language
Imports X4Builder.module_loca
Imports X4Builder.module_sector
Imports X4Builder.module_translate
Imports X4Builder.module_Sector.XMD
Imports X4Builder.module_Station
Imports X4Builder.module_xml
Imports X4Builder.modules_game_functions
Imports X4Builder.modules_icon


Partial Public Class page_ComplexList
    Inherits ui_Page_Template

#Region "Paint Functions"

#Region "WorkForces"
    ''' <summary>
    ''' Draws the workforce header row for a station, colour-coded by staffed versus needed workers.
    ''' If the group is expanded, it then draws one indented child row per race through
    ''' Paint_Workforce.
    ''' </summary>
    Private Sub Paint_Workforces(ByVal g As Graphics,
                             ByVal dx As Integer, ByRef dy As Integer,
                             ByVal station As xml_node)
        '###############################

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' A group missing from mGroupsState defaults to True, which is the collapsed state: child
        ' rows are only drawn when group_state is False.
        Dim group_state As Boolean = True
        ' The key is built from the station key, so every station keeps its own workforce collapse
        ' state.
        Dim group_name As String = station("key") & "_workforces"
        If mGroupsState.Contains(group_name) Then group_state = mGroupsState(group_name).state
        ' SetGroup runs before the visibility test, so the group is registered even when the
        ' header is scrolled off screen.
        SetGroup(group_name, group_state, False)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim StationFood_items As uiTRACKED_ITEM() = Nothing
            ' Column defs ------------------------------
            Dim _CWidth As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
            ' _CWidth becomes an Integer through VB rounding (round half to even), so a half from
            ' the 1.5 factor may round either way.
            Dim col_caption_def As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, _CWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim col_defs As uiGROUP_COLUMN() = Nothing


            Dim workforces As xml_node = station("calculator.workforces")
            Dim StateIcon As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            Dim work_ratio As Single = 0.0
            Dim exclamations As Collection = GetStationWorkforceExclamations(station)

            ' The ratio is only computed when need is positive, which avoids division by zero. It
            ' is capped at 1, so overstaffing shows 100%. Example: 150 present and 200 needed
            ' gives "75% (150 / 200)", while 300 present and 200 needed gives "100% (300 / 200)".
            If workforces("need") > 0 Then
                work_ratio = station("workexist") / workforces("need")
                If work_ratio > 1 Then work_ratio = 1
            End If

            col_caption_def.Font = uiF_BOLD
            col_caption_def.Text = Format(work_ratio, "##0%") & " (" & station("workexist") & " / " & workforces("need") & ")"
            ' Case 0 is tested first, so an empty station never reaches the "< need" branch. Red
            ' with an exclamation icon means workers are needed but none are present. Orange means
            ' the station is partly staffed. Green means it is fully staffed, but turns black when
            ' nothing is needed or production is zero.
            Select Case station("workexist")
                Case 0
                    If workforces("need") > 0 Then
                        col_caption_def.ForeColor = Color.Red
                        StateIcon = uiSTYLES_STATE_ICON.ProductionExclamation
                    Else
                        col_caption_def.ForeColor = Color.Black
                    End If
                Case Is < workforces("need")
                    col_caption_def.ForeColor = Color.Orange
                    StateIcon = uiSTYLES_STATE_ICON.ProductionExclamation
                Case Else
                    col_caption_def.ForeColor = Color.Green
                    If workforces("need") = 0 Or station("calculator.production") = 0 Then col_caption_def.ForeColor = Color.Black
            End Select

            ' A station needing no workers is always shown gray, which overrides the branch above.
            If workforces("need") = 0 Then col_caption_def.ForeColor = Color.Gray

            Dim buttons As String() = Nothing

            ' Increase, decrease and edit buttons are only offered when workers are actually
            ' needed.
            If workforces("need") > 0 Then buttons = {"button_increase", "button_decrease", "button_edit"}

            ' A station flagged workunused overrides both the colour and the icon, and removes
            ' every button.
            If station("workunused") = 1 Then
                col_caption_def.ForeColor = Color.Gray
                StateIcon = uiSTYLES_STATE_ICON.Unused
                buttons = Nothing
            End If

            col_defs = {col_caption_def}
            Dim caption As String = Languages.GetText("{1001,9415}")
            ' With no per-race nodes there is nothing to expand, so the row is drawn as a plain
            ' item without a collapser or buttons. Otherwise it is drawn as a collapsible group
            ' caption.
            If station("calculator.workforces").Nodes.Count = 0 Then
                buttons = Nothing
                StationFood_items = uiDraw_GroupItem(True, caption, col_defs, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, False, False, buttons, Nothing, StateIcon, Nothing, Nothing, True)
            Else
                StationFood_items = uiDraw_GroupCaption(True, caption, col_defs, group_state, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, buttons, False, False, False, StateIcon, Nothing, Nothing)
            End If


            For Each item In StationFood_items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' The collapser is given a uiGROUP carrying the group name and its current
                        ' state, so a click can flip the entry stored in mGroupsState.
                        item.Tag = New uiGROUP(group_name, group_state, Nothing, Nothing)
                        mTrackedItems.Add(item)
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        ' Buttons are tagged with the station and the "workexist" field, so a
                        ' button press knows which value to change.
                        Dim LvTag As Object() = {station, "workexist"}
                        ' Tooltip text and ToolTip objects are only rebuilt while no button is
                        ' being held.
                        If Not mHoldButton Then
                            If item.Tag = "button_decrease" Then item.Tip = Languages.GetText("{1001,6702}: {1001,9415}").Trim
                            If item.Tag = "button_increase" Then item.Tip = Languages.GetText("{1001,3106}: {1001,9415}").Trim
                            If item.Tag = "button_edit" Then item.Tip = Languages.GetText("{1001,3105}: {1001,9415}").Trim
                            item.ToolTip = New ToolTip
                        End If
                        ' The tag is replaced with {buttonName, {station, field}}, so the plain
                        ' button name is no longer the whole tag after this line.
                        item.Tag = {item.Tag, LvTag}
                        item.BackColor = mGroupBackColor
                        mTrackedItems.Add(item)
                    Case uiSTYLES_TRACKED_ITEM.Text
                        ' A text item is only tracked when it has tooltip text. A zero length
                        ' counts as False.
                        If item.Tip.Length Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' A status column with exclamations is converted into a text item whose
                        ' tooltip is built by the state callback. Its tag is cleared so it is no
                        ' longer treated as a column.
                        If exclamations IsNot Nothing Then
                            Me.SetStateTooltipCallback(item, station, exclamations)
                            item.Style = uiSTYLES_TRACKED_ITEM.Text
                            item.ToolTip.Active = True
                            item.Tag = Nothing
                            mTrackedItems.Add(item)
                        End If
                End Select

            Next

        End If

        ' The header height is added whether or not the row was drawn.
        dy += rect.Height
        '################################################

        If group_state = False Then

            ' The per-race rows are ordered alphabetically by localized race name. SortedList.Add
            ' throws if two work units resolve to the same name, so each race name must be unique
            ' within a station.
            Dim sorted As New SortedList(Of String, xml_node)
            For Each workunit As xml_node In station("calculator.workforces").Nodes
                Dim race As xml_node = Races(workunit("race"))
                Dim racegroup_name = Languages.GetText(race("name"))
                sorted.Add(racegroup_name, workunit)
            Next

            For Each item In sorted
                ' Each child row is indented by one cell height and advances the same dy.
                Paint_Workforce(g, dx + uiSIZE_CELL_HEIGHT, dy, station, item.Value)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Draws one race row of a station's workforce as "value / amount", with increase and decrease
    ''' buttons bound to that race.
    ''' </summary>
    Private Sub Paint_Workforce(ByVal g As Graphics,
                             ByVal dx As Integer, ByRef dy As Integer,
                             ByVal station As xml_node, ByVal workunit As xml_node)
        '###############################

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim Items As uiTRACKED_ITEM() = Nothing
            ' Column defs ------------------------------
            Dim _CWidth As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
            Dim col_caption_def As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_CENTER, mBackColor, mForeColor, _CWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim col_defs As uiGROUP_COLUMN() = Nothing

            ' These guards sit inside the visibility test and return before dy is advanced, so an
            ' invalid row takes up no space.
            If station Is Nothing Or workunit Is Nothing Then Exit Sub
            If station("calculator.workforces") Is Nothing Then Exit Sub

            Dim race_id As String = workunit("race")
            Dim factionName As String = Languages.GetText(Races(race_id)("name"))
            Dim amount As Integer = workunit("amount")
            Dim value As Integer = workunit("value")
            Dim buttons As String() = {"button_increase", "button_decrease"}

            ' The format groups digits with spaces, and Trim removes the padding left by unused
            ' placeholders. For example, 12500 becomes "12 500".
            col_caption_def.Text = Format(value, "### ### ### ##0").Trim & " / " & Format(amount, "### ### ### ##0").Trim

            col_defs = {col_caption_def}
            Items = uiDraw_GroupItem(True, factionName, col_defs, g, rect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, buttons, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            If Items IsNot Nothing Then
                For Each item In Items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            ' Appending the race id to the field name lets the button handler
                            ' adjust the workforce of this one race.
                            Dim LvTag As Object() = {station, "workexist " & race_id}
                            If Not mHoldButton Then
                                If item.Tag = "button_decrease" Then item.Tip = Languages.GetText("{1001,6702}: {1001,9415}").Trim
                                If item.Tag = "button_increase" Then item.Tip = Languages.GetText("{1001,3106}: {1001,9415}").Trim
                                item.ToolTip = New ToolTip
                            End If
                            item.Tag = {item.Tag, LvTag}
                            item.BackColor = mBackColor
                            mTrackedItems.Add(item)
                        Case uiSTYLES_TRACKED_ITEM.Text
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            ' Exclamations here are computed per race from the row's value, unlike
                            ' the header, which uses the station-wide workforce exclamations.
                            Dim exclamations As Collection = GetStationFoodExclamations(station, race_id, value)
                            If exclamations IsNot Nothing Then
                                Me.SetStateTooltipCallback(item, station, exclamations)
                                item.Style = uiSTYLES_TRACKED_ITEM.Text
                                item.ToolTip.Active = True
                                item.Tag = Nothing
                                mTrackedItems.Add(item)
                            End If
                    End Select
                Next

            End If

        End If
        ' This runs for on-screen and off-screen rows alike.
        dy += rect.Height
        '################################################
    End Sub
#End Region

    ''' <summary>
    ''' Draws a single drone row with the station's unit count against its maximum. No buttons are
    ''' passed, so only text and status columns are registered.
    ''' </summary>
    Private Sub Paint_Drones(ByVal g As Graphics,
                             ByVal dx As Integer, ByRef dy As Integer,
                             ByVal station As xml_node)
        '###############################

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim _drones_max As Integer = station("calculator.drones_max")

            ' Column defs ------------------------------
            Dim _CWidth As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
            Dim col_caption_def As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, _CWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim col_defs As uiGROUP_COLUMN() = Nothing

            Dim _units_count As Long = 0
            Dim _units_max As Long = 0

            Dim exclamations As Collection = Nothing

            ' GetStationUnits fills the count, the maximum and the exclamations through ByRef
            ' arguments.
            Call GetStationUnits(station, _units_count, _units_max, exclamations)

            col_caption_def.BackColor = mBackColor
            If Not TypeOf station("parent") Is xml_node Then col_caption_def.ForeColor = Color.Gray
            col_caption_def.Font = uiF_BOLD
            col_caption_def.Text = _units_count & " / " & _units_max
            ' The later checks overwrite the colour in order, so the last matching rule wins.
            ' Example: 3/5 is orange, 0/5 is red, 0/0 is gray, and any station without a parent
            ' xml_node is blue regardless of its counts.
            col_caption_def.ForeColor = Color.Green
            If _units_count < _units_max Then col_caption_def.ForeColor = Color.Orange
            If _units_count = 0 Then col_caption_def.ForeColor = Color.Red
            If _units_max = 0 Then col_caption_def.ForeColor = Color.Gray
            If Not TypeOf station("parent") Is xml_node Then col_caption_def.ForeColor = Color.Blue

            col_defs = {col_caption_def}

            Dim DB_items As uiTRACKED_ITEM() = uiDraw_GroupItem(True, Languages.GetText("{1001,8}"), col_defs, g, rect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            For Each item In DB_items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If exclamations IsNot Nothing Then
                            Me.SetStateTooltipCallback(item, station, exclamations)
                            item.Style = uiSTYLES_TRACKED_ITEM.Text
                            item.ToolTip.Active = True
                            item.Tag = Nothing
                            mTrackedItems.Add(item)
                        End If
                End Select
            Next
        End If

        dy += rect.Height
        '################################################
    End Sub
    ''' <summary>
    ''' Draws a read-only row showing the station's radar value from Analyzer_Station_Radar. The
    ''' value is divided by 1000, formatted with space grouping and followed by a localized unit
    ''' text. For example, 40000 shows as "40".
    ''' </summary>
    Private Sub Paint_RadarRange(ByVal g As Graphics,
                             ByVal dx As Integer, ByRef dy As Integer,
                             ByVal station As xml_node)
        '###############################

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

            ' Column defs ------------------------------
            Dim _CWidth As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
            Dim col_caption_def As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, _CWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim col_defs As uiGROUP_COLUMN() = Nothing

            col_caption_def.BackColor = mBackColor
            col_caption_def.Font = uiF_BOLD
            col_caption_def.Text = Format(Analyzer_Station_Radar(station) / 1000, "### ### ### ##0").Trim & Languages.GetText(" {1001,108}")

            col_defs = {col_caption_def}
            Dim DB_items As uiTRACKED_ITEM() = uiDraw_GroupItem(True, Languages.GetText("{1001,2426}"), col_defs, g, rect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            For Each item In DB_items
                Select Case item.Style
                    ' Only text items that carry tooltip text are registered, because this row has
                    ' no buttons or collapser.
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If
                End Select
            Next
        End If

        ' The row height is added even when the row lies outside the clip.
        dy += rect.Height
        '################################################
    End Sub

#End Region

End Class
