' Draws a station's block in the complex list and its equipment section, advancing the shared
' vertical cursor dy by reference so each section starts where the previous one ended. Each header
' or row is drawn only when its rectangle meets the visible clip. Its height is always added to
' dy, so the layout stays the same under scrolling. The interactive pieces returned by the ui_draw
' helpers are tagged with station data and collected in mTrackedItems for later hit-testing and
' tooltips. Saved collapse state per group key comes from mGroupsState, and row striping uses the
' shared mNextItemIsOdd flag.
Imports X4Builder.ui_draw

Partial Public Class page_ComplexList
    Inherits ui_Page_Template



    ''' <summary>
    ''' Draws the station header, then, if the group is expanded, its sub-sections indented by one
    ''' cell height; dx is by value, so only the caller's dy moves.
    ''' </summary>
    Private Sub Paint_Station(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP, complex As xml_node)

        Dim bounds As Rectangle
        Dim station As xml_node

        station = group.Tag
        bounds = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' A station with no saved entry in mGroupsState starts with False, while the equipment
        ' section below starts with True; the value goes where Paint_Equipments passes
        ' group.Collapsed.
        Dim groupState As Boolean = False
        Dim groupKey As String

        groupKey = station("key")

        If mGroupsState.Contains(groupKey) Then
            groupState = mGroupsState(groupKey).state
        End If

        SetGroup(groupKey, groupState, False)
        ' Runs before the visibility check so a search target is found even when scrolled out of
        ' view; the stored position adds the scroll offset to get an absolute position, e.g. dy
        ' 120 with scroll 400 gives 520.
        If mItemForSearch IsNot Nothing Then
            If mItemForSearch.Id = station("key") Then
                mItemForSearch.Founded = True
                mItemForSearch.Position = dy + If(Scroll Is Nothing, 0, Scroll.Value)
            End If
        End If


        ' Everything inside only draws and registers items; the dy advance and child drawing below
        ' run even when the header is off screen.
        If Not RectangleF.Intersect(g.VisibleClipBounds, bounds).IsEmpty Then

            ' Buttons appear in the order they are appended: exclamation first, then expand, copy,
            ' remove and relocation, then plan export.
            Dim captions() As String = {"button_exclam"}
            Dim widths() As uiGROUP_COLUMN = Nothing

            ' The result is converted to Integer; a cell width of 30 gives 45 + 4 = 49 pixels for
            ' the complex-name column.
            Dim w As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
            Dim leftColumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mGroupBackColor, mForeColor, w, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            Dim sign As uiSTYLES_STATE_ICON = Analyzer_Station_SignState(station)

            Dim station_caption = GetStationName(station, False, True, True)
            If station("code") IsNot Nothing Then
                station_caption = station_caption & " (" & station("code") & ")"
            End If
            ' The selection flag is rewritten into the node on every paint, so it always follows
            ' the current mSelectedItem.
            If mSelectedItem IsNot Nothing AndAlso mSelectedItem = station("key") Then
                station("selected") = True
            Else
                station("selected") = False
            End If

            Dim loadout As Collection = Nothing
            Dim subordinated As Collection = Nothing
            ' Starts as an empty array and grows one slot per extra sign. The loadout sign is
            ' added only when it is not NONE. The subordinated slot is always added when that
            ' trigger is on, falling back to ShipNone when no info comes back.
            Dim signs(-1) As uiSTYLES_STATE_ICON

            If GetExclamationTrigger(station, exclamationParameter.Loadout) Then
                loadout = GetStationLoadoutInfo(station)
                If loadout IsNot Nothing AndAlso Not loadout("sign") = uiSTYLES_STATE_ICON.NONE Then
                    ReDim Preserve signs(signs.Length)
                    signs(signs.Length - 1) = loadout("sign")
                End If
            End If
            If GetExclamationTrigger(station, exclamationParameter.Subordinated) Then
                subordinated = GetStationSubordinatedInfo(station, complex)
                ReDim Preserve signs(signs.Length)
                If subordinated Is Nothing Then
                    signs(signs.Length - 1) = uiSTYLES_STATE_ICON.ShipNone
                Else
                    signs(signs.Length - 1) = subordinated("sign")
                End If
            End If
            ' An empty list becomes Nothing, so the draw call gets no extra signs rather than a
            ' zero-length array.
            If signs.Length = 0 Then signs = Nothing

            ' A disabled station is painted ControlDark even if it is virtual, because that check
            ' runs last.
            Dim fore As Color = mForeColor
            If station("connection") = "virtual" Then fore = Color.Blue
            Dim enabled As Boolean = station("enabled")
            If Not enabled Then fore = SystemColors.ControlDark

            If StationHasExpanding(station, True, True, True, Nothing) And mProcessingOperation <> "expanding" Then
                ReDim Preserve captions(captions.Length)
                captions(captions.Length - 1) = "button_expand"
            End If

            ReDim Preserve captions(captions.Length)
            captions(captions.Length - 1) = "button_copy"

            If station("connection") = "virtual" Then
                ReDim Preserve captions(captions.Length)
                captions(captions.Length - 1) = "button_remove"

                ReDim Preserve captions(captions.Length)
                captions(captions.Length - 1) = "button_relocation"
            End If

            ' The complex name comes from the parent node's own parent: imp_name wins over the
            ' identification name, and the result goes through Languages.GetText. Without such a
            ' parent, widths stays Nothing and no left column is drawn.
            Dim parent As xml_node = Nothing
            Dim complexName As String = Nothing
            If TypeOf (station("parent")) Is xml_node Then
                parent = station("parent")("parent")
                complexName = parent("properties.identification.name")
                If parent("imp_name") IsNot Nothing Then complexName = parent("imp_name")
                complexName = Languages.GetText(complexName)
                leftColumn.Text = complexName
                widths = {leftColumn}
            End If

            ' Plan export is offered only when the connections node has at least one child.
            If station("connections") IsNot Nothing Then
                If station("connections").Nodes.Count > 0 Then
                    ReDim Preserve captions(captions.Length)
                    captions(captions.Length - 1) = "button_plan_export"
                End If
            End If

            ' The returned items are restyled and tagged by kind before registration; ValueBox, P3
            ' and P4 items fall through the empty cases and are not tracked.
            Dim items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, station_caption, widths, groupState, g, bounds, uiF_BOLD, mGroupBackColor, fore, False, False, captions, station("selected"), True, enabled, sign, Nothing, signs)
            For Each item As uiTRACKED_ITEM In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.ValueBox
                    Case uiSTYLES_TRACKED_ITEM.P3
                    Case uiSTYLES_TRACKED_ITEM.P4
                    ' The collapser carries the uiGROUP itself so a click can toggle this
                    ' station's group.
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        item.Tag = group
                        mTrackedItems.Add(item)
                    Case uiSTYLES_TRACKED_ITEM.Text
                        item.Tag = station
                        item.ForeColor = fore
                        item.BackColor = mGroupBackColor
                        item.Style = uiSTYLES_TRACKED_ITEM.Station
                        If item.Tip.Length > 0 Then item.ToolTip = New ToolTip
                        mTrackedItems.Add(item)
                    ' Each button's Tag changes from its bare name to a pair of the name and its
                    ' target. For the exclamation button the target is a further pair of the
                    ' station and the text "exclamations".
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Select Case item.Tag
                            Case "button_remove"
                                item.Tag = {item.Tag, station}
                                item.Tip = Languages.GetText("{1001,6702}: {1001,3}").Trim
                            Case "button_exclam"
                                Dim exclams() = {station, "exclamations"}
                                item.Tag = {item.Tag, exclams}
                                item.Tip = Languages.GetText("{1001,9502}: {1001,8342}").Trim
                            Case "button_copy"
                                item.Tag = {item.Tag, station}
                                item.Tip = Languages.GetText("{1001,7948}: {1001,3}").Trim
                            Case "button_expand"
                                item.Tag = {item.Tag, station}
                                item.Tip = Languages.GetText("{30188,24}").Trim
                            Case "button_relocation"
                                item.Tag = {item.Tag, station}
                                item.Tip = Languages.GetText("{1001,3105}: {1001,11284}").Trim
                            Case "button_plan_export"
                                item.Tag = {item.Tag, station}
                                item.Tip = Languages.GetText("{1001,7972}")
                        End Select
                        item.ToolTip = New ToolTip
                        mTrackedItems.Add(item)
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        item.Tag = station
                        item.BackColor = mGroupBackColor
                        item.Tip = "enabled"
                        mTrackedItems.Add(item)
                    ' SetStateTooltipCallback is given the station and the text "station" as its
                    ' context.
                    Case uiSTYLES_TRACKED_ITEM.StateImage
                        SetStateTooltipCallback(item, station, "station")
                        item.Style = uiSTYLES_TRACKED_ITEM.StateImage
                        item.ToolTip.Active = True
                        mTrackedItems.Add(item)
                    ' The left column becomes a map target only when a complex name was found; its
                    ' tag packs the name, colour and station.
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If parent Is Nothing Then Continue For
                        item.Style = uiSTYLES_TRACKED_ITEM.MapTarget
                        item.Tag = New Object() {complexName, mForeColor, station}
                        If item.Tip.Length > 0 Then item.ToolTip = New ToolTip
                        mTrackedItems.Add(item)
                    ' AddSign tags hold the state icon. Military icons take the loadout
                    ' exclamations and ship icons take the subordinated ones. Each is tracked only
                    ' if the tooltip callback set a ToolTip and the matching info was fetched.
                    Case uiSTYLES_TRACKED_ITEM.AddSign
                        If item.Tag >= uiSTYLES_STATE_ICON.MilitaryOK And item.Tag <= uiSTYLES_STATE_ICON.MilitaryDestroyed AndAlso loadout IsNot Nothing Then
                            SetStateTooltipCallback(item, station, loadout("exclamations"))
                            item.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                            If item.ToolTip IsNot Nothing Then
                                item.ToolTip.Active = True
                                mTrackedItems.Add(item)
                            End If
                        ElseIf item.Tag >= uiSTYLES_STATE_ICON.ShipOK And item.Tag <= uiSTYLES_STATE_ICON.ShipNoPilot AndAlso subordinated IsNot Nothing Then
                            SetStateTooltipCallback(item, station, subordinated("exclamations"))
                            item.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                            If item.ToolTip IsNot Nothing Then
                                item.ToolTip.Active = True
                                mTrackedItems.Add(item)
                            End If
                        End If
                End Select
            Next
        End If


        ' Always advances by the header height, drawn or not, and indents the children by one cell
        ' height.
        dy = dy + bounds.Height
        dx = dx + uiSIZE_CELL_HEIGHT
        With group
            If Not .Collapsed Then

                Dim group_products As uiGROUP = Nothing
                Dim group_subordinated As uiGROUP = Nothing
                Dim group_buildtasks As uiGROUP = Nothing

                ' When a filter mask is set, control, workforce, drone, radar, module, equipment
                ' and loadout sections are skipped. Subordinated ships, docked ships and build
                ' tasks are still drawn.
                If mFilterMask Is Nothing Then
                    Paint_Control(g, dx, dy, station, complex)
                    Paint_Workforces(g, dx, dy, station)
                    Paint_Drones(g, dx, dy, station)
                    Paint_RadarRange(g, dx, dy, station)
                End If

                ' Module groups are tagged with nodes and drawn in place, each restarting the
                ' stripe pattern. String-tagged sub-groups are only picked out here so they can be
                ' drawn after equipment and loadout.
                For Each subGroup As uiGROUP In group.Items
                    If (TypeOf (subGroup.Tag) Is xml_node) Then
                        If mFilterMask Is Nothing Then
                            mNextItemIsOdd = True
                            Paint_Modules(g, dx, dy, subGroup, station)
                        End If
                    ElseIf TypeOf (subGroup.Tag) Is String Then
                        Select Case subGroup.Tag
                            Case "docked"
                                group_products = subGroup
                            Case "subordinated"
                                group_subordinated = subGroup
                            Case "buildtasks"
                                group_buildtasks = subGroup
                        End Select
                    End If
                Next
                If mFilterMask Is Nothing Then
                    Paint_Equipments(g, dx, dy, station)
                    Paint_Loadout(g, dx, dy, station)
                End If

                ' The station-level subordinated trigger is read once and passed to every ship
                ' group drawn below.
                Dim subordinatedOnExclamation As Boolean = GetExclamationTrigger(station, exclamationParameter.Subordinated)
                Dim assignmentCaption As String
                If group_subordinated IsNot Nothing Then
                    ' Each assignment sub-group gets a caption from a localized template whose %s
                    ' is replaced by the localized entry for the group's index. The assignment
                    ' name is looked up in Assignments through the tag's "assignmment" key.
                    For Each gA As uiGROUP In group_subordinated.Items
                        assignmentCaption = Languages.GetText("{1001,8398}")
                        assignmentCaption = Replace(assignmentCaption, "%s", Languages.GetText("{20401," & gA.Tag("index") & "}"))
                        Dim assignment As String = Languages.GetText(Assignments(gA.Tag("assignmment"))("name"))
                        Paint_Ships_Group(g, dx, dy, gA, assignmentCaption, complex, subordinatedOnExclamation, assignment, True)
                    Next
                End If
                Paint_Ships_Group(g, dx, dy, group_products, "{1001,3265}", complex, subordinatedOnExclamation, Nothing, False)

                Paint_Buildtasks(g, dx, dy, group_buildtasks)
            End If

        End With

    End Sub

    ''' <summary>
    ''' Draws a collapsible equipment section with two right-hand number columns per row; it draws
    ''' nothing and leaves dy unchanged when the station has no equipment.
    ''' </summary>
    Private Sub Paint_Equipments(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)

        Dim bounds As Rectangle

        ' Each of the two columns is half of one and a half cells, truncated, plus one; a cell
        ' width of 30 gives Fix(22.5) + 1 = 23.
        Dim w0 As Integer = Fix(uiSIZE_CELL_WIDTH * 1.5 / 2) + 1
        Dim left_0 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, w0, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim left_1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, w0, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

        Dim widths() As uiGROUP_COLUMN = {left_0, left_1}

        Dim equipments As Collection = GetStationEquipments(station, uiSortMethods.Name)
        If equipments Is Nothing OrElse equipments.Count = 0 Then Return

        Dim groupState As Boolean = True
        Dim groupKey As String

        groupKey = station("key") & "_equipments"

        If mGroupsState.Contains(groupKey) Then
            groupState = mGroupsState(groupKey).state
        End If
        SetGroup(groupKey, groupState, True)
        ' A new uiGROUP is built on every paint from the stored state; the collapser registered
        ' below carries this instance.
        Dim group As uiGROUP = New uiGROUP(groupKey, groupState, Nothing, Nothing)

        bounds = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' Reset so the first equipment row always uses mBackColor.
        mNextItemIsOdd = True
        If Not RectangleF.Intersect(g.VisibleClipBounds, bounds).IsEmpty Then

            bounds = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, bounds).IsEmpty Then

                ' The header uses the two columns as centred titles; the same column objects are
                ' then restyled and refilled for each row, since widths refers to them.
                left_0.Text = Languages.GetText("{1001,1202}").Trim
                left_1.Text = Languages.GetText("{1001,1407}").Trim

                ' Appends the item count, e.g. 12 entries give " (12)" after the title.
                Dim caption As String = Languages.GetText("{1021,4}").Trim & Replace(" (%1)", "%1", equipments.Count)
                Dim items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, caption, widths, group.Collapsed, g, bounds, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                ' The collapser is always tracked. Column and text items are tracked only when
                ' they carry a tip, and all other styles are skipped.
                For Each item As uiTRACKED_ITEM In items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            item.Tag = group
                            mTrackedItems.Add(item)
                            Continue For
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        Case uiSTYLES_TRACKED_ITEM.Text
                        Case Else
                            Continue For
                    End Select
                    If item.Tip.Length > 0 Then
                        item.ToolTip = New ToolTip
                        mTrackedItems.Add(item)
                    End If
                Next
            End If

        End If


        ' The header height is added even when the header was off screen.
        dy = dy + bounds.Height

        If Not group.Collapsed Then
            left_0.Font = uiF_BOLD
            left_0.Format = uiSF_RIGHT
            left_0.BackColor = mBackColor

            left_1.Font = uiF_BOLD
            left_1.Format = uiSF_RIGHT
            left_1.BackColor = mBackColor

            dx = dx + uiSIZE_CELL_HEIGHT
            ' The stripe flag flips after every row, visible or not, so a row keeps its colour
            ' while scrolling: True gives mBackColor, False gives mEvenBackColor.
            For Each equipment As xml_node In equipments
                bounds = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, bounds).IsEmpty Then
                    Dim rowColor As Color = mBackColor
                    If Not mNextItemIsOdd Then rowColor = mEvenBackColor
                    Dim caption As String = Languages.GetText(equipment("name"))
                    ' The custom format puts a space before the last three digits, so 12500
                    ' becomes "12 500". Trim removes the blank left by unused placeholders, e.g.
                    ' for 950.
                    left_0.Text = Format(equipment("amount"), "### ##0").Trim
                    ' Volume is first shown as localized text and replaced by the same number
                    ' format only when it is numeric.
                    left_1.Text = Languages.GetText(equipment("volume"))
                    left_0.BackColor = rowColor
                    left_1.BackColor = rowColor
                    If IsNumeric(equipment("volume")) Then
                        left_1.Text = Format(equipment("volume"), "### ##0").Trim
                    End If

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, caption, widths, g, bounds, uiF_NORMAL, rowColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    'to resolve tooltips
                    For Each item As uiTRACKED_ITEM In items
                        Select Case item.Style
                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                If item.Tip.Length > 0 Then
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If
                        End Select
                    Next

                End If

                dy = dy + bounds.Height
                mNextItemIsOdd = Not mNextItemIsOdd
            Next

        End If

    End Sub
End Class
