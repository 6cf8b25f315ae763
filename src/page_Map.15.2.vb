' Draws the map page's info panel: nested, collapsible lists of subordinate ships, docked ships
' and build tasks, plus a settings panel of toggle options. Paint_Ship draws one ship row and,
' when its group is expanded, recurses through Paint_Subordinates and Paint_Docked_Ships, so the
' tree can nest to any depth. The row painters take dy ByRef, and Paint_String and Paint_Group
' each add one cell height per row, so rows stack down the panel in call order. Collapse state is
' read from mGroupsState by group id, defaults to collapsed, and is registered through SetGroup
' before each header is drawn.
Partial Public Class page_Map
    Inherits ui_Page_Template

    'Settings

    Private Overloads Sub Paint_Subordinates(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal item As xml_node)
        ' A Nothing item draws nothing and leaves dy unchanged.
        If item Is Nothing Then Return

        Dim Analyzer_Subordinates As xml_node = Nothing
        ' Stations, and classes containing "ship_", both use the ships analyzer; any other class
        ' leaves Analyzer_Subordinates Nothing, and the method returns without drawing.
        If Convert.ToString(item("class")) = "station" Then
            Analyzer_Subordinates = module_Station.Analyzer_Subordinates_Ships(item, mGalaxyComplex)
        ElseIf CBool(item("class").Contains("ship_")) Then
            Analyzer_Subordinates = module_Station.Analyzer_Subordinates_Ships(item, mGalaxyComplex)
        End If

        ' With no subordinate groups, neither a header nor a separator is drawn.
        If Analyzer_Subordinates Is Nothing OrElse Analyzer_Subordinates("amount") = 0 Then Return

        For Each node As xml_node In Analyzer_Subordinates.Nodes
            Dim group_Id As String = Nothing
            If Convert.ToString(item("class")) = "station" Then
                ' Group ids combine the station key or ship id with the group index, e.g. key "k"
                ' and index 2 give "subordinates_station_k_group_2". They must stay stable across
                ' repaints because mGroupsState looks up collapse state by this id.
                group_Id = "subordinates_station_" & item("key") & "_group_" & node("index")
            ElseIf CBool(item("class").Contains("ship_")) Then
                group_Id = "subordinates_ship_" & item("id") & "_group_" & node("index")
            End If
            If group_Id Is Nothing Then Continue For

            ' A group with no stored state starts collapsed.
            Dim groupIsCollapsed As Boolean = True
            If mGroupsState.Contains(group_Id) = True Then groupIsCollapsed = CBool(mGroupsState(group_Id).state)

            SetGroup(group_Id, groupIsCollapsed, True)
            Dim group As ui_draw.uiGROUP = CType(mGroups(group_Id), ui_draw.uiGROUP)

            Dim groupName As String = module_translate.Languages.GetText("{1001,8398}")
            ' The header is a translated template with %s replaced by the translated group-index
            ' label, then the ship count and the assignment name, e.g. "...(3): ..." for three
            ' ships.
            groupName = Replace(groupName, "%s", module_translate.Languages.GetText("{20401," & node("index") & "}"))
            groupName = groupName & " (" & CStr(node.Nodes.Count) & ")"

            Dim assignment As xml_node = CType(module_ship.Assignments(node("assignmment")), xml_node)
            groupName = groupName & ": " & module_translate.Languages.GetText(Convert.ToString(assignment("name")))
            Paint_Group(g, dx, dy, group_Id, groupName, groupIsCollapsed, Nothing, Nothing, Nothing)

            ' A collapsed group shows only its header row.
            If groupIsCollapsed = True Then Continue For

            'ships
            Dim sortedList As New SortedList(Of String, xml_node)
            ' Ships are keyed by their displayed name plus code, so the SortedList yields them in
            ' name order.
            For Each itemShip As xml_node In node.Nodes
                Dim itemName As String = module_translate.Languages.GetText(Convert.ToString(itemShip("name")))
                If itemShip("code") IsNot Nothing AndAlso itemShip("code").Length > 0 Then itemName = itemName & " (" & itemShip("code") & ")"
                ' SortedList.Add throws ArgumentException on a duplicate key. Two ships with the
                ' same name and code get a suffix on the key, which is not drawn.
                Do While sortedList.ContainsKey(itemName)
                    itemName = itemName & "_"
                Loop
                sortedList.Add(itemName, itemShip)
            Next
            Dim separated As Boolean = False
            ' Each Paint_Call overwrites separated, so after the loop it reflects only the last
            ' ship. It is True when that ship was drawn as a group header, which Paint_Group
            ' already ends with a separator.
            For Each kvp As KeyValuePair(Of String, xml_node) In sortedList
                Paint_Ship(g, dx + 14, dy, kvp.Value, separated)
            Next
            ' The extra separator is added only when the last row was a plain ship line.
            If separated = False Then Call Paint_Separator(g, dx, dy)
        Next
    End Sub

    'docked ships
    Private Sub Paint_Docked_Ships(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal item As xml_node)
        ' Each entry in this analyzer result holds the actual ship node under its "ship" child.
        Dim analizer As xml_node = module_Station.Analyzer_Docked_Ships(item, mGalaxyComplex)
        ' A Nothing or empty result draws no header.
        If analizer Is Nothing OrElse analizer.Nodes.Count = 0 Then Return

        Dim groupColor As Color = Color.WhiteSmoke
        Dim groupIsCollapsed As Boolean = True
        ' The id is fixed, so every station and ship shares one collapse state for its docked
        ' list.
        Dim group_Id As String = "station_docked"
        If mGroupsState.Contains(group_Id) = True Then groupIsCollapsed = CBool(mGroupsState(group_Id).state)
        SetGroup(group_Id, groupIsCollapsed, False)

        ' The header shows the docked count, e.g. "... (4)".
        Dim groupName As String = module_translate.Languages.GetText("{1001,3265}").Trim & " (" & analizer.Nodes.Count & ")"

        Call Paint_Group(g, dx, dy, group_Id, groupName, groupIsCollapsed, Nothing, Nothing, Nothing)

        If groupIsCollapsed = True Then Return

        ' dx is ByVal, so this 14 px indent affects only this call's rows.
        dx = dx + 14
        Dim sortedList As New SortedList(Of String, xml_node)
        For Each itemShip As xml_node In analizer.Nodes
            ' The sort key takes the name from the wrapped ship and the code from the entry
            ' itself, with "_" appended until it is unique, as in Paint_Subordinates.
            Dim name As String = module_translate.Languages.GetText(CStr(module_ship.GetShipNameParams(CType(itemShip("ship"), xml_node), True)(0)))
            If itemShip("code") IsNot Nothing AndAlso itemShip("code").Length > 0 Then name = name & " (" & itemShip("code") & ")"
            Do While sortedList.ContainsKey(name)
                name = name & "_"
            Loop
            sortedList.Add(name, itemShip)
        Next
        Dim separated As Boolean = False
        For Each kvp As KeyValuePair(Of String, xml_node) In sortedList
            ' Paint_Ship unwraps the "ship" child itself, so the entry is passed as it is.
            Call Paint_Ship(g, dx, dy, kvp.Value, separated)
        Next
        If separated = False Then Call Paint_Separator(g, dx, dy)
    End Sub

    Private Sub Paint_Buildtasks(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)
        ' Only Nothing skips the section; an empty result still draws a header with count (0).
        Dim buildTasks As xml_node = module_Station.Analyzer_Buildtasks(station, mGalaxyComplex, False)
        If buildTasks Is Nothing Then Return

        Dim groupColor As Color = Color.WhiteSmoke
        Dim groupIsCollapsed As Boolean = True
        Dim group_Id As String = "station_buildtasks"
        If mGroupsState.Contains(group_Id) = True Then groupIsCollapsed = CBool(mGroupsState(group_Id).state)
        SetGroup(group_Id, groupIsCollapsed, False)

        Dim groupName As String = module_translate.Languages.GetText("{1001,8328}").Trim & " (" & buildTasks.Nodes.Count & ")"

        Call Paint_Group(g, dx, dy, group_Id, groupName, groupIsCollapsed, Nothing, Nothing, Nothing)

        If groupIsCollapsed = True Then Return

        dx = dx + 14
        Dim sortedList As New SortedList(Of String, xml_node)
        Dim n As Integer = 0
        For Each buildTask As xml_node In buildTasks.Nodes
            n += 1
            Dim itemName As String = module_translate.Languages.GetText(Convert.ToString(buildTask("name")))
            If buildTask("code") IsNot Nothing AndAlso buildTask("code").Length > 0 Then
                itemName = itemName & " (" & buildTask("code") & ")"
            Else
                ' A task with no code gets its 1-based position appended, e.g. the third task "X"
                ' becomes key "X_3". This keeps apart code-less tasks that share a name.
                itemName = itemName & "_" & CStr(n)
            End If
            ' The "0_" prefix groups player tasks together in the sort, ahead of keys that start
            ' with a letter.
            If Convert.ToString(buildTask("owner")) = "player" Then itemName = "0_" & itemName
            sortedList.Add(itemName, buildTask)
        Next
        For Each kvp As KeyValuePair(Of String, xml_node) In sortedList
            Dim node As xml_node = kvp.Value
            Dim nameColor As Color = node("nameColor")
            ' The drawn text is rebuilt from the node, so the "_n" and "0_" sort decorations never
            ' reach the screen.
            Dim text As String = module_translate.Languages.GetText(Convert.ToString(node("name")))
            If node("code") IsNot Nothing AndAlso node("code").Length > 0 Then text = text & " (" & node("code") & ")"
            ' The icon is tinted with the task's nameColor. param is Nothing, so the name gets the
            ' full row width.
            Call Paint_String(g, dx, dy, text, nameColor, uiF_NORMAL, Nothing, Me.mForeColor, uiF_NORMAL, Nothing, New Object() {node("icon"), nameColor})
        Next
        ' Build task rows are plain strings, so a closing separator is always added.
        Call Paint_Separator(g, dx, dy)
    End Sub

    Private Sub Paint_Ship(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node, ByRef separated As Boolean)
        If ship Is Nothing Then Return
        ' Accepts either a ship node or an analyzer entry that wraps it under "ship".
        If ship("ship") IsNot Nothing Then ship = CType(ship("ship"), xml_node)

        ' The return values are discarded. The checks below read the "analyzer.subordinates*" and
        ' "analyzer.docked*" keys from the ship node itself. These calls run only while the amount
        ' key is absent.
        If ship("analyzer.subordinates.amount") Is Nothing Then Call module_Station.Analyzer_Subordinates_Ships(ship, mGalaxyComplex)
        If ship("analyzer.docked.amount") Is Nothing Then Call module_Station.Analyzer_Docked_Ships(ship, mGalaxyComplex)

        ' params(0) is the name text key and params(4) the icon name.
        Dim params() As Object = module_ship.GetShipNameParams(ship, True)
        Dim shipName As String = module_translate.Languages.GetText(Convert.ToString(params(0)))
        Dim shipColor As Color = GetFactionColor(Convert.ToString(ship("owner")))
        Dim iconName As String = Convert.ToString(params(4))

        If ship("code") IsNot Nothing AndAlso ship("code").Length > 0 Then shipName = shipName & " (" & ship("code") & ")"

        Dim textParams As Object = New Object() {iconName, shipColor}
        Dim groupName As String = Nothing
        Dim groupIsCollapsed As Boolean = True
        Dim group As ui_draw.uiGROUP = Nothing
        ' Or evaluates both sides. A ship with either subordinates or docked ships becomes a
        ' collapsible header instead of a plain line.
        If (ship("analyzer.subordinates") IsNot Nothing AndAlso (ship("analyzer.subordinates.amount") > 0)) Or
           (ship("analyzer.docked") IsNot Nothing AndAlso (ship("analyzer.docked.amount") > 0)) Then

            ' The id is keyed by ship id, so a ship keeps its collapse state wherever it appears
            ' in the tree.
            groupName = ship("id") & "_group"
            If mGroupsState.Contains(groupName) = True Then groupIsCollapsed = CBool(mGroupsState(groupName).State)
            SetGroup(groupName, groupIsCollapsed, True)
            group = CType(mGroups(groupName), ui_draw.uiGROUP)

            Paint_Group(g, dx, dy, groupName, shipName, groupIsCollapsed, New Object(1) {shipColor, uiF_NORMAL}, Nothing, textParams)
            ' separated tells the caller that Paint_Group already drew a separator under this row.
            separated = True
        Else
            Paint_String(g, dx, dy, shipName, shipColor, uiF_NORMAL, Nothing, Me.mForeColor, uiF_NORMAL, Nothing, textParams)
            separated = False
        End If

        ' Leaf ships and collapsed ships stop here. Expanded ships recurse one 14 px indent deeper
        ' per level.
        If group Is Nothing OrElse groupIsCollapsed = True Then Return

        Paint_Subordinates(g, dx + 14, dy, ship)
        Paint_Docked_Ships(g, dx + 14, dy, ship)
    End Sub

    'text
    Private Overloads Sub Paint_String(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal text As String, ByVal textColor As Color, ByVal textFont As Font, ByVal param As String, ByVal paramColor As Color, ByVal paramFont As Font, Optional ByVal progressValue As Object = Nothing, Optional ByVal svgParams As Object = Nothing)
        ' The width runs from dx to the panel's right edge, minus the scrollbar.
        Dim width As Integer = mStationInfoWidth - Me.Scroll.Width - dx
        Dim rect As Rectangle = ui_draw.uiGetRectangle(dx, dy + 2, width, ui_draw.uiSIZE_CELL_HEIGHT - 4)
        Dim progressDrawed As Boolean = False
        ' Rows outside the visible clip are not drawn, but dy is still advanced at the end so
        ' later rows keep their positions.
        If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then
            If progressValue IsNot Nothing Then
                progressDrawed = True
                Dim backgroundStr As New SolidBrush(Color.FromArgb(100, Color.Navy))
                Dim foregroundStr As New SolidBrush(Color.SteelBlue)
                g.FillRectangle(backgroundStr, rect)
                ' progressValue is a fraction of the row. With a 200 px row and 0.25, the
                ' SteelBlue fill is 50 px wide over the translucent Navy background.
                rect.Width = CInt(rect.Width * progressValue)
                g.FillRectangle(foregroundStr, rect)
                backgroundStr.Dispose()
                foregroundStr.Dispose()
            End If

            ' rect is rebuilt because the progress fill shrank rect.Width.
            rect = ui_draw.uiGetRectangle(dx, dy + 2, width, ui_draw.uiSIZE_CELL_HEIGHT - 4)
            If svgParams IsNot Nothing Then
                Dim svgImageName As String = CStr(svgParams(0))
                Dim iconColor As Color = CType(svgParams(1), Color)
                If (svgImageName IsNot Nothing) AndAlso (module_svg.SVGImages.Contains(svgImageName)) = True Then
                    Dim rectSmall As Rectangle = uiGetRectangle(dx, dy + 2, ui_draw.uiSIZE_CELL_HEIGHT - 4, ui_draw.uiSIZE_CELL_HEIGHT - 4)
                    ui_draw.uiDRAW_SVG(True, CType(module_svg.SVGImages(svgImageName), svg), ImageLayout.Zoom, g, rectSmall, Me.mBackColor, iconColor, False, Nothing, 0, False, {"black"})
                    ' The icon takes one square cell at the left. The text then starts one cell
                    ' height further right, with width reduced by the same amount.
                    dx += ui_draw.uiSIZE_CELL_HEIGHT
                    width -= ui_draw.uiSIZE_CELL_HEIGHT
                End If
            End If

            rect = ui_draw.uiGetRectangle(dx, dy, width, ui_draw.uiSIZE_CELL_HEIGHT)

            If param IsNot Nothing Then
                ' Adds 2 px of padding and caps the result at the row width, so the value never
                ' extends left of dx.
                Dim paramTextWidth As Single = g.MeasureString(param, paramFont).Width + 2
                If paramTextWidth > width Then paramTextWidth = width
                ' The value is right-aligned. For example, width 300 and a 60 px param put the
                ' value at dx+240 and leave 240 px for the label, or 228 when a progress bar is
                ' drawn.
                rect = ui_draw.uiGetRectangle(CInt(width - paramTextWidth + dx), dy, CInt(paramTextWidth), ui_draw.uiSIZE_CELL_HEIGHT)
                If progressDrawed = True Then rect.X -= 12
                Call ui_draw.uiDRAW_Text(param, g, rect, paramColor, Color.Transparent, paramFont, ui_draw.uiSF_RIGHT, False, False)
                rect.X = dx
                rect.Width = CInt(width - paramTextWidth)
                If progressDrawed = True Then rect.Width -= 12
            End If
            ' When the param fills the whole row, the label width is 0 and the label is skipped.
            If rect.Width <> 0 Then
                Call ui_draw.uiDRAW_Text(text, g, rect, textColor, Color.Transparent, textFont, ui_draw.uiSF_LEFT, False, False)
            End If
        End If

        ' dy advances by one cell height whether or not the row was drawn.
        dy += ui_draw.uiSIZE_CELL_HEIGHT
    End Sub

    'group
    Private Overloads Sub Paint_Group(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group_Id As String, ByVal groupName As String, ByVal collapsed As Boolean, Optional ByVal captionParams As Object = Nothing, Optional ByVal infoParams As Object = Nothing, Optional ByVal svgParams As Object = Nothing)
        Dim width As Integer = mStationInfoWidth - Me.Scroll.Width - dx
        ' The visibility test uses a full-panel-width row.
        Dim rect As Rectangle = ui_draw.uiGetRectangle(dx, dy, mStationInfoWidth, ui_draw.uiSIZE_CELL_HEIGHT)
        Dim track As ui_draw.uiTRACKED_ITEM = Nothing
        Dim progressDrowed As Boolean = False
        If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then

            rect = ui_draw.uiGetRectangle(dx, dy + 2, 12, ui_draw.uiSIZE_CELL_HEIGHT - 4)
            ' A 12 px collapser box is drawn at the row start. Its tracked item carries group_Id
            ' in Tag and is added to mTrackedItems.
            track = ui_draw.uiDRAW_Collapser(True, collapsed, g, rect, Color.Transparent, False)
            If track IsNot Nothing Then track.Tag = group_Id : mTrackedItems.Add(track, Nothing, Nothing, Nothing)

            ' The caption and icon start 14 px right of the collapser.
            dx += 14
            rect = ui_draw.uiGetRectangle(dx, dy, mStationInfoWidth - dx - ui_draw.uiSIZE_CELL_HEIGHT, ui_draw.uiSIZE_CELL_HEIGHT)

            If svgParams IsNot Nothing Then
                Dim svgImageName As String = CStr(svgParams(0))
                Dim iconColor As Color = CType(svgParams(1), Color)
                If (svgImageName IsNot Nothing) AndAlso (module_svg.SVGImages.Contains(svgImageName)) = True Then
                    Dim rectSmall As Rectangle = uiGetRectangle(dx, dy + 2, ui_draw.uiSIZE_CELL_HEIGHT - 4, ui_draw.uiSIZE_CELL_HEIGHT - 4)
                    ui_draw.uiDRAW_SVG(True, CType(module_svg.SVGImages(svgImageName), svg), ImageLayout.Zoom, g, rectSmall, Me.mBackColor, iconColor, False, Nothing, 0, False, {"black"})
                    dx += ui_draw.uiSIZE_CELL_HEIGHT
                    width -= ui_draw.uiSIZE_CELL_HEIGHT
                End If
            End If

            rect = ui_draw.uiGetRectangle(dx, dy, width, ui_draw.uiSIZE_CELL_HEIGHT)
            ' infoParams, when given, is {text, color, font}, drawn right-aligned. The caption
            ' rect is then narrowed to start at dx.
            If infoParams IsNot Nothing Then
                Dim infoText As String = CStr(infoParams(0))
                Dim infoColor As Color = CType(infoParams(1), Color)
                Dim infoFont As Font = CType(infoParams(2), Font)

                Dim paramTextWidth As Single = g.MeasureString(infoText, infoFont).Width + 2
                rect = ui_draw.uiGetRectangle(CInt(width - paramTextWidth + dx - 14), dy, CInt(paramTextWidth), ui_draw.uiSIZE_CELL_HEIGHT)
                If progressDrowed = True Then rect.X -= 12
                Call ui_draw.uiDRAW_Text(infoText, g, rect, infoColor, Color.Transparent, infoFont, ui_draw.uiSF_RIGHT, False, False)
                rect.X = dx
                rect.Width = CInt(width - paramTextWidth - dx)
                If progressDrowed = True Then rect.Width -= 12
            End If

            ' The default caption is bold WhiteSmoke. captionParams supplies {color, font}, as
            ' Paint_Ship does with the faction color and normal font.
            Dim textFont As Font = ui_draw.uiF_BOLD
            Dim textColor As Color = Color.WhiteSmoke
            If captionParams IsNot Nothing Then textColor = CType(captionParams(0), Color) : textFont = CType(captionParams(1), Font)
            ui_draw.uiDRAW_Text(module_translate.Languages.GetText(groupName), g, rect, textColor, Color.Transparent, textFont, ui_draw.uiSF_LEFT, False, False)
        End If
        ' dy advances and the separator is drawn below the header whether or not the row was
        ' visible.
        dy += ui_draw.uiSIZE_CELL_HEIGHT
        Call Paint_Separator(g, dx, dy)
    End Sub

    Private Sub setAvailableWares()
        ' Keeps only the items of the "1_economy" group. If GetWareGroups returns Nothing,
        ' mWaresGroups stays Nothing.
        mWaresGroups = module_ware.GetWareGroups(module_ware.Wares, Nothing, Nothing)
        If mWaresGroups IsNot Nothing Then
            mWaresGroups = CType(mWaresGroups("1_economy").Items, Collection)
        End If
    End Sub

    Private Function Paint_Settings(ByVal g As Graphics) As Integer
        Dim bg As New SolidBrush(Color.Black)

        ' Without a scrollbar, the scroll offset is 0.
        Dim scl As Long = 0
        If Me.Scroll IsNot Nothing Then : scl = Me.Scroll.Value : End If

        ' Option rows start one cell height plus 2 px down, shifted up by the scroll position. The
        ' first row is left for the caption, which is painted at y 0 last.
        Dim r As Integer = CInt(-scl + ui_draw.uiSIZE_CELL_HEIGHT + 2)
        Dim dx As Integer = 5
        Dim rectfBackground As Rectangle = ui_draw.uiGetRectangle(0, 0, mStationInfoWidth, Me.Container.ClientRectangle.Height)
        ' A black fill covers the full panel width and the container height before any row is
        ' drawn.
        g.FillRectangle(bg, rectfBackground)

        ' Each option gets a label key, its field's name as a string, and the current value.
        ' Sub-options are indented one cell height and appear only while their parent is on.
        Call Paint_Settings_Option(g, dx, r, "{1001,6}", "mSettingsShowShips", mSettingsShowShips)
        If mSettingsShowShips = True Then
            ' This label is translated text with "$NUMBER$" removed and trimmed, not a key.
            Call Paint_Settings_Option(g, dx + uiSIZE_CELL_HEIGHT, r, Replace(module_translate.Languages.GetText("{30136,113}"), "$NUMBER$", "").Trim, "mSettingsShowLasertower", mSettingsShowLasertower)
            Call Paint_Settings_Option(g, dx + uiSIZE_CELL_HEIGHT, r, "{1001,8382}", "mSettingsShowWreck", mSettingsShowWreck)
        End If

        Call Paint_Settings_Option(g, dx, r, "{20001,403}", "mSettingsHighways", mSettingsHighways)
        If mSettingsHighways = True Then
            Call Paint_Settings_Option(g, dx + uiSIZE_CELL_HEIGHT, r, "{1016,10102}", "mSettingsHighwaysGuidance", mSettingsHighwaysGuidance)
        End If
        Call Paint_Settings_Option(g, dx, r, "{1001,3245}: {1021,7}", "mSettingsPoliticalMap", mSettingsPoliticalMap)
        Call Paint_Settings_Option(g, dx, r, "{1001,3252} \({30002,111}\)", "mSettingsTradeRelation", mSettingsTradeRelation)
        Call Paint_Settings_Option(g, dx, r, "{20102,5021}", "mSettingsShowKhaakStation", mSettingsShowKhaakStation)
        Call Paint_Settings_Option(g, dx, r, "{1001,11203}", "mSettingsShowFactionColor", mSettingsShowFactionColor)
        Call Paint_Settings_Option(g, dx, r, "{1001,8332}", "mSettingsShowResourceAreas", mSettingsShowResourceAreas)
        If mSettingsShowResourceAreas = True Then
            Call Paint_Settings_Option(g, dx + uiSIZE_CELL_HEIGHT, r, "{1001,9210}", "mSettingsShowImportedAreas", mSettingsShowImportedAreas)
        End If

        ' Exclamation options are drawn for player first, then for npc.
        Call Paint_Exclamations_Options(g, dx, r, "player")
        Call Paint_Exclamations_Options(g, dx, r, "npc")

        Dim str As String = "{20108,171}"
        ' With a ware selected, the label appends the ware's name after a colon.
        If mAnalizedWareId IsNot Nothing Then str = str & ": " & module_ware.Wares(Me.mAnalizedWareId)("name")

        Call Paint_Settings_Option(g, dx, r, str, "mSettingsAnalize", mSettingsAnalize)
        If mSettingsAnalize = True Then
            Call Paint_Filter_Groups(g, dx + uiSIZE_CELL_HEIGHT, r)
        End If

        Call Paint_Settings_Option(g, dx, r, "{1036,252}", "mSettingsShowAbandonedShips", mSettingsShowAbandonedShips)
        ' The agents-stations option appears only when diplomacy is enabled.
        If module_diplomacy.DiplomacyEnabled Then
            Call Paint_Settings_Option(g, dx, r, "{1001,12817}", "mSettingShowAgentsStations", mSettingShowAgentsStations)
        End If
        ' The caption is drawn last at y 0, so scrolled rows do not move it and cannot cover it.
        Call Paint_Settings_Caption(g, dx, 0)

        ' Returns r as it stands after all the option calls.
        Return r
    End Function

End Class
