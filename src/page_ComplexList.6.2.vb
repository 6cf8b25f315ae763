' Draws a collapsible tree of ship groups onto a page's Graphics surface and registers each
' interactive region (collapsers, texts, columns, state icons, info buttons) in mTrackedItems.
' Paint_Ships_Group draws a group header with an item count and an optional exclamation icon, then
' sorts its ships and hands each to Paint_Ship_Build or Paint_Ship_Group. Paint_Ship_Group draws
' one ship row, or a caption when the ship owns child groups, and recurses back into
' Paint_Ships_Group for its docked and subordinated groups. Both methods advance dy by reference
' so rows stack downward, and they share mNextItemIsOdd to alternate row backgrounds. Rows outside
' the visible clip are neither drawn nor tracked, but they still consume vertical space.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Math


Partial Public Class page_ComplexList
    Inherits ui_Page_Template

#Region "Draw Ships"

    ''' <summary>
    ''' Draws a group header at (dx, dy), adds its height to dy and, when the group is open, draws
    ''' its sorted ships one level deeper; groupParam fills an optional right-hand column, and
    ''' GroupOkSignShow decides whether a warning-free group shows the OK icon.
    ''' </summary>
    Private Sub Paint_Ships_Group(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP, caption As String, complex As xml_node, showExclamations As Boolean, Optional groupParam As String = Nothing, Optional GroupOkSignShow As Boolean = True)
        If group Is Nothing Then Return
        Dim r As Rectangle = Nothing
        ' The right column is one and a half cells plus 4 pixels wide; for example, a cell width
        ' of 40 gives CInt(64) = 64.
        Dim c As Integer = CInt(uiSIZE_CELL_WIDTH * 1.5 + 3 + 1)
        Dim columnParam As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mGroupBackColor, mForeColor, c, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)


        Dim columns As uiGROUP_COLUMN() = Nothing

        ' The header spans from dx to 5 pixels short of the clip's right edge, at the fixed group
        ' height.
        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim gid As String = group.Id
        Dim state As Boolean = True
        ' A group with no stored state gets True; because children are drawn only when the state
        ' is False, a newly seen group starts without its ships drawn.
        If mGroupsState.Contains(gid) Then state = mGroupsState(gid).State
        SetGroup(gid, state, True)

        ' Off-screen headers skip drawing and tracking, but dy still advances below, so the
        ' positions of later rows stay the same.
        If Not RectangleF.Intersect(g.VisibleClipBounds(), r).IsEmpty Then

            Dim excState As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            Dim excl As Collection = Nothing
            If showExclamations Then
                Dim shipExclamations As Object = Nothing
                ' Exclamations come from a node tag directly, or for the three known string tags
                ' from a cached analyzer value in complex; any other tag leaves the icon at NONE.
                If TypeOf group.Tag Is xml_node Then
                    shipExclamations = GetShipsGroupExclamations(group.Tag, caption, 0)
                ElseIf TypeOf group.Tag Is String Then
                    Dim tag As Object = group.Tag
                    If tag = "fleets" OrElse tag = "unassigned" OrElse tag = "lasertowers" Then
                        If complex("analyzer." & group.Tag & ".exclamations") Is Nothing Then
                            shipExclamations = GetShipsGroupExclamations(group.Items, Languages.GetText(caption), 0)
                        Else
                            shipExclamations = complex("analyzer." & group.Tag & ".exclamations")
                        End If
                    End If
                End If

                ' The exclamation result is used as a pair: index 0 is the collection shown in the
                ' tooltip, index 1 the state icon.
                If shipExclamations IsNot Nothing AndAlso shipExclamations(0) IsNot Nothing Then
                    excl = shipExclamations(0)
                    excState = shipExclamations(1)
                End If
                If excState = uiSTYLES_STATE_ICON.NONE Then
                    If GroupOkSignShow Then excState = uiSTYLES_STATE_ICON.ShipOK
                End If
            End If

            Dim cnt As Integer = 0
            ' Docked groups count only ships without a diplomacyagent entry, matching
            ' Paint_Ship_Group, which skips such ships outside diplomacy groups; items whose tag
            ' has no "ship" entry are not counted.
            If group.Id.Contains("docked") Then
                For Each g1 As uiGROUP In group.Items
                    Dim s As xml_node = g1.Tag("ship")
                    If s IsNot Nothing Then
                        If s("diplomacyagent") Is Nothing Then cnt += 1
                    End If
                Next
            Else
                cnt = group.Items.Count
            End If

            ' For example, a caption that translates to "Fleets" over three items becomes "Fleets
            ' (3)".
            caption = Languages.GetText(caption).Trim & " (" & cnt & ")"
            If groupParam IsNot Nothing Then
                columnParam.Text = groupParam
                columns = {columnParam}
            End If

            Dim ids = uiDraw_GroupCaption(True, caption, columns, state, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, False, False, excState, Nothing, Nothing)
            For Each id In ids
                Select Case id.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        id.Tag = mGroups(gid)
                        mTrackedItems.Add(id)
                    Case uiSTYLES_TRACKED_ITEM.Text
                        ' Text regions without tip text get no tooltip and are not tracked for
                        ' hover.
                        If id.Tip.Length = 0 Then Continue For
                        id.ToolTip = New ToolTip
                        mTrackedItems.Add(id)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If id.Tip.Length = 0 Then Continue For
                        id.ToolTip = New ToolTip
                        mTrackedItems.Add(id)
                    Case uiSTYLES_TRACKED_ITEM.StateImage
                        ' The state icon becomes a group-exclamation target, whose tag carries the
                        ' exclamation collection in its third slot.
                        SetStateTooltipCallback(id, New xml_node("exclamations"), "shipsGroupExclamation")
                        id.Style = uiSTYLES_TRACKED_ITEM.ShipsGroupEclamation
                        id.Tag = {Nothing, Nothing, excl}
                        id.ToolTip.Active = True
                        mTrackedItems.Add(id)
                End Select
            Next
        End If
        ' dx is passed by value, so this indent only shifts this group's children.
        dy += r.Height
        dx += uiSIZE_CELL_HEIGHT


        If state = False Then

            ' Ships are ordered by a string key. With Id sorting the key is macro_id; otherwise it
            ' is the display name plus the code in parentheses, or plus a running index when there
            ' is no code. The ship id is always appended, e.g. "Falcon (ABC-1)_x1" or
            ' "Falcon_0_x1", and SortedList.Add throws on a repeated key.
            Dim ordList As New SortedList(Of String, uiGROUP)
            Dim name As String = Nothing, i0 As Integer = 0
            For Each grp As uiGROUP In group.Items
                Dim ship As xml_node = grp.Tag
                If uiSORT_METHOD = uiSortMethods.Id Then
                    name = ship("macro") & "_" & ship("id")
                Else
                    If ship("name") Is Nothing Then
                        Dim params As Object = GetShipNameParams(ship, True)
                        name = Languages.GetText(params(0))
                    Else
                        name = Languages.GetText(ship("name"))
                    End If
                    If ship("code") IsNot Nothing AndAlso ship("code").Length > 0 Then
                        name &= " (" & ship("code") & ")"
                    Else
                        name &= "_" & i0
                    End If
                End If
                ordList.Add(name & "_" & ship("id"), grp)
                i0 += 1
            Next


            ' Alternation restarts at each group, so its first ship uses mBackColor.
            mNextItemIsOdd = True

            Dim showExclamations2 As Boolean = True
            ' Inside a docked group, ships are drawn with neither the location column nor the
            ' state icons.
            If group.Tag.ToString = "docked" Then
                showExclamations2 = False
                showExclamations = False
            End If

            For Each ordListPair As KeyValuePair(Of String, uiGROUP) In ordList
                Dim item As uiGROUP = ordListPair.Value

                ' Build entries use their own row painter; every other tag is treated as a ship.
                If CType(item.Tag, xml_node).Name = "build" Then
                    Paint_Ship_Build(g, dx, dy, item, complex)
                Else
                    Paint_Ship_Group(g, dx, dy, item, complex, showExclamations2, showExclamations)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Draws one ship row at (dx, dy) and adds its height to dy. When the group has child items it
    ''' draws a collapsible caption instead and, if open, recurses into the docked and subordinated
    ''' child groups.
    ''' </summary>
    Private Sub Paint_Ship_Group(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP, complex As xml_node, showColumn As Boolean, showExclamations As Boolean)
        If group Is Nothing Or complex Is Nothing Then Return

        Dim s As xml_node = group.Tag

        ' Docked items wrap the ship node under a "ship" child, so the wrapper is unwrapped here.
        If s("ship") IsNot Nothing Then s = s("ship")

        ' Ships acting as diplomacy agents appear only inside groups whose id mentions diplomacy,
        ' and they take no space elsewhere.
        If s("diplomacyagent") IsNot Nothing AndAlso Not group.Id.Contains("diplomacy") Then Return

        Dim ids As uiTRACKED_ITEM() = Nothing
        Dim c As Integer = CInt(uiSIZE_CELL_WIDTH * 1.5 + 3 + 1)
        Dim columnParam As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mBackColor, mForeColor, c, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

        Dim columns As uiGROUP_COLUMN() = Nothing

        Dim gid As String = Nothing
        Dim stateg As Boolean = True

        Dim doc As uiGROUP = Nothing
        ' Only a ship with child items becomes a collapsible caption; doc stays Nothing for a
        ' plain row.
        If group.Items.Count > 0 Then
            gid = group.Id
            If mGroupsState.Contains(gid) Then stateg = mGroupsState(gid).state
            SetGroup(gid, stateg, True)
            doc = mGroups(gid)
        End If


        Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds(), r).IsEmpty Then

            Dim backColor As Color = mBackColor
            If mNextItemIsOdd = False Then backColor = mEvenBackColor

            ' Name parameters used here: index 0 is the caption text key, index 2 the row color,
            ' index 4 the image tooltip.
            Dim sp() As Object = GetShipNameParams(s, True)
            Dim caption As String = Languages.GetText(sp(0))
            Dim tip As Color = sp(2)
            Dim imgTip As String = sp(4)
            Dim extTar As String = Nothing
            ' The fleet name is attached only to a ship that is not itself a subordinate and that
            ' has subordinates.
            If s("subordinate") Is Nothing AndAlso GetShipSubordinatedCount(s) <> 0 Then extTar = s("fleetname")
            Dim tt As Object() = {imgTip, tip, extTar}
            If s("code") IsNot Nothing AndAlso s("code").Length > 0 Then caption &= " (" & s("code") & ")"
            Dim obj As xml_node = s
            Dim ttcaption As String = Nothing
            Dim foreColor As Color = mForeColor

            ' The parent decides the column text. A zone shows its sector's name, and a venturer
            ' zone marks the ship as a visitor with no map target. A sector shows its own name. A
            ' cluster or an NPC parent shows a name but gives no target. Otherwise obj stays the
            ' ship itself.
            Dim station As xml_node = s("parent")
            Dim isVisitor As Boolean = False
            If station IsNot Nothing Then
                Select Case station("class")
                    Case "zone"
                        ttcaption = GetSectorName(station("parent"))
                        If CBool(station("venturer") = 1) Then
                            obj = Nothing
                            isVisitor = True
                        End If
                    Case "sector"
                        ttcaption = GetSectorName(station)
                    Case "cluster"
                        ttcaption = Languages.GetText(station("properties.identification.name"))
                        obj = Nothing
                    Case "npc"
                        ttcaption = station("name")
                        obj = Nothing
                End Select
            End If

            ' For a diplomacy agent, the column shows the matching agent's name in bold with no
            ' map target, and the row's tooltip color reverts to the normal fore color.
            If s("diplomacyagent") IsNot Nothing Then
                Dim diplomacyagents As xml_node = complex("universe.player.diplomacy.agents")
                If diplomacyagents IsNot Nothing Then
                    For Each a As xml_node In diplomacyagents.Nodes
                        If a("id") = s("diplomacyagent") Then
                            ttcaption = a("name")
                            obj = Nothing
                            tip = mForeColor
                            tt = {imgTip, tip, extTar}
                            columnParam.Font = uiF_BOLD
                        End If
                    Next
                End If

            Else
                columnParam.Font = uiF_NORMAL
            End If


            columnParam.ForeColor = mForeColor

            ' Visitors get the faction color registered under "visitor".
            If isVisitor Then columnParam.ForeColor = uiGetFactionColor("visitor", True)

            ' A connected target overrides the location text, looked up by key in the analyzer's
            ' target nodes. Stations and ship_ classes become map targets colored by owner, with
            ' station connections ignored for diplomacy agents. Build storages are prefixed with
            ' their owner faction's short name and are not clickable.
            If s("connected") IsNot Nothing Then
                Dim trg As Collection = complex("universe.analyzer.targets").Nodes
                If trg.Contains(s("connected")) Then
                    Dim station2 As xml_node = trg(s("connected"))
                    Select Case station2("class")
                        Case "station"
                            If s("diplomacyagent") Is Nothing Then
                                ttcaption = Languages.GetText("{1001,3249}: ") & GetStationName(station2, True, True, True)
                                If station2("code") IsNot Nothing Then ttcaption &= " (" & station2("code") & ")"
                                If station2("owner") IsNot Nothing Then
                                    columnParam.ForeColor = uiGetFactionColor(station2("owner"), True)
                                    foreColor = columnParam.ForeColor
                                End If
                                obj = station2
                            End If
                        Case "buildstorage"
                            ttcaption = Languages.GetText("{1001,3249}: ") & Languages.GetText(station2("name"))
                            If station2("code") IsNot Nothing Then ttcaption &= " (" & station2("code") & ")"

                            If CType(Factions(station2("owner")), xml_node)("shortname") IsNot Nothing Then ttcaption = Languages.GetText(CType(Factions(station2("owner")), xml_node)("shortname")) & " " & ttcaption

                            If station2("owner") IsNot Nothing Then
                                columnParam.ForeColor = uiGetFactionColor(station2("owner"), True)
                            End If
                            obj = Nothing
                        Case Else
                            If station2("class").Contains("ship_") Then

                                sp = GetShipNameParams(station2, True)
                                ttcaption = Languages.GetText("{1001,3249}: " & sp(0))

                                If station2("code") IsNot Nothing Then ttcaption &= " (" & station2("code") & ")"
                                If station2("owner") IsNot Nothing Then
                                    columnParam.ForeColor = uiGetFactionColor(station2("owner"), True)
                                    foreColor = columnParam.ForeColor
                                End If
                                obj = station2
                            End If
                    End Select
                End If

            End If

            columnParam.Text = ttcaption
            columnParam.BackColor = backColor
            ' The column is shown only when the caller asks for it; Paint_Ships_Group turns it off
            ' for docked groups.
            If showColumn Then columns = {columnParam}


            Dim sstate As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            If showExclamations Then
                sstate = GetShipExcalamationsParams(s, False)(1)
            End If

            ' Selection compares the ship code with mSelectedItem, and the result is written back
            ' into the node's "selected" entry.
            Dim selected As Boolean = (s("code") = mSelectedItem)
            s("selected") = selected
            ' Plain ships draw as group items; ships with children draw as captions that carry the
            ' open or closed state.
            If doc Is Nothing Then
                ids = uiDraw_GroupItem(True, caption, columns, g, r, uiF_NORMAL, backColor, tip, False, False, False, selected, Nothing, Nothing, sstate, tt, Nothing, True)
            Else
                ids = uiDraw_GroupCaption(True, caption, columns, stateg, g, r, uiF_NORMAL, backColor, tip, False, False, Nothing, selected, False, False, sstate, tt, Nothing)
            End If
            For Each id In ids
                Select Case id.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        id.Tag = doc
                        mTrackedItems.Add(id)
                    Case uiSTYLES_TRACKED_ITEM.Text
                        id.Tag = s
                        id.ForeColor = tip
                        id.BackColor = backColor
                        id.Style = uiSTYLES_TRACKED_ITEM.Ship
                        If id.Tip.Length Then id.ToolTip = New ToolTip
                        mTrackedItems.Add(id)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' With a target, the column becomes a map link whose tag holds the text,
                        ' the color and the target node; without one it falls back to plain text,
                        ' tracked only when it has tip text.
                        If obj IsNot Nothing Then
                            id.Style = uiSTYLES_TRACKED_ITEM.MapTarget
                            id.Tag = {ttcaption, foreColor, obj}
                            If id.Tip.Length Then id.ToolTip = New ToolTip
                            mTrackedItems.Add(id)
                        Else
                            If id.Tip.Length = 0 Then Continue For
                            id.Tag = Nothing
                            id.Style = uiSTYLES_TRACKED_ITEM.Text
                            id.ToolTip = New ToolTip
                            mTrackedItems.Add(id)
                        End If

                    ' The SVG button becomes the ship info button, and its tooltip callback
                    ' receives the ship.
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        SetStateTooltipCallback(id, s, "shipInfo")
                        id.Style = uiSTYLES_TRACKED_ITEM.ShipInfo
                        id.Tag = {s, complex}
                        id.ToolTip.Active = True
                        mTrackedItems.Add(id)
                    Case uiSTYLES_TRACKED_ITEM.StateImage
                        SetStateTooltipCallback(id, s, "shipStateExclamation")
                        id.Style = uiSTYLES_TRACKED_ITEM.ShipStateExclamation
                        id.Tag = {s, complex}
                        id.ToolTip.Active = True
                        mTrackedItems.Add(id)
                End Select
            Next
        End If
        dy += r.Height
        ' The toggle happens even for off-screen rows, so the colors stay stable while scrolling.
        mNextItemIsOdd = Not mNextItemIsOdd


        If doc IsNot Nothing Then
            ' Children are drawn only for an open caption, indented one cell height further.
            If stateg = False Then
                For Each child As uiGROUP In group.Items
                    Select Case child.Tag
                        Case "docked"
                            ' Docked ships get their own header, which shows no OK sign.
                            Paint_Ships_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, child, "{1001,3265}", complex, showExclamations, Nothing, False)
                            mNextItemIsOdd = True
                        Case "subordinated"
                            For Each g2 As uiGROUP In child.Items
                                Dim ca As String = Languages.GetText("{1001,8398}")
                                ' Each subordinate group's caption replaces every "%s" in the
                                ' template with the text for that group's index, and the
                                ' assignment name fills the right column.
                                ca = Replace(ca, "%s", Languages.GetText("{20401," & g2.Tag("index") & "}"), 1, -1, CompareMethod.Binary)

                                Dim caa As String = Languages.GetText(Assignments(g2.Tag("assignmment"))("name"))

                                Paint_Ships_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, g2, ca, complex, showExclamations, caa, True)
                                ' After each nested group, alternation is reset so the rows that
                                ' follow start again from the odd color.
                                mNextItemIsOdd = True
                            Next
                    End Select
                Next
            End If
        End If
    End Sub

#End Region

End Class
