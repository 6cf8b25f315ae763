Imports System.Windows.Forms
Imports System.Drawing
Imports System.Math
Imports System.Drawing.Drawing2D
Imports X4Builder.ui_draw

Partial Public Class page_ComplexList
    Inherits ui_Page_Template

    ''' <summary>
    ''' Draws one station header row at (dx, dy) and registers its clickable parts in mTrackedItems.
    ''' If the station group is expanded, it then draws the child sections below the header. dy is
    ''' ByRef and grows by the height of every row drawn, so the caller continues below the station.
    ''' dx is ByVal, so the extra indent for children stays inside this call. The header is only
    ''' drawn when it meets the visible clip, but dy still advances, which keeps later rows in the
    ''' same place while scrolling.
    ''' </summary>
    Private Sub Paint_Station(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As uiGROUP, ByVal complex As xml_node)
        Dim row As xml_node = group.Tag

        ' The row reaches from dx to 5 pixels short of the visible clip's right edge and is one
        ' group height tall.
        Dim rc_row As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim collapsed_row As Boolean = False
        ' The collapsed state is read from mGroupsState by station key. A station not yet stored
        ' there defaults to expanded (False).
        Dim groupkey As String = row("key")
        If mGroupsState.Contains(groupkey) Then
            collapsed_row = mGroupsState(groupkey).state
        End If
        SetGroup(groupkey, collapsed_row, False)

        ' The search target is marked found before the visibility test, so its position is
        ' recorded even when the row is scrolled out of view.
        If mItemForSearch IsNot Nothing Then
            If mItemForSearch.Id = row("key") Then
                mItemForSearch.Founded = True
                mItemForSearch.Position = dy + If(Scroll Is Nothing, 0, Scroll.Value)
            End If
        End If

        If Not RectangleF.Intersect(g.VisibleClipBounds, rc_row).IsEmpty Then

            ' Holds the header button tag names in display order. "button_exclam" is always first,
            ' then expand (optional), copy (always), remove and relocation (virtual stations only)
            ' and plan export (stations with connections). The array grows one slot per ReDim
            ' Preserve.
            Dim c As String() = {"button_exclam"}
            Dim columns As uiGROUP_COLUMN() = Nothing

            ' The result is converted to Integer with rounding. For example, a cell width of 60
            ' gives 60*1.5+3+1 = 94.
            Dim w As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
            ' This column is shown only when the station has a parent node. It then carries the
            ' localized parent name and is the only entry in columns.
            Dim flag As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mGroupBackColor, mForeColor, w, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            Dim flag_sign As uiSTYLES_STATE_ICON = Analyzer_Station_SignState(row)


            Dim groupname As String = GetStationName(row, False, True, True)
            If row("code") IsNot Nothing Then groupname += " (" & row("code") & ")"
            ' The selected flag is rewritten on the row at every paint, so it always matches
            ' mSelectedItem when it is passed to uiDraw_GroupCaption.
            If mSelectedItem IsNot Nothing AndAlso mSelectedItem = row("key") Then
                row("selected") = True
            Else
                row("selected") = False
            End If

            Dim row_exclam_loadout As xml_node = Nothing
            Dim row_exclam_subordinated As xml_node = Nothing
            ' The loadout sign is added only when it is not NONE. The subordinated trigger always
            ' adds a slot, using ShipNone when no info is returned. Example: both triggers on,
            ' loadout sign NONE, no subordinated info gives {ShipNone}.
            Dim exclams_signs As uiSTYLES_STATE_ICON() = {}
            If GetExclamationTrigger(row, exclamationParameter.Loadout) Then
                row_exclam_loadout = GetStationLoadoutInfo(row)
                If row_exclam_loadout IsNot Nothing AndAlso Not row_exclam_loadout("sign") = uiSTYLES_STATE_ICON.NONE Then
                    ReDim Preserve exclams_signs(exclams_signs.Length)
                    exclams_signs(exclams_signs.Length - 1) = row_exclam_loadout("sign")
                End If
            End If
            If GetExclamationTrigger(row, exclamationParameter.Subordinated) Then
                row_exclam_subordinated = GetStationSubordinatedInfo(row, complex)
                ReDim Preserve exclams_signs(exclams_signs.Length)
                If row_exclam_subordinated Is Nothing Then
                    exclams_signs(exclams_signs.Length - 1) = uiSTYLES_STATE_ICON.ShipNone
                Else
                    exclams_signs(exclams_signs.Length - 1) = row_exclam_subordinated("sign")
                End If
            End If
            ' An empty array is replaced by Nothing before it is passed to the caption drawer.
            If exclams_signs.Length = 0 Then exclams_signs = Nothing

            Dim forecolor As Color = mForeColor

            If row("connection") = "virtual" Then
                forecolor = Color.Blue
            End If

            ' The disabled gray is set after the virtual blue, so a disabled virtual station is
            ' drawn gray.
            Dim enabled As Boolean = row("enabled")
            If Not enabled Then
                forecolor = SystemColors.ControlDark
            End If

            If StationHasExpanding(row, True, True, True, Nothing) And Not mProcessingOperation = "expanding" Then
                ReDim Preserve c(c.Length)
                c(c.Length - 1) = "button_expand"
            End If

            ReDim Preserve c(c.Length)
            c(c.Length - 1) = "button_copy"

            'bouton supprimer
            If row("connection") = "virtual" Then
                ReDim Preserve c(c.Length)
                c(c.Length - 1) = "button_remove"

                ReDim Preserve c(c.Length)
                c(c.Length - 1) = "button_relocation"
            End If

            Dim row_parent_node As xml_node = Nothing
            Dim row_parent_key As String = Nothing
            ' The name comes from the grandparent node row("parent")("parent"). Its identification
            ' name is replaced by imp_name when present, and the result is localized before it
            ' becomes the flag column text.
            If TypeOf row("parent") Is xml_node Then
                row_parent_node = row("parent")("parent")
                row_parent_key = row_parent_node("properties.identification.name")
                If row_parent_node("imp_name") IsNot Nothing Then row_parent_key = CType(row_parent_node("imp_name"), String)
                row_parent_key = Languages.GetText(row_parent_key)
                flag.Text = row_parent_key
                columns = {flag}
            End If

            ' The plan export button is offered only when the connections node exists and has at
            ' least one child.
            If row("connections") IsNot Nothing AndAlso row("connections").Nodes.Count > 0 Then
                ReDim Preserve c(c.Length)
                c(c.Length - 1) = "button_plan_export"
            End If

            ' uiDraw_GroupCaption returns tracked items for the parts it drew. Each one is given a
            ' Tag and tooltip here so later click and hover handling can find the station or
            ' group.
            Dim tis = uiDraw_GroupCaption(True, groupname, columns, collapsed_row, g, rc_row, uiF_BOLD, mGroupBackColor, forecolor, False, False, c, row("selected"), True, enabled, flag_sign, Nothing, exclams_signs)
            For Each ti In tis
                ' ValueBox items get no tag and are not tracked. Every other handled style is
                ' added to mTrackedItems, some only under conditions.
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.ValueBox
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        ti.Tag = row
                        ti.BackColor = mGroupBackColor
                        ti.Tip = "enabled"
                        mTrackedItems.Add(ti)

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ti.Tag = group
                        mTrackedItems.Add(ti)

                    Case uiSTYLES_TRACKED_ITEM.Text
                        ti.Tag = row
                        ti.ForeColor = forecolor
                        ti.BackColor = mGroupBackColor
                        ' The caption text is restyled as Station, with the row as its tag.
                        ti.Style = uiSTYLES_TRACKED_ITEM.Station

                        If ti.Tip.Length Then
                            ti.ToolTip = New ToolTip
                        End If

                        mTrackedItems.Add(ti)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton

                        ' Each button tag becomes a pair of the button name and the station row.
                        ' The exclamation button instead gets the name plus {row, "exclamations"}.
                        ' Every button gets a new ToolTip whatever its name.
                        If ti.Tag = "button_remove" Then
                            ti.Tag = {ti.Tag, row}

                            ti.Tip = Languages.GetText("{1001,6702}: {1001,3}").Trim

                        ElseIf ti.Tag = "button_exclam" Then
                            Dim o = {row, "exclamations"}
                            ti.Tag = {ti.Tag, o}

                            ti.Tip = Languages.GetText("{1001,9502}: {1001,8342}").Trim

                        ElseIf ti.Tag = "button_copy" Then
                            ti.Tag = {ti.Tag, row}


                            ti.Tip = Languages.GetText("{1001,7948}: {1001,3}").Trim

                        ElseIf ti.Tag = "button_expand" Then
                            ti.Tag = {ti.Tag, row}

                            ti.Tip = Languages.GetText("{30188,24}").Trim

                        ElseIf ti.Tag = "button_relocation" Then
                            ti.Tag = {ti.Tag, row}

                            ti.Tip = Languages.GetText("{1001,3105}: {1001,11284}").Trim

                        ElseIf ti.Tag = "button_plan_export" Then
                            ti.Tag = {ti.Tag, row}

                            ti.Tip = Languages.GetText("{1001,7972}")

                        End If

                        ti.ToolTip = New ToolTip

                        mTrackedItems.Add(ti)

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' The parent column is tracked only for stations with a parent. It becomes
                        ' a MapTarget tagged with the parent name, the normal fore color and the
                        ' row.
                        If row_parent_node IsNot Nothing Then
                            ti.Style = uiSTYLES_TRACKED_ITEM.MapTarget
                            ti.Tag = {row_parent_key, mForeColor, row}
                            If ti.Tip.Length Then
                                ti.ToolTip = New ToolTip
                            End If
                            mTrackedItems.Add(ti)
                        End If

                    Case uiSTYLES_TRACKED_ITEM.StateImage
                        ' The tooltip callback gets the "station" context, and the item's ToolTip
                        ' is activated right after.
                        SetStateTooltipCallback(ti, row, "station")
                        ti.Style = uiSTYLES_TRACKED_ITEM.StateImage
                        ti.ToolTip.Active = True
                        mTrackedItems.Add(ti)

                    Case uiSTYLES_TRACKED_ITEM.AddSign

                        ' The Tag holds the sign icon value. Values from MilitaryOK to
                        ' MilitaryDestroyed use the loadout exclamations, and values from ShipOK
                        ' to ShipNoPilot use the subordinated exclamations. Both become
                        ' StationMilitary, and each is tracked only when a ToolTip exists and its
                        ' matching info is present.
                        If ti.Tag >= uiSTYLES_STATE_ICON.MilitaryOK And
                                ti.Tag <= uiSTYLES_STATE_ICON.MilitaryDestroyed AndAlso
                                row_exclam_loadout IsNot Nothing Then
                            SetStateTooltipCallback(ti, row, row_exclam_loadout("exclamations"))
                            ti.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                            If ti.ToolTip IsNot Nothing Then
                                ti.ToolTip.Active = True
                                mTrackedItems.Add(ti)
                            End If

                        ElseIf ti.Tag >= uiSTYLES_STATE_ICON.ShipOK And
                                ti.Tag <= uiSTYLES_STATE_ICON.ShipNoPilot AndAlso
                                row_exclam_subordinated IsNot Nothing Then
                            SetStateTooltipCallback(ti, row, row_exclam_subordinated("exclamations"))
                            ti.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                            If ti.ToolTip IsNot Nothing Then
                                ti.ToolTip.Active = True
                                mTrackedItems.Add(ti)
                            End If

                        End If


                End Select
            Next

        End If
        ' Children are indented by one cell height, and dy has already moved past the header.
        dy += rc_row.Height
        dx += uiSIZE_CELL_HEIGHT

        If group.Collapsed = False Then

            Dim row_group_docked As uiGROUP = Nothing
            Dim row_group_subordinated As uiGROUP = Nothing
            Dim row_group_buildtasks As uiGROUP = Nothing

            If mFilterMask Is Nothing Then
                Paint_Control(g, dx, dy, row, complex)
                Paint_Workforces(g, dx, dy, row)
                Paint_Drones(g, dx, dy, row)
                Paint_RadarRange(g, dx, dy, row)
            End If
            ' Module groups, tagged with xml_node, are drawn in list order, and striping restarts
            ' for each one. String-tagged groups are only remembered here. This makes docked
            ' ships, subordinated ships and build tasks always come after the equipment and
            ' loadout, wherever they sit in group.Items.
            For Each subgroup As uiGROUP In group.Items
                If TypeOf subgroup.Tag Is xml_node Then
                    If mFilterMask Is Nothing Then
                        mNextItemIsOdd = True
                        Paint_Modules(g, dx, dy, subgroup, row)
                    End If
                ElseIf TypeOf subgroup.Tag Is String Then
                    Select Case subgroup.Tag
                        Case "docked"
                            row_group_docked = subgroup
                        Case "subordinated"
                            row_group_subordinated = subgroup
                        Case "buildtasks"
                            row_group_buildtasks = subgroup
                    End Select
                End If
            Next

            'pour afficher equipement
            If mFilterMask Is Nothing Then
                Paint_Equipments(g, dx, dy, row)
                Paint_Loadout(g, dx, dy, row)
            End If

            ' Computed once and passed to every ship group drawn below.
            Dim exclam_subordinated As Boolean = GetExclamationTrigger(row, exclamationParameter.Subordinated)

            If row_group_subordinated IsNot Nothing Then
                For Each i As uiGROUP In row_group_subordinated.Items


                    Dim subordinated_name As String = Languages.GetText("{1001,8398}")
                    ' The "%s" placeholder in the localized title is replaced by the text for id
                    ' {20401,index}, where index comes from the subordinate group's tag.
                    subordinated_name = Replace(subordinated_name, "%s", Languages.GetText("{20401," & i.Tag("index") & "}"), 1, -1, CompareMethod.Binary)

                    ' The ship label is looked up in Assignments through the tag's "assignmment"
                    ' key and then localized.
                    Dim ship_name As String = Languages.GetText(Assignments(i.Tag("assignmment"))("name"))

                    Paint_Ships_Group(g, dx, dy, i, subordinated_name, complex, exclam_subordinated, ship_name, True)
                Next
            End If


            Paint_Ships_Group(g, dx, dy, row_group_docked, "{1001,3265}", complex, exclam_subordinated, Nothing, False)


            ' Build tasks are drawn last, below all ship groups.
            Paint_Buildtasks(g, dx, dy, row_group_buildtasks)

        End If

    End Sub

    ''' <summary>
    ''' Lists the station's equipment, sorted by name, under its own collapsible group with two
    ''' right-hand columns: amount and volume. It returns at once without drawing or moving dy when
    ''' there is no equipment. The group starts collapsed unless a stored state says otherwise.
    ''' </summary>
    Private Sub Paint_Equipments(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)

        Dim rc_group As Rectangle

        ' Half of 1.5 cell widths, truncated, plus one. For example, a cell width of 61 gives
        ' Fix(45.75)+1 = 46.
        Dim w As Integer = Fix(uiSIZE_CELL_WIDTH * 1.5 / 2) + 1
        Dim col_today As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, w, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim col_average As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, w, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim c As uiGROUP_COLUMN() = {col_today, col_average}

        Dim equipments As Collection = GetStationEquipments(station, uiSortMethods.Name)
        If equipments Is Nothing OrElse equipments.Count = 0 Then Exit Sub

        Dim collapsed_group As Boolean = True
        ' The suffix gives each station's equipment section its own entry in mGroupsState.
        Dim groupkey As String = station("key") & "_equipments"
        If mGroupsState.Contains(groupkey) Then
            collapsed_group = mGroupsState(groupkey).state
        End If
        SetGroup(groupkey, collapsed_group, True)

        ' This local group object is what the collapser item points to, and its Collapsed value
        ' decides below whether item rows are drawn.
        Dim xml_group As New uiGROUP(groupkey, collapsed_group, Nothing, Nothing)

        rc_group = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)


        mNextItemIsOdd = True

        If Not RectangleF.Intersect(g.VisibleClipBounds, rc_group).IsEmpty Then

            rc_group = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rc_group).IsEmpty Then
                col_today.Text = Languages.GetText("{1001,1202}").Trim
                col_average.Text = Languages.GetText("{1001,1407}").Trim

                ' The item count is appended in parentheses. For example, 3 items give the
                ' localized title followed by " (3)".
                Dim title As String = Languages.GetText("{1021,4}").Trim & Replace(" (%1)", "%1", CType(equipments.Count, String), 1, -1, CompareMethod.Binary)

                Dim tis = uiDraw_GroupCaption(True, title, c, xml_group.Collapsed, g, rc_group, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, Nothing, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                For Each ti In tis
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ti.Tag = xml_group
                            mTrackedItems.Add(ti)

                        Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                            If ti.Tip.Length Then
                                ti.ToolTip = New ToolTip
                                mTrackedItems.Add(ti)
                            End If

                    End Select
                Next

            End If
        End If

        ' The header height is counted even when the header is off screen.
        dy += rc_group.Height

        If xml_group.Collapsed = True Then Exit Sub

        ' The header's column objects are reused for the item rows. They switch to bold,
        ' right-aligned text, and each row overwrites their text and back color.
        col_today.Font = uiF_BOLD
        col_today.Format = uiSF_RIGHT
        col_today.BackColor = mBackColor
        col_average.Font = uiF_BOLD
        col_average.Format = uiSF_RIGHT
        col_average.BackColor = mBackColor
        dx += uiSIZE_CELL_HEIGHT
        ' Striping starts with mBackColor because mNextItemIsOdd was set True above, then
        ' alternates with mEvenBackColor. It toggles after every row, visible or not, so the
        ' colors do not shift while scrolling.
        For Each i As xml_node In equipments
            rc_group = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rc_group).IsEmpty Then

                Dim backcolor As Color = mBackColor
                If Not mNextItemIsOdd Then
                    backcolor = mEvenBackColor
                End If

                Dim name As String = Languages.GetText(i("name"))
                ' The space in the pattern separates thousands, so 12345 shows as "12 345". Trim
                ' removes any space left at the ends.
                col_today.Text = Format(i("amount"), "### ##0").Trim
                ' Volume is first shown as localized text. When it is numeric, it is reformatted
                ' with the same thousands pattern as the amount.
                col_average.Text = Languages.GetText(i("volume"))
                col_today.BackColor = backcolor
                col_average.BackColor = backcolor
                If IsNumeric(i("volume")) Then
                    col_average.Text = Format(i("volume"), "### ##0").Trim
                End If

                Dim tis = uiDraw_GroupItem(True, name, c, g, rc_group, uiF_NORMAL, backcolor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                For Each ti In tis
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                            If ti.Tip.Length Then
                                ti.ToolTip = New ToolTip
                                mTrackedItems.Add(ti)
                            End If

                    End Select
                Next
            End If

            dy += rc_group.Height
            mNextItemIsOdd = Not mNextItemIsOdd

        Next

    End Sub

End Class
