Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' Paints one collapsible group per subordinate assignment of a station or ship, advancing dy
    ''' by one cell per row. It is also reached recursively from Paint_Ship when an expanded ship
    ''' has subordinates of its own.
    ''' </summary>
    Private Sub Paint_Subordinates(g As Graphics, dx As Integer, ByRef dy As Integer, item As xml_node)
        If item Is Nothing Then Return

        Dim subordinates As xml_node = Nothing


        ' Stations and ships ("ship_" classes) use the same analyzer; any other class leaves
        ' subordinates as Nothing and nothing is painted.
        If item("class") = "station" Then
            subordinates = Analyzer_Subordinates_Ships(item, mGalaxyComplex)
        ElseIf item("class").Contains("ship_") Then
            subordinates = Analyzer_Subordinates_Ships(item, mGalaxyComplex)
        End If

        ' An amount of zero skips the whole block, so no empty group headers are drawn.
        If subordinates IsNot Nothing AndAlso subordinates("amount") <> 0 Then
            For Each assign As xml_node In subordinates.Nodes
                Dim groupId As String = Nothing

                If item("class") = "station" Then
                    ' Station groups are keyed by the station "key" and ship groups by the ship
                    ' "id", plus the assignment index. Each assignment of each item therefore
                    ' keeps its own collapsed state in mGroupsState.
                    groupId = "subordinates_station_" & item("key") & "_group_" & assign("index")
                ElseIf item("class").Contains("ship_") Then
                    groupId = "subordinates_ship_" & item("id") & "_group_" & assign("index")
                End If


                If groupId IsNot Nothing Then
                    ' Groups start collapsed until a stored state exists for this id.
                    Dim groupCollapsed As Boolean = True

                    If mGroupsState.Contains(groupId) Then
                        groupCollapsed = mGroupsState(groupId).state
                    End If

                    SetGroup(groupId, groupCollapsed, True)
                    Dim group As ui_draw.uiGROUP = mGroups(groupId)

                    ' Caption is the translated template with "%s" replaced by the assignment
                    ' index text, then the member count and the assignment name. For index 2 with
                    ' 3 ships it reads "<template with index text> (3): <assignment name>".
                    Dim txt As String = Languages.GetText("{1001,8398}") 'SUBORDINATES
                    txt = Replace(txt, "%s", Languages.GetText("{20401," & assign("index") & "}"))
                    txt = txt & " (" & assign.Nodes.Count & ")"

                    ' Assignment metadata is looked up through the node's "assignmment" attribute,
                    ' spelled as the data stores it.
                    Dim assignment As xml_node = Assignments(assign("assignmment"))
                    txt = txt & ": " & Languages.GetText(assignment("name"))

                    Paint_Group(g, dx, dy, groupId, txt, groupCollapsed)

                    If groupCollapsed = False Then
                        'DRAWING SUBORDINATES
                        Dim subos As New SortedList(Of String, xml_node)
                        For Each subo As xml_node In assign.Nodes
                            Dim itxt As String = Languages.GetText(subo("name"))
                            If subo("code") IsNot Nothing AndAlso subo("code").Length > 0 Then
                                itxt = itxt & " (" & subo("code") & ")"
                            End If
                            subos.Add(UniqueKey(subos, itxt), subo)
                        Next

                        ' Paint_Ship sets this to True when the last ship it drew was a group,
                        ' because Paint_Group already ends with a separator. The extra separator
                        ' below is drawn only after a plain row.
                        Dim separated As Boolean = False

                        For Each subo As KeyValuePair(Of String, xml_node) In subos
                            Dim shp As xml_node = subo.Value
                            ' Members are indented 14 pixels, matching the collapser width plus
                            ' gap used in Paint_Group.
                            Paint_Ship(g, dx + 14, dy, shp, separated)
                        Next

                        If separated = False Then
                            Paint_Separator(g, dx, dy)
                        End If

                    End If

                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Paints a single collapsible "docked" group listing the ships docked at the item, sorted by
    ''' name. It returns early without a header when the analyzer gives nothing or an empty list.
    ''' </summary>
    Private Sub Paint_Docked_Ships(g As Graphics, dx As Integer, ByRef dy As Integer, item As xml_node)
        Dim docked As xml_node = Analyzer_Docked_Ships(item, mGalaxyComplex)

        If docked Is Nothing Then Return
        If docked.Nodes.Count = 0 Then Return

        Dim groupColor As Color = Color.WhiteSmoke

        Dim docGroupcollapsed As Boolean = True
        ' The id is constant, so one collapsed state is shared by the docked list of every station
        ' and ship.
        Dim docGroupId As String = "station_docked"

        If mGroupsState.Contains(docGroupId) Then
            docGroupcollapsed = mGroupsState(docGroupId).state
        End If

        SetGroup(docGroupId, docGroupcollapsed, False)

        Dim docCaption As String = Languages.GetText("{1001,3265}").Trim & " (" & docked.Nodes.Count & ")"

        Paint_Group(g, dx, dy, docGroupId, docCaption, docGroupcollapsed)

        If docGroupcollapsed = False Then

            'drawing docked ships
            dx += 14

            Dim dockeds As New SortedList(Of String, xml_node)
            For Each docked_ship As xml_node In docked.Nodes
                ' Docked entries wrap the ship under "ship"; its display name comes from the first
                ' element of GetShipNameParams.
                Dim itxt As String = Languages.GetText(GetShipNameParams(docked_ship("ship"), True)(0))
                If docked_ship("code") IsNot Nothing AndAlso docked_ship("code").Length > 0 Then
                    itxt = itxt & " (" & docked_ship("code") & ")"
                End If
                dockeds.Add(UniqueKey(dockeds, itxt), docked_ship)
            Next

            Dim separated As Boolean = False

            For Each docrec As KeyValuePair(Of String, xml_node) In dockeds
                Dim docked_ship As xml_node = docrec.Value
                ' Paint_Ship unwraps the "ship" child itself, so the wrapper node is passed as is.
                Paint_Ship(g, dx, dy, docked_ship, separated)
            Next

            If separated = False Then
                Paint_Separator(g, dx, dy)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Paints the build-task group of a station. Unlike the docked list it is drawn even when there
    ''' are zero tasks, showing a count of (0), and the tasks are plain rows with an icon rather
    ''' than expandable ships.
    ''' </summary>
    Private Sub Paint_Buildtasks(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        Dim builds As xml_node = Analyzer_Buildtasks(station, mGalaxyComplex, False)

        If builds Is Nothing Then Return

        Dim groupColor As Color = Color.WhiteSmoke

        Dim docGroupcollapsed As Boolean = True
        ' Constant id: the expanded state of build tasks is shared across all stations.
        Dim docGroupId As String = "station_buildtasks"

        If mGroupsState.Contains(docGroupId) Then
            docGroupcollapsed = mGroupsState(docGroupId).state
        End If

        SetGroup(docGroupId, docGroupcollapsed, False)

        Dim docCaption As String = Languages.GetText("{1001,8328}").Trim & " (" & builds.Nodes.Count & ")"

        Paint_Group(g, dx, dy, docGroupId, docCaption, docGroupcollapsed)

        If docGroupcollapsed = False Then

            dx += 14

            Dim buildsL As New SortedList(Of String, xml_node)
            ' A running index makes sort keys unique for tasks without a code; for example, two
            ' unnamed-code tasks "X" become "X_1" and "X_2".
            Dim index As Integer = 0
            For Each build As xml_node In builds.Nodes
                index += 1

                Dim itxt As String = Languages.GetText(build("name"))
                If build("code") IsNot Nothing AndAlso build("code").Length > 0 Then
                    itxt = itxt & " (" & build("code") & ")"
                Else
                    itxt = itxt & "_" & index
                End If
                ' The "0_" prefix makes player-owned tasks sort ahead of the others, since digits
                ' order before letters. The prefix is used only in the key, never in the painted
                ' text.
                If build("owner") = "player" Then itxt = "0_" & itxt
                buildsL.Add(itxt, build)
            Next

            For Each docrec As KeyValuePair(Of String, xml_node) In buildsL
                Dim build As xml_node = docrec.Value
                Dim bcolor As Color = build("nameColor")
                ' The visible text is rebuilt from name and code, so the index suffix and player
                ' prefix never appear. The task icon is tinted with the task's own name colour.
                Paint_String(g, dx, dy, Languages.GetText(build("name")) & If(build("code") Is Nothing OrElse build("code").Length = 0, "", " (" & build("code") & ")"), bcolor, ui_draw.uiF_NORMAL, Nothing, mForeColor, ui_draw.uiF_NORMAL, Nothing, {build("icon"), bcolor})
            Next

            ' Always closes the list with a separator, because build rows are never groups.
            Paint_Separator(g, dx, dy)

        End If

    End Sub

    ''' <summary>
    ''' Paints one ship either as a plain row or, when it has subordinates or docked ships, as a
    ''' collapsible group. When expanded, that group recurses into Paint_Subordinates and
    ''' Paint_Docked_Ships. separated reports back which case was drawn.
    ''' </summary>
    Private Sub Paint_Ship(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node, ByRef separated As Boolean)
        If ship Is Nothing Then Return
        ' Docked-ship records wrap the real ship node, so it is unwrapped before any lookup.
        If ship("ship") IsNot Nothing Then ship = ship("ship")

        ' Runs each analyzer only when its amount key is still missing, before the "analyzer.*"
        ' keys are read below. Repainting the same ship does not repeat the analysis.
        If ship("analyzer.subordinates.amount") Is Nothing Then
            Analyzer_Subordinates_Ships(ship, mGalaxyComplex)
        End If

        If ship("analyzer.docked.amount") Is Nothing Then
            Analyzer_Docked_Ships(ship, mGalaxyComplex)
        End If

        Dim params As Object() = GetShipNameParams(ship, True)
        Dim nTxt As String = Languages.GetText(params(0))
        Dim txtColor As Color = GetFactionColor(ship("owner"))
        ' The fifth element of the name parameters is used as the icon name for this row.
        Dim idGood As String = params(4)

        If ship("code") IsNot Nothing AndAlso ship("code").Length > 0 Then
            nTxt = nTxt & " (" & ship("code") & ")"
        End If

        Dim paramsString As Object = {idGood, txtColor}

        Dim gropuId As String = Nothing
        Dim groupCollapased As Boolean = True
        Dim group As ui_draw.uiGROUP = Nothing

        ' A ship becomes a group if either count is above zero. Each side is guarded by AndAlso,
        ' so a missing analyzer node never reaches the comparison.
        If (ship("analyzer.subordinates") IsNot Nothing AndAlso ship("analyzer.subordinates.amount") > 0) Or
            (ship("analyzer.docked") IsNot Nothing AndAlso ship("analyzer.docked.amount") > 0) Then

            ' Group state is keyed by ship id alone, so the same ship reached through different
            ' parents shares one expanded state.
            gropuId = ship("id") & "_group"

            If mGroupsState.Contains(gropuId) Then
                groupCollapased = mGroupsState(gropuId).State
            End If

            SetGroup(gropuId, groupCollapased, True)
            group = mGroups(gropuId)

            ' Caption colour comes from the owner faction, passed as the {colour, font} pair
            ' Paint_Group expects, with the ship icon alongside.
            Paint_Group(g, dx, dy, gropuId, nTxt, groupCollapased, {txtColor, ui_draw.uiF_NORMAL}, Nothing, paramsString)
            separated = True
        Else
            Paint_String(g, dx, dy, nTxt, txtColor, ui_draw.uiF_NORMAL, Nothing, mForeColor, ui_draw.uiF_NORMAL, Nothing, paramsString)
            separated = False
        End If

        ' Recursion happens only for grouped, expanded ships, and children are indented another 14
        ' pixels per level.
        If group IsNot Nothing AndAlso groupCollapased = False Then
            Paint_Subordinates(g, dx + 14, dy, ship)
            Paint_Docked_Ships(g, dx + 14, dy, ship)
        End If

    End Sub

    ''' <summary>
    ''' Draws one row of cell height: an optional progress bar, an optional icon, left-aligned text
    ''' and an optional right-aligned param. dy always advances by one cell, even when the row lies
    ''' outside the clip and nothing is drawn, so the rows below keep their positions.
    ''' </summary>
    Private Sub Paint_String(g As Graphics, dx As Integer, ByRef dy As Integer, text As String, textColor As Color, textFont As Font, param As String, paramColor As Color, paramFont As Font, Optional progressValue As Object = Nothing, Optional svgParams As Object = Nothing)
        ' Room left for the row. For example, a panel of 300 with a 17-pixel scrollbar at indent
        ' 14 gives w = 269.
        Dim w As Integer = mStationInfoWidth - Scroll.Width - dx
        Dim r As Rectangle = ui_draw.uiGetRectangle(dx, dy + 2, w, ui_draw.uiSIZE_CELL_HEIGHT - 4)
        Dim progressUsed As Boolean = False

        ' Drawing is skipped for rows outside the visible clip to avoid work while scrolling.
        If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then

            If progressValue IsNot Nothing Then
                'Painting progress
                progressUsed = True
                Dim bPercentBack As New SolidBrush(color.FromArgb(100, Color.Navy))
                Dim bPercentFore As New SolidBrush(Color.SteelBlue)
                g.FillRectangle(bPercentBack, r)
                ' progressValue is a fraction of the full width. With 269 pixels and 0.4 the bar
                ' becomes 107.6, rounded to 108 on assignment to the integer width.
                r.Width = r.Width * progressValue
                g.FillRectangle(bPercentFore, r)

                bPercentBack.Dispose()
                bPercentFore.Dispose()
            End If

            ' Rebuilt because the progress step shrank r.
            r = ui_draw.uiGetRectangle(dx, dy + 2, w, ui_draw.uiSIZE_CELL_HEIGHT - 4)
            If svgParams IsNot Nothing Then
                Dim svgName As String = svgParams(0)
                Dim svgColor As Color = If(svgParams(1), Nothing)
                If svgName IsNot Nothing AndAlso SVGImages.Contains(svgName) Then
                    Dim svgRect As Rectangle = ui_draw.uiGetRectangle(dx, dy + 2, ui_draw.uiSIZE_CELL_HEIGHT - 4, ui_draw.uiSIZE_CELL_HEIGHT - 4)
                    ui_draw.uiDRAW_SVG(True, SVGImages(svgName), ImageLayout.Zoom, g, svgRect, mBackColor, svgColor, False, Nothing, 0F, False, {"black"})
                    ' The icon takes one square cell, so text starts one cell further right and
                    ' loses that much width.
                    dx += ui_draw.uiSIZE_CELL_HEIGHT
                    w -= ui_draw.uiSIZE_CELL_HEIGHT
                End If
            End If

            r = ui_draw.uiGetRectangle(dx, dy, w, ui_draw.uiSIZE_CELL_HEIGHT)
            If param IsNot Nothing Then
                ' Param width is its measured width plus 2, clamped to the row width. For w = 269
                ' and a 40-pixel param the param box starts at dx + 227, and the text gets 227
                ' pixels.
                Dim s2 As Single = g.MeasureString(param, paramFont).Width + 2
                If s2 > w Then s2 = w
                Dim r2 As Rectangle = ui_draw.uiGetRectangle(w - s2 + dx, dy, s2, ui_draw.uiSIZE_CELL_HEIGHT)
                If progressUsed Then
                    ' With a progress bar the param moves 12 pixels left, and the text shrinks by
                    ' the same amount below.
                    r2.X -= 12
                End If
                ui_draw.uiDRAW_Text(param, g, r2, paramColor, Color.Transparent, paramFont, ui_draw.uiSF_RIGHT, False, False)
                r.X = dx
                r.Width = w - s2
                If progressUsed Then
                    r.Width -= 12
                End If
            End If

            ' An integer width is used as a condition: any non-zero width draws the text, and zero
            ' skips it.
            If r.Width Then
                ui_draw.uiDRAW_Text(text, g, r, textColor, Color.Transparent, textFont, ui_draw.uiSF_LEFT, False, False)
            End If

        End If


        dy = dy + ui_draw.uiSIZE_CELL_HEIGHT
    End Sub

    ''' <summary>
    ''' The text itself as a sort key, or the text with "_2", "_3" and so on when the list already
    ''' holds it, so ships of the same name and code are all drawn.
    ''' </summary>
    Private Shared Function UniqueKey(list As SortedList(Of String, xml_node), text As String) As String
        Dim key As String = text
        Dim n As Integer = 1
        While list.ContainsKey(key)
            n += 1
            key = text & "_" & n
        End While
        Return key
    End Function

    ''' <summary>
    ''' Draws a group header: a clickable collapser, an optional icon, optional right-aligned info
    ''' and the caption. It then advances dy one cell and always draws a separator, which is why
    ''' callers track whether a separator was already drawn.
    ''' </summary>
    Private Sub Paint_Group(g As Graphics, dx As Integer, ByRef dy As Integer, group_Id As String, groupName As String, collapsed As Boolean, Optional captionParams As Object = Nothing, Optional infoParams As Object = Nothing, Optional svgParams As Object = Nothing)
        Dim w As Integer = mStationInfoWidth - Scroll.Width - dx
        Dim r As Rectangle = ui_draw.uiGetRectangle(dx, dy, mStationInfoWidth, ui_draw.uiSIZE_CELL_HEIGHT)

        Dim trackedItem As ui_draw.uiTRACKED_ITEM = Nothing
        Dim progressUsed As Boolean = False

        If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then

            If group_Id IsNot Nothing Then
                r = ui_draw.uiGetRectangle(dx, dy + 2, 12, ui_draw.uiSIZE_CELL_HEIGHT - 4)
                ' The collapser's tracked item is tagged with the group id and added to
                ' mTrackedItems, tying the drawn toggle to this group.
                trackedItem = ui_draw.uiDRAW_Collapser(True, collapsed, g, r, Color.Transparent, False)
                If trackedItem IsNot Nothing Then
                    trackedItem.Tag = group_Id
                    mTrackedItems.Add(trackedItem)
                End If
                ' Collapser is 12 wide plus a 2-pixel gap, giving the 14-pixel indent used by the
                ' callers.
                dx = dx + 14
            End If

            r = ui_draw.uiGetRectangle(dx, dy, mStationInfoWidth - dx - ui_draw.uiSIZE_CELL_HEIGHT, ui_draw.uiSIZE_CELL_HEIGHT)
            If svgParams IsNot Nothing Then
                Dim svgName As String = svgParams(0)
                Dim svgColor As Color = If(svgParams(1), Nothing)
                If svgName IsNot Nothing AndAlso SVGImages.Contains(svgName) Then
                    Dim svgRect As Rectangle = ui_draw.uiGetRectangle(dx, dy + 2, ui_draw.uiSIZE_CELL_HEIGHT - 4, ui_draw.uiSIZE_CELL_HEIGHT - 4)
                    ui_draw.uiDRAW_SVG(True, SVGImages(svgName), ImageLayout.Zoom, g, svgRect, mBackColor, svgColor, False, Nothing, 0F, False, {"black"})
                    dx += ui_draw.uiSIZE_CELL_HEIGHT
                    w -= ui_draw.uiSIZE_CELL_HEIGHT
                End If
            End If

            r = ui_draw.uiGetRectangle(dx, dy, w, ui_draw.uiSIZE_CELL_HEIGHT)
            If infoParams IsNot Nothing Then
                Dim text2 As String = infoParams(0)
                Dim fColor As Color = If(infoParams(1), Nothing)
                Dim font As Font = infoParams(2)
                Dim s2 As Single = g.MeasureString(text2, font).Width + 2
                ' Info text is right-aligned and kept 14 pixels clear of the row end.
                r = ui_draw.uiGetRectangle(w - s2 + dx - 14, dy, s2, ui_draw.uiSIZE_CELL_HEIGHT)
                If progressUsed Then
                    r.X -= 12
                End If
                ui_draw.uiDRAW_Text(text2, g, r, fColor, Color.Transparent, font, ui_draw.uiSF_RIGHT, False, False)
                r.X = dx
                r.Width = w - s2 - dx
                If progressUsed Then
                    r.Width -= 12
                End If
            End If

            ' Default caption is bold WhiteSmoke; captionParams overrides it with a {colour, font}
            ' pair.
            Dim fnt As Font = ui_draw.uiF_BOLD
            Dim fcl As Color = Color.WhiteSmoke
            If captionParams IsNot Nothing Then
                fcl = If(captionParams(0), Nothing)
                fnt = captionParams(1)
            End If

            ' groupName goes through Languages.GetText again, so callers may pass either a text id
            ' or already translated text.
            ui_draw.uiDRAW_Text(Languages.GetText(groupName), g, r, fcl, Color.Transparent, fnt, ui_draw.uiSF_LEFT, False, False)

        End If

        dy = dy + ui_draw.uiSIZE_CELL_HEIGHT


        Paint_Separator(g, dx, dy)

    End Sub

    ''' <summary>
    ''' Fills mWaresGroups with the items of the "1_economy" group, used for the ware-analysis
    ''' filter list.
    ''' </summary>
    Private Sub setAvailableWares()
        mWaresGroups = GetWareGroups(Wares, Nothing, Nothing)
        If mWaresGroups IsNot Nothing Then mWaresGroups = mWaresGroups("1_economy").Items
    End Sub

    ''' <summary>
    ''' Paints the settings panel on a black background and returns the y reached after the last
    ''' option. Sub-options are indented one cell and painted only while their parent toggle is on.
    ''' </summary>
    Private Function Paint_Settings(g As Graphics) As Integer
        Dim br As New SolidBrush(Color.Black)
        Dim offset As Long = 0
        If Scroll IsNot Nothing Then offset = Scroll.Value

        ' Rows start one cell (plus 2) below the top, shifted up by the scroll value. With no
        ' scroll and a 20-pixel cell, the first option sits at y = 22.
        Dim y As Integer = -offset + ui_draw.uiSIZE_CELL_HEIGHT + 2
        Dim x As Integer = 5

        Dim r As Rectangle = ui_draw.uiGetRectangle(0, 0, mStationInfoWidth, Container.ClientRectangle.Height)
        g.FillRectangle(br, r)
        br.Dispose()

        ' Each option passes the name of its backing field as a string next to its current value;
        ' the strings match the field names exactly.
        Paint_Settings_Option(g, x, y, "{1001,6}", "mSettingsShowShips", mSettingsShowShips)
        If mSettingsShowShips Then
            ' The "$NUMBER$" placeholder is removed and the result trimmed, so the text reads
            ' without a count.
            Paint_Settings_Option(g, x + ui_draw.uiSIZE_CELL_HEIGHT, y, Replace(Languages.GetText("{30136,113}"), "$NUMBER$", "").Trim, "mSettingsShowLasertower", mSettingsShowLasertower)
            Paint_Settings_Option(g, x + ui_draw.uiSIZE_CELL_HEIGHT, y, "{1001,8382}", "mSettingsShowWreck", mSettingsShowWreck)
        End If

        Paint_Settings_Option(g, x, y, "{20001,403}", "mSettingsHighways", mSettingsHighways)
        If mSettingsHighways Then
            Paint_Settings_Option(g, x + ui_draw.uiSIZE_CELL_HEIGHT, y, "{1016,10102}", "mSettingsHighwaysGuidance", mSettingsHighwaysGuidance)
        End If

        Paint_Settings_Option(g, x, y, "{1001,3245}: {1021,7}", "mSettingsPoliticalMap", mSettingsPoliticalMap)
        Paint_Settings_Option(g, x, y, "{1001,3252} \({30002,111}\)", "mSettingsTradeRelation", mSettingsTradeRelation)
        Paint_Settings_Option(g, x, y, "{20102,5021}", "mSettingsShowKhaakStation", mSettingsShowKhaakStation)
        Paint_Settings_Option(g, x, y, "{1001,11203}", "mSettingsShowFactionColor", mSettingsShowFactionColor)

        'resource areas
        Paint_Settings_Option(g, x, y, "{1001,8332}", "mSettingsShowResourceAreas", mSettingsShowResourceAreas)
        If mSettingsShowResourceAreas Then
            Paint_Settings_Option(g, x + ui_draw.uiSIZE_CELL_HEIGHT, y, "{1001,9210}", "mSettingsShowImportedAreas", mSettingsShowImportedAreas)
        End If

        'exclamation
        Paint_Exclamations_Options(g, x, y, "player")
        Paint_Exclamations_Options(g, x, y, "npc")

        'resource
        Dim rtext As String = "{20108,171}"
        If mAnalizedWareId IsNot Nothing Then
            rtext = rtext & ": " & Wares(mAnalizedWareId)("name")
        End If
        Paint_Settings_Option(g, x, y, rtext, "mSettingsAnalize", mSettingsAnalize)
        If mSettingsAnalize Then
            Paint_Filter_Groups(g, x + ui_draw.uiSIZE_CELL_HEIGHT, y)
        End If

        'abandoned ships
        Paint_Settings_Option(g, x, y, "{1036,252}", "mSettingsShowAbandonedShips", mSettingsShowAbandonedShips)

        'agent station
        If module_diplomacy.DiplomacyEnabled = True Then
            Paint_Settings_Option(g, x, y, "{1001,12817}", "mSettingShowAgentsStations", mSettingShowAgentsStations)
        End If

        ' The caption is painted last, at y = 0 and not from y, so it overdraws any options
        ' scrolled up under the header row.
        Paint_Settings_Caption(g, x, 0)

        ' y here is the scroll-adjusted bottom of the last option.
        Return y
    End Function

End Class
