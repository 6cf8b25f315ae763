Partial Public Class page_Map

    Inherits ui_Page_Template

    'info window width

    ''' <summary>
    ''' Draws up to four collapsible ammunition groups in a fixed order: units, countermeasures,
    ''' missiles, deployables. A group is drawn only when ShipInfo returns its block. Because dy is
    ''' ByRef, the caller's cursor ends up below the last group drawn, and the next section
    ''' continues from there.
    ''' </summary>
    Private Sub Paint_Ship_Ammunition(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)

        ' ShipInfo is called once, and all four blocks are read from that single result.
        Dim info As xml_node = ShipInfo(ship)
        Dim BlockUnits As xml_node = info.Item("units")
        Dim BlockCounter As xml_node = info.Item("countermeasures")
        Dim BlockMissiles As xml_node = info.Item("missiles")
        Dim BlockDeployable As xml_node = info.Item("deployable")

        'user defined units for chassis
        If (BlockUnits IsNot Nothing) Then

            ' A key with no entry in mGroupsState starts as True, which this code treats as
            ' collapsed: only the header is drawn and the item rows are skipped.
            Dim state As Boolean = True
            Dim key As String = "ship_units"
            If mGroupsState.Contains(key) Then state = mGroupsState.Item(key).state
            ' Registers the key with its current state before the header for that key is painted.
            Me.SetGroup(key, state, False)

            ' Text, colour and font shown on the right of the header; amount 3 and max 10 give
            ' "3/10". Both values are joined as they are, with no number formatting.
            Dim Res As Object = {BlockUnits.Item("amount").ToString & "/" & BlockUnits.Item("max"), mForeColor, uiF_NORMAL}
            Paint_Group(g, dx, dy, key, Languages.GetText("{1001,8}"), state, Nothing, Res, Nothing)
            ' Item rows and the closing separator appear only for an expanded group, so a
            ' collapsed group takes up just its header row.
            If Not state Then

                For Each ship_unit As xml_node In BlockUnits.Nodes
                    ' Each child node gives one row indented 14 pixels under the header, with its
                    ' name on the left and its amount on the right.
                    Paint_String(g, dx + 14, dy, ship_unit.Item("name"), mForeColor, uiF_NORMAL, ship_unit.Item("amount"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                Next
                Paint_Separator(g, dx, dy)

            End If

        End If

        'user defined counter for chassis
        If (BlockCounter IsNot Nothing) Then

            ' Same layout as the units block, but under its own key, so collapsing countermeasures
            ' leaves the other groups as they are.
            Dim state As Boolean = True
            Dim key As String = "ship_countermeasure"
            If mGroupsState.Contains(key) Then state = mGroupsState.Item(key).state
            Me.SetGroup(key, state, False)

            Dim Res As Object = {BlockCounter.Item("amount").ToString & "/" & BlockCounter.Item("max"), mForeColor, uiF_NORMAL}
            Paint_Group(g, dx, dy, key, Languages.GetText("{1001,8063}"), state, Nothing, Res, Nothing)
            If Not state Then

                For Each ship_counter As xml_node In BlockCounter.Nodes
                    Paint_String(g, dx + 14, dy, ship_counter.Item("name"), mForeColor, uiF_NORMAL, ship_counter.Item("amount"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                Next
                Paint_Separator(g, dx, dy)

            End If

        End If

        'user defined missiles for chassis
        If (BlockMissiles IsNot Nothing) Then

            Dim state As Boolean = True
            Dim key As String = "ship_missiles"
            If mGroupsState.Contains(key) Then state = mGroupsState.Item(key).state
            Me.SetGroup(key, state, False)

            ' The amount/max pair comes from the missiles block itself, not from adding up its
            ' children.
            Dim Res As Object = {BlockMissiles.Item("amount").ToString & "/" & BlockMissiles.Item("max"), mForeColor, uiF_NORMAL}
            Paint_Group(g, dx, dy, key, Languages.GetText("{1001,8062}"), state, Nothing, Res, Nothing)
            If Not state Then

                For Each ship_missiles As xml_node In BlockMissiles.Nodes
                    Paint_String(g, dx + 14, dy, ship_missiles.Item("name"), mForeColor, uiF_NORMAL, ship_missiles.Item("amount"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                Next
                Paint_Separator(g, dx, dy)

            End If

        End If

        'user defined deployables for chassis
        If (BlockDeployable IsNot Nothing) Then

            ' When all four blocks are missing, nothing is painted and dy keeps the value it came
            ' in with.
            Dim state As Boolean = True
            Dim key As String = "ship_deployable"
            If mGroupsState.Contains(key) Then state = mGroupsState.Item(key).state
            Me.SetGroup(key, state, False)

            Dim Res As Object = {BlockDeployable.Item("amount").ToString & "/" & BlockDeployable.Item("max"), mForeColor, uiF_NORMAL}
            Paint_Group(g, dx, dy, key, Languages.GetText("{1001,1332}"), state, Nothing, Res, Nothing)
            If Not state Then

                For Each ship_deployable As xml_node In BlockDeployable.Nodes
                    Paint_String(g, dx + 14, dy, ship_deployable.Item("name"), mForeColor, uiF_NORMAL, ship_deployable.Item("amount"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                Next
                Paint_Separator(g, dx, dy)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Draws one collapsible equipment group. When expanded, it lists engines, thrusters, shields,
    ''' weapons, turret groups, shield groups and software in that order, with a half-row gap
    ''' between consecutive categories that are present.
    ''' </summary>
    Private Sub Paint_Ship_Equipmnets(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        Dim shiInfo As xml_node = ShipInfo(ship)
        Dim BlockEngines As xml_node = shiInfo.Item("engines")
        Dim BlockTruster As xml_node = shiInfo.Item("truster")
        Dim BlockShields As xml_node = shiInfo.Item("shields")
        Dim BlockWeapons As xml_node = shiInfo.Item("weapons")
        Dim BlockGroupTurrets As xml_node = shiInfo.Item("groupTurrets")
        Dim BlockGroupShields As xml_node = shiInfo.Item("groupShields")
        Dim BlockSoftware As xml_node = shiInfo.Item("software")
        Dim hasSurface As Boolean = False

        Dim key As String

        ' If none of the seven blocks exists, the method returns before drawing the header, so no
        ' empty group is left behind.
        If BlockEngines Is Nothing And BlockTruster Is Nothing And BlockShields Is Nothing And BlockWeapons Is Nothing And BlockGroupTurrets Is Nothing And BlockGroupShields Is Nothing And BlockSoftware Is Nothing Then Exit Sub

        'user defined size for chassis
        Dim state As Boolean = True
        key = "ship_equipments"
        If mGroupsState.Contains(key) Then state = mGroupsState.Item(key).state
        Me.SetGroup(key, state, False)
        Dim gRes As Object = Nothing
        ' The right-hand caption is set only when the group is expanded; a collapsed header shows
        ' the title alone.
        If state = False Then gRes = {Languages.GetText("{1001,1311}"), mForeColor, uiF_NORMAL}
        Paint_Group(g, dx, dy, key, Languages.GetText("{1001,9413}"), state, Nothing, gRes, Nothing)
        If state = True Then Exit Sub

        ' Gap between categories. CInt rounds halves to even, so a cell height of 21 gives 10.5,
        ' which becomes 10.
        Dim siz As Integer = CInt(uiSIZE_CELL_HEIGHT / 2)
        If BlockEngines IsNot Nothing Then
            ' hasSurface starts False, so the first category present gets no gap; each later one
            ' is pushed down by siz.
            If hasSurface Then dy = dy + siz
            For Each Engine_Desc As xml_node In BlockEngines.Nodes
                ' The label combines count and name, so amount 2 and name X give "2 × X".
                Dim name As String = Engine_Desc.Item("amount").ToString & " × " & Engine_Desc.Item("name")
                ' Val reads the leading number of serviceable and gives 0 for non-numeric text, so
                ' the column shows "0/2" in that case and "1/2" when one of two works.
                Paint_String(g, dx + 14, dy, name, mForeColor, uiF_NORMAL, (Val(Engine_Desc.Item("serviceable"))).ToString + "/" + Engine_Desc.Item("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            hasSurface = True
        End If
        If BlockTruster IsNot Nothing Then
            If hasSurface Then dy = dy + siz
            For Each Truster_Desc As xml_node In BlockTruster.Nodes
                Dim name As String = Truster_Desc.Item("amount").ToString & " × " & Truster_Desc.Item("name")
                Paint_String(g, dx + 14, dy, name, mForeColor, uiF_NORMAL, (Val(Truster_Desc.Item("serviceable"))).ToString + "/" + Truster_Desc.Item("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            hasSurface = True
        End If
        If BlockShields IsNot Nothing Then
            If hasSurface Then dy = dy + siz
            For Each Shield_Desc As xml_node In BlockShields.Nodes
                Dim name As String = Shield_Desc.Item("amount").ToString & " × " & Shield_Desc.Item("name")
                Paint_String(g, dx + 14, dy, name, mForeColor, uiF_NORMAL, (Val(Shield_Desc.Item("serviceable"))).ToString + "/" + Shield_Desc.Item("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            hasSurface = True
        End If
        If BlockWeapons IsNot Nothing Then
            If hasSurface Then dy = dy + siz
            For Each Weapons_Desc As xml_node In BlockWeapons.Nodes
                Dim name As String = Weapons_Desc.Item("amount").ToString & " × " & Weapons_Desc.Item("name")
                Paint_String(g, dx + 14, dy, name, mForeColor, uiF_NORMAL, (Val(Weapons_Desc.Item("serviceable"))).ToString + "/" + Weapons_Desc.Item("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            hasSurface = True
        End If
        If BlockGroupTurrets IsNot Nothing Then
            If hasSurface Then dy = dy + siz
            For Each GroupTurrets_Desc As xml_node In BlockGroupTurrets.Nodes
                Dim name As String = GroupTurrets_Desc.Item("amount").ToString & " × " & GroupTurrets_Desc.Item("name")
                Paint_String(g, dx + 14, dy, name, mForeColor, uiF_NORMAL, (Val(GroupTurrets_Desc.Item("serviceable"))).ToString + "/" + GroupTurrets_Desc.Item("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            hasSurface = True
        End If

        If BlockGroupShields IsNot Nothing Then
            If hasSurface Then dy = dy + siz
            For Each GroupShields_Desc As xml_node In BlockGroupShields.Nodes
                Dim name As String = GroupShields_Desc.Item("amount").ToString & " × " & GroupShields_Desc.Item("name")
                Paint_String(g, dx + 14, dy, name, mForeColor, uiF_NORMAL, (Val(GroupShields_Desc.Item("serviceable"))).ToString + "/" + GroupShields_Desc.Item("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            hasSurface = True
        End If

        If BlockSoftware IsNot Nothing Then
            If hasSurface Then dy = dy + siz
            For Each Software_Desc As xml_node In BlockSoftware.Nodes
                ' Software rows carry no count, so the right column gets Nothing and only the name
                ' is drawn.
                Paint_String(g, dx + 14, dy, Software_Desc.Item("name"), mForeColor, uiF_NORMAL, Nothing, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            hasSurface = True
        End If

        ' A single separator closes the expanded group, after whichever categories were drawn.
        Paint_Separator(g, dx, dy)

    End Sub

    ''' <summary>
    ''' Draws the cargo group only when a storage block exists and its volume is non-zero; that
    ''' check also keeps the ratios below from dividing by zero.
    ''' </summary>
    Private Sub Paint_Ship_Storage(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        Dim info As xml_node = ShipInfo(ship)
        Dim BlockStorage As xml_node = info.Item("storage")

        If BlockStorage IsNot Nothing AndAlso BlockStorage.Item("volume") <> 0 Then
            'user defined cargovolume
            Dim state As Boolean = True
            Dim key As String = "ship_storage"
            If mGroupsState.Contains(key) Then state = mGroupsState.Item(key).state
            Me.SetGroup(key, state, False)
            Paint_Group(g, dx, dy, key, Languages.GetText("{1001,1400}"), state, Nothing, Nothing, Nothing)
            ' A collapsed group returns right after its header, so, unlike the expanded case, no
            ' separator is drawn.
            If state = True Then Exit Sub
            ' The literal spaces in the format group digits in threes, so 1234567 becomes "1 234
            ' 567". Placeholders left unused at the front become spaces, which Trim removes. The
            ' localised unit text follows the volume.
            Dim resTxt As String = Format(Val(BlockStorage.Item("filled")), "### ### ### ### ##0").Trim & "/" & Format(BlockStorage.Item("volume"), "### ### ### ### ##0").Trim & Languages.GetText(" {1001,110}")
            ' Fill fraction drawn with the row: 2500 filled out of 10000 gives 0.25. The ware rows
            ' below reuse this variable.
            Dim Res As Single = Val(BlockStorage.Item("filled")) / BlockStorage.Item("volume")
            Dim Name As String = Languages.GetText("{1001,1402}") & " (" & BlockStorage.Item("name") & ")"
            Paint_String(g, dx + 14, dy, Name, mForeColor, uiF_NORMAL, resTxt, mForeColor, uiF_NORMAL, Res, Nothing)
            'storage content
            If BlockStorage.Nodes.Count > 0 Then
                ' A bold heading row comes before the ware list, and only when the block has child
                ' nodes.
                Paint_String(g, dx + 14, dy, Languages.GetText("{1001,46}:"), mForeColor, uiF_BOLD, Nothing, mForeColor, uiF_NORMAL, Nothing, Nothing)
                For Each Storage_Desc As xml_node In BlockStorage.Nodes
                    ' Each ware's share is its own volume over the total capacity, so 500 of 10000
                    ' gives 0.05, however full the hold is.
                    Res = Val(Storage_Desc.Item("volume")) / BlockStorage.Item("volume")
                    Paint_String(g, dx + 14, dy, Storage_Desc.Item("name"), mForeColor, uiF_NORMAL, Format(Storage_Desc.Item("amount"), "### ### ### ### ##0").Trim, mForeColor, uiF_NORMAL, Res, Nothing)
                Next
            End If
            Paint_Separator(g, dx, dy)
        End If
    End Sub

    ''' <summary>
    ''' Draws the modifications group. It sorts the "group" children by tag into chassis, engine,
    ''' weapon and turret lists, then paints each non-empty list under its own subheading.
    ''' </summary>
    Private Sub Paint_Ship_Modifications(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        Dim shiInfo As xml_node = ShipInfo(ship)
        Dim BlockModifications As xml_node = shiInfo.Item("modifications")

        ' A missing block, or one with no children, produces no header at all.
        If BlockModifications Is Nothing OrElse BlockModifications.Nodes.Count = 0 Then Exit Sub

        'user defined modifications
        Dim state As Boolean = True
        Dim key As String = "ship_modifications"
        If mGroupsState.Contains(key) Then state = mGroupsState.Item(key).state
        Me.SetGroup(key, state, False)

        Dim gTitle As String = Languages.GetText("{1001,8031}")
        Paint_Group(g, dx, dy, key, gTitle, state, Nothing, Nothing, Nothing)
        If state = True Then Exit Sub

        Dim collShip As New Microsoft.VisualBasic.Collection
        Dim collWeapon As New Microsoft.VisualBasic.Collection
        Dim collTurret As New Microsoft.VisualBasic.Collection
        Dim collEngine As New Microsoft.VisualBasic.Collection

        ' Only nodes named "group" are kept, and one whose tag matches none of the four strings
        ' goes into no list.
        For Each modNode As xml_node In BlockModifications.Nodes

            If modNode.Name = "group" Then
                If modNode.Item("tag") = "turrets" Then collTurret.Add(modNode)
                If modNode.Item("tag") = "weapons" Then collWeapon.Add(modNode)
                If modNode.Item("tag") = "engines" Then collEngine.Add(modNode)
                If modNode.Item("tag") = "chassis" Then collShip.Add(modNode)
            End If

        Next

        Dim coll As Microsoft.VisualBasic.Collection = Nothing
        Dim text As String = Nothing
        Dim childName As String = Nothing
        ' The display order is fixed: chassis, engines, weapons, turrets. Turret groups look up
        ' the same "weapon" child that weapon groups use.
        For i As Integer = 1 To 4
            Select Case i
                Case 1
                    coll = collShip
                    text = Languages.GetText("{1001,8008}:")
                    childName = "ship"
                Case 2
                    coll = collEngine
                    text = Languages.GetText("{1001,1103}:")
                    childName = "engine"
                Case 3
                    coll = collWeapon
                    text = Languages.GetText("{1001,1318}:")
                    childName = "weapon"
                Case 4
                    coll = collTurret
                    text = Languages.GetText("{1001,7901}:")
                    childName = "weapon"
            End Select

            ' An empty category is skipped without its subheading.
            If coll.Count = 0 Then Continue For

            ' Subheadings pass no key. At this point state is always False, because a collapsed
            ' group has already returned.
            Paint_Group(g, dx + 14, dy, Nothing, text, state, Nothing, Nothing, Nothing)

            For Each mod_n As xml_node In coll
                ' A group node with no children is skipped, so it gets no rows.
                If mod_n.Nodes.Count = 0 Then Continue For
                Dim startIndent As Integer = 2
                ' Weapon and turret groups get a title row from the group's name and move their
                ' entries one level deeper, to 3 × 14 = 42 pixels instead of 28.
                If childName <> "engine" And childName <> "ship" Then
                    Paint_Group(g, dx + 14 * 2, dy, Nothing, mod_n.Item("name"), False, Nothing, Nothing, Nothing)
                    startIndent = 3
                End If

                Dim child As xml_node = mod_n.Item(childName)
                ' The left column is the translated group text. The right column joins mkName and
                ' name and is drawn bold in the part's own nameColor.
                If child IsNot Nothing Then Paint_String(g, dx + 14 * startIndent, dy, Languages.GetText(child.Item("group")), mForeColor, uiF_NORMAL, Languages.GetText(child.Item("mkName") & " " & child.Item("name")), child.Item("nameColor"), uiF_BOLD, Nothing, Nothing)
                Dim childShield As xml_node = mod_n.Item("shield")
                ' A shield child is drawn the same way and at the same indent, whatever the
                ' category.
                If childShield IsNot Nothing Then Paint_String(g, dx + 14 * startIndent, dy, Languages.GetText(childShield.Item("group")), mForeColor, uiF_NORMAL, Languages.GetText(childShield.Item("mkName") & " " & childShield.Item("name")), childShield.Item("nameColor"), uiF_BOLD, Nothing, Nothing)

            Next

        Next
        Paint_Separator(g, dx, dy)

    End Sub

    ''' <summary>
    ''' Fills the panel black, paints the station starting from a scroll-shifted origin, and returns
    ''' the final dy.
    ''' </summary>
    Private Function Paint_StationInfo(ByVal g As Graphics) As Integer

        Dim br As New SolidBrush(Color.Black)

        'scrollbar
        Dim offScroll As Long = 0
        ' Without a scrollbar, drawing starts with no shift.
        If Scroll IsNot Nothing Then offScroll = Scroll.Value

        ' A scroll value of 120 starts drawing at y = -120, so the returned dy is the bottom of
        ' the content minus 120.
        Dim dy As Integer = CInt(0 - offScroll)
        Dim dx As Integer = 5

        ' The background spans the panel width and the container's full client height, covering
        ' earlier drawing before the sections are painted.
        Dim rect As Rectangle = uiGetRectangle(0, 0, mStationInfoWidth, Container.ClientRectangle.Height)
        Dim sw As New Stopwatch 'time measurement
        sw.Start()

        g.FillRectangle(br, rect)
        br.Dispose()

        'draw the station
        Paint_Station(g, dx, dy, mObjectInfo)

        sw.Stop()

        Return dy

    End Function

    Private Sub Paint_Station(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)

        ' One cell height is reserved first, so the first section starts below the caption row.
        dy = dy + uiSIZE_CELL_HEIGHT

        ' The order of these calls is the panel's order from top to bottom; each section starts at
        ' the dy where the previous one stopped.
        Paint_Station_GeneralInfo(g, dx, dy, station)
        Paint_Station_BuildShips(g, dx, dy, station)
        Paint_Station_Modules(g, dx, dy, station)
        Paint_Station_Balances(g, dx, dy, station)
        Paint_Station_Tradewares(g, dx, dy, station)
        Paint_Station_Storages(g, dx, dy, station)
        Paint_Station_Offers(g, dx, dy, station)
        Paint_Station_Buildstorage(g, dx, dy, station)
        Paint_Subordinates(g, dx, dy, station)
        Paint_Docked_Ships(g, dx, dy, station)
        ' The caption is drawn last, at a literal 0 instead of dy, so it ignores the scroll
        ' offset, and its black bar is painted over any content scrolled up beneath it.
        Paint_Buildtasks(g, dx, dy, station)

        'headline
        Paint_Station_Caption(g, dx, 0, station)

    End Sub

    ''' <summary>
    ''' Draws the headline row. The station name sits on the left and, when present, a code or
    ''' virtual-connection label sits on the right. Both use the owner faction's colour, or
    ''' WhiteSmoke when no known faction matches.
    ''' </summary>
    Private Sub Paint_Station_Caption(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)

        Dim name As String = GetStationName(station, False, True, True)
        Dim foreColor As Color = Color.WhiteSmoke

        If station.Item("owner") IsNot Nothing AndAlso Factions.Contains(station.Item("owner")) Then
            Dim faction As xml_node = Factions.Item(station.Item("owner"))
            ' The faction short name is put in front of the name for every owner except "player".
            If faction.Item("shortname") IsNot Nothing And Not station.Item("owner") = "player" Then name = Languages.GetText(faction.Item("shortname")) & " " & name
            foreColor = GetFactionColor(station.Item("owner"))
        End If

        Dim rectCode As New Rectangle
        Dim br As New SolidBrush(Color.Black)
        ' The bar is 2 pixels wider and 1 pixel taller than a cell, so it fully covers whatever is
        ' drawn underneath.
        rectCode = uiGetRectangle(dx, dy, mStationInfoWidth + 2, uiSIZE_CELL_HEIGHT + 1)
        g.FillRectangle(br, rectCode)

        ' A right-hand label is drawn when a code exists or the connection is "virtual"; in the
        ' virtual case the localised label replaces the code.
        If station.Item("code") IsNot Nothing Or station.Item("connection") = "virtual" Then
            Dim t As String = CType(station.Item("code"), String)
            If station.Item("connection") = "virtual" Then
                t = Languages.GetText("\({1021,8002}\)").Trim
            End If
            ' The width is measured in the same bold font used to draw the text, plus one pixel.
            Dim w As Single = g.MeasureString(t, uiF_BOLD).Width + 1
            ' The label sits at the right edge. With width 300 and w 61 it spans x 239 to 300, and
            ' the name rectangle is then narrowed to width 239 so the two texts don't overlap.
            rectCode = uiGetRectangle(CInt(mStationInfoWidth - w), dy, CInt(w), uiSIZE_CELL_HEIGHT)
            uiDRAW_Text(t, g, rectCode, foreColor, Color.Transparent, uiF_BOLD, uiSF_RIGHT, False, False)
            rectCode.X = dx
            rectCode.Width = CInt(mStationInfoWidth - w)
        End If

        ' With no right-hand label, the name uses the full bar rectangle.
        uiDRAW_Text(name, g, rectCode, foreColor, Color.Transparent, uiF_BOLD, uiSF_LEFT, False, False)
        ' Paint_Station passes a literal 0 here, so this increase reaches no variable of the
        ' caller.
        dy = dy + uiSIZE_CELL_HEIGHT + 1

        br.Dispose()
        ' The separator sits 4 pixels above the new dy, inside the bottom of the caption bar.
        Paint_Separator(g, dx, dy - 4)

    End Sub

End Class
