' Draws the ship detail sections (ammunition, equipment, storage, modifications) and the station
' info panel of the map page into a Graphics surface. Each ship painter reads a child node of
' ShipInfo(ship), looks up the group's remembered state in mGroupsState (default True), registers
' it with SetGroup, draws a header with Paint_Group, and draws rows only when the state is False.
' The vertical cursor dy is passed ByRef through every painter, so calling order decides the
' stacking of sections. Paint_StationInfo clears the panel and starts dy at minus the scroll
' value. Paint_Station then chains the station sections and paints the caption last at y 0, so the
' caption sits over the scrolled content.
Partial Public Class page_Map
    Inherits ui_Page_Template


    ''' <summary>
    ''' Paints up to four count groups (base units, countermeasures, missiles, deployables),
    ''' skipping any whose node is absent from ShipInfo. Each group follows the same pattern and
    ''' differs only in its mGroupsState key and translated title.
    ''' </summary>
    Private Sub Paint_Ship_Ammunition(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        Dim ship_info As xml_node = ShipInfo(ship)
        Dim units As xml_node = ship_info("units")
        Dim countermeasures As xml_node = ship_info("countermeasures")
        Dim missiles As xml_node = ship_info("missiles")
        Dim deployable As xml_node = ship_info("deployable")
        '======================================================================
        ' Base units 
        '======================================================================
        If units Is Nothing = False Then
            ' A group with no stored state starts as True, which hides its rows; the resolved
            ' value is re-registered through SetGroup before the header is drawn.
            Dim state As Boolean = True
            Dim group_name As String = "ship_units"
            If mGroupsState.Contains(group_name) = True Then state = mGroupsState(group_name).state
            SetGroup(group_name, state, False)
            ' The header's right-hand cell is an array of text, colour and font; the text is
            ' amount over max, so amount 3 and max 10 show as "3/10".
            Paint_Group(g, dx, dy, group_name, module_translate.Languages.GetText("{1001,8}"), state, Nothing, {(units("amount").ToString & "/") & units("max"), mForeColor, uiF_NORMAL}, Nothing)
            ' Rows and the trailing separator are drawn only when the state is False. A hidden
            ' group advances dy by whatever Paint_Group consumed and nothing more.
            If state = False Then
                For Each ni As xml_node In units.Nodes
                    ' Rows are indented 14 pixels (7 * 2) from the header, with the item name on
                    ' the left and its amount on the right; dy is this method's ByRef parameter,
                    ' so the caller's cursor follows the rows.
                    Paint_String(g, dx + (7 * 2), dy, ni("name"),
                                 mForeColor, uiF_NORMAL, ni("amount"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                Next
                Paint_Separator(g, dx, dy)
            End If
        End If
        '======================================================================
        ' Countermeasures
        '======================================================================
        If countermeasures Is Nothing = False Then
            ' Same layout as the base units, stored under its own key so it opens and hides
            ' independently.
            Dim state As Boolean = True
            Dim group_name As String = "ship_countermeasure"
            If mGroupsState.Contains(group_name) = True Then state = mGroupsState(group_name).state
            SetGroup(group_name, state, False)
            Paint_Group(g, dx, dy, group_name, module_translate.Languages.GetText("{1001,8063}"), state, Nothing, {(countermeasures("amount").ToString & "/") & countermeasures("max"), mForeColor, uiF_NORMAL}, Nothing)
            If state = False Then
                For Each ni As xml_node In countermeasures.Nodes
                    Paint_String(g, dx + (7 * 2), dy, ni("name"),
                                 mForeColor, uiF_NORMAL, ni("amount"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                Next
                Paint_Separator(g, dx, dy)
            End If
        End If
        '======================================================================
        ' Missiles
        '======================================================================
        If missiles Is Nothing = False Then
            ' Missiles use the same amount/max header and name/amount rows, with their own state
            ' key.
            Dim state As Boolean = True
            Dim group_name As String = "ship_missiles"
            If mGroupsState.Contains(group_name) = True Then state = mGroupsState(group_name).state
            SetGroup(group_name, state, False)
            Paint_Group(g, dx, dy, group_name, module_translate.Languages.GetText("{1001,8062}"), state, Nothing, {(missiles("amount").ToString & "/") & missiles("max"), mForeColor, uiF_NORMAL}, Nothing)
            If state = False Then
                For Each ni As xml_node In missiles.Nodes
                    Paint_String(g, dx + (7 * 2), dy, ni("name"),
                                 mForeColor, uiF_NORMAL, ni("amount"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                Next
                Paint_Separator(g, dx, dy)
            End If
        End If
        '======================================================================
        ' Deployable
        '======================================================================
        If deployable Is Nothing = False Then
            ' Deployables use the same header and rows as the groups above, under the last state
            ' key.
            Dim state As Boolean = True
            Dim group_name As String = "ship_deployable"
            If mGroupsState.Contains(group_name) = True Then state = mGroupsState(group_name).state
            SetGroup(group_name, state, False)
            Paint_Group(g, dx, dy, group_name, module_translate.Languages.GetText("{1001,1332}"), state, Nothing, {(deployable("amount").ToString & "/") & deployable("max"), mForeColor, uiF_NORMAL}, Nothing)
            If state = False Then
                For Each ni As xml_node In deployable.Nodes
                    Paint_String(g, dx + (7 * 2), dy, ni("name"),
                                 mForeColor, uiF_NORMAL, ni("amount"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                Next
                Paint_Separator(g, dx, dy)
            End If
        End If
        Return
    End Sub

    ''' <summary>
    ''' Paints one "ship_equipments" group that holds up to seven lists (engines, thrusters,
    ''' shields, weapons, turret groups, shield groups, software) and draws a single separator after
    ''' all of them.
    ''' </summary>
    Private Sub Paint_Ship_Equipmnets(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        Dim ship_info As xml_node = ShipInfo(ship)
        Dim engines As xml_node = ship_info("engines")
        Dim truster As xml_node = ship_info("truster")
        Dim shields As xml_node = ship_info("shields")
        Dim weapons As xml_node = ship_info("weapons")
        Dim group_turrets As xml_node = ship_info("groupTurrets")
        Dim group_cheld As xml_node = ship_info("groupShields")
        Dim software As xml_node = ship_info("software")
        ' check_break stays False until the first list is drawn. Each later list is then preceded
        ' by a half-cell gap, so gaps appear only between lists and never above the first.
        Dim check_break As Boolean = False
        ' The whole section, header included, is skipped when all seven nodes are missing.
        ' "software Is Nothing = True" groups as (software Is Nothing) = True, because Is and =
        ' share precedence and are evaluated left to right.
        If engines Is Nothing And truster Is Nothing And shields Is Nothing And
            weapons Is Nothing And group_turrets Is Nothing And group_cheld Is Nothing And
            software Is Nothing = True Then
            Exit Sub
        End If
        '======================================================================
        ' Group
        '======================================================================
        Dim state As Boolean = True
        Dim group_name As String = "ship_equipments"
        If mGroupsState.Contains(group_name) = True Then state = mGroupsState(group_name).state
        SetGroup(group_name, state, False)
        ' The header gets extra right-side text only while the group is open; when hidden, Nothing
        ' is passed and the header shows just its title.
        Dim group_info = Nothing
        If state = False Then
            group_info = {module_translate.Languages.GetText("{1001,1311}"),
                          mForeColor, uiF_NORMAL}
        End If
        Paint_Group(g, dx, dy, group_name,
                        module_translate.Languages.GetText("{1001,9413}"),
                        state, Nothing, group_info, Nothing)
        ' A hidden group returns here, so neither the lists nor the closing separator are drawn.
        If state = True Then Return
        '======================================================================
        ' Headers
        '======================================================================
        Dim pagdy As Integer = CInt(uiSIZE_CELL_HEIGHT / 2)
        '======================================================================
        ' Engines
        '======================================================================
        If engines Is Nothing = False Then
            ' The gap is half a cell: with uiSIZE_CELL_HEIGHT 20, pagdy is 10. CInt rounds halves
            ' to even, so a height of 21 also gives 10.
            If check_break = True Then dy += pagdy
            For Each ni As xml_node In engines.Nodes
                ' Left text reads like "4 × name". The right text is serviceable over amount, with
                ' serviceable run through Val, so serviceable "3" with amount 4 shows "3/4".
                Dim tx As String = ni("amount").ToString & " × " & ni("name")
                Paint_String(g, dx + (7 * 2), dy, tx,
                             mForeColor, uiF_NORMAL,
                             Val(ni("serviceable")).ToString & "/" & ni("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            check_break = True
        End If
        '======================================================================
        ' Truster
        '======================================================================
        If truster Is Nothing = False Then
            If check_break = True Then dy += pagdy
            For Each ni As xml_node In truster.Nodes
                Dim tx As String = ni("amount").ToString & " × " & ni("name")
                Paint_String(g, dx + (7 * 2), dy, tx,
                             mForeColor, uiF_NORMAL,
                             Val(ni("serviceable")).ToString & "/" & ni("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            check_break = True
        End If
        '======================================================================
        ' Shields 
        '======================================================================
        If shields Is Nothing = False Then
            If check_break = True Then dy += pagdy
            For Each ni As xml_node In shields.Nodes
                Dim tx As String = ni("amount").ToString & " × " & ni("name")
                Paint_String(g, dx + (7 * 2), dy, tx,
                             mForeColor, uiF_NORMAL,
                             Val(ni("serviceable")).ToString & "/" & ni("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            check_break = True
        End If
        '======================================================================
        ' Weapon 
        '======================================================================
        If weapons Is Nothing = False Then
            If check_break = True Then dy += pagdy
            For Each ni As xml_node In weapons.Nodes
                Dim tx As String = ni("amount").ToString & " × " & ni("name")
                Paint_String(g, dx + (7 * 2), dy, tx,
                             mForeColor, uiF_NORMAL,
                             Val(ni("serviceable")).ToString & "/" & ni("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            check_break = True
        End If
        '======================================================================
        ' Turret Group 
        '======================================================================
        If group_turrets Is Nothing = False Then
            If check_break = True Then dy += pagdy
            For Each ni As xml_node In group_turrets.Nodes
                Dim tx As String = ni("amount").ToString & " × " & ni("name")
                Paint_String(g, dx + (7 * 2), dy, tx,
                             mForeColor, uiF_NORMAL,
                             Val(ni("serviceable")).ToString & "/" & ni("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            check_break = True
        End If
        '======================================================================
        ' Held Group
        '======================================================================
        If group_cheld Is Nothing = False Then
            If check_break = True Then dy += pagdy
            For Each ni As xml_node In group_cheld.Nodes
                Dim tx As String = ni("amount").ToString & " × " & ni("name")
                Paint_String(g, dx + (7 * 2), dy, tx,
                             mForeColor, uiF_NORMAL,
                             Val(ni("serviceable")).ToString & "/" & ni("amount").ToString, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            check_break = True
        End If
        '======================================================================
        ' Software
        '======================================================================
        If software Is Nothing = False Then
            If check_break = True Then dy += pagdy
            For Each ni As xml_node In software.Nodes
                ' Software rows carry only the name and pass Nothing for the right-hand text, so
                ' they have no count.
                Dim tx As String = ni("name")
                Paint_String(g, dx + (7 * 2), dy, tx,
                             mForeColor, uiF_NORMAL, Nothing, mForeColor, uiF_NORMAL, Nothing, Nothing)
            Next
            check_break = True
        End If
        ' One separator closes the whole equipment group, after whichever lists were present.
        Paint_Separator(g, dx, dy)
        Return
    End Sub


    ''' <summary>
    ''' Paints the storage group: a capacity row with a filled/volume ratio, then one row per stored
    ''' ware with that ware's share of total volume.
    ''' </summary>
    Private Sub Paint_Ship_Storage(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        '======================================================================
        ' Storage info
        '======================================================================
        Dim storage As xml_node = ShipInfo(ship)("storage")
        If storage Is Nothing = False Then
            ' A zero volume ends painting before the header. This also keeps the ratios below from
            ' dividing by zero.
            If storage("volume") = 0 Then Return
            '=============================================
            ' Show 
            '=============================================
            Dim state As Boolean = True
            Dim group_name As String = "ship_storage"
            If mGroupsState.Contains(group_name) = True Then state = mGroupsState(group_name).state
            SetGroup(group_name, state, False)
            Paint_Group(g, dx, dy, group_name,
                        module_translate.Languages.GetText("{1001,1400}"),
                        state, Nothing, Nothing, Nothing)
            ' A hidden storage group draws only its header, with no separator.
            If state = True Then Return
            Dim tx As String
            ' The format groups digits in threes separated by spaces, and Trim removes the leading
            ' spaces left by unused groups, so 1234567 becomes "1 234 567". The translated unit
            ' suffix is appended after the volume.
            tx = Strings.Format(Val(storage("filled")), "### ### ### ### ##0").Trim & "/" & Strings.Format(storage("volume"), "### ### ### ### ##0").Trim & module_translate.Languages.GetText(" {1001,110}")
            Dim workload As Single
            ' Capacity ratio, e.g. 250 filled of 1000 volume gives 0.25. It is handed to
            ' Paint_String as the argument after the right-hand font.
            workload = Val(storage("filled")) / storage("volume")
            Dim name_tx As String
            name_tx = module_translate.Languages.GetText("{1001,1402}") & " (" & storage("name") & ")"
            Paint_String(g, dx + (7 * 2), dy, name_tx,
                         mForeColor, uiF_NORMAL, tx, mForeColor, uiF_NORMAL, workload, Nothing)
            ' The bold caption and the ware rows appear only when the storage node has children.
            If storage.Nodes.Count > 0 Then
                Paint_String(g, dx + (7 * 2), dy, module_translate.Languages.GetText("{1001,46}:"),
                             mForeColor, uiF_BOLD, Nothing, mForeColor, uiF_NORMAL, Nothing, Nothing)
                For Each ni As xml_node In storage.Nodes
                    ' Each ware's ratio is measured against total capacity, not against the filled
                    ' amount, so a ware of volume 100 in a 1000-volume hold gives 0.1.
                    workload = Val(ni("volume")) / storage("volume")
                    Paint_String(g, dx + (7 * 2), dy, ni("name"),
                                 mForeColor, uiF_NORMAL, Strings.Format(ni("amount"), "### ### ### ### ##0").Trim, mForeColor, uiF_NORMAL, workload, Nothing)
                Next
            End If
            Paint_Separator(g, dx, dy)
        End If
        Return
    End Sub


    ''' <summary>
    ''' Paints installed modifications as a titled group. Each modification gets a bold "group:"
    ''' line with its name in the node's own colour, followed by its property lines.
    ''' </summary>
    Private Sub Paint_Ship_Modifications(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        Dim ship_info As xml_node = ShipInfo(ship)
        Dim mods As xml_node = ship_info("modifications")
        '======================================================================
        ' Modifications info
        '======================================================================
        If mods Is Nothing = False Then
            ' An empty modifications node draws nothing, not even a header.
            If mods.Nodes.Count = 0 Then Return
            Dim state As Boolean = True
            Dim group_name As String = "ship_modifications"
            If mGroupsState.Contains(group_name) = True Then state = mGroupsState(group_name).state
            SetGroup(group_name, state, False)
            ' The header title carries the count, e.g. three modifications give "title (3)".
            Dim tx As String = module_translate.Languages.GetText("{1001,8031}") & " (" & mods.Nodes.Count & ")"
            Paint_Group(g, dx, dy, group_name, tx, state, Nothing, Nothing, Nothing)
            If state = True Then Return
            For Each ni As xml_node In mods.Nodes
                Paint_String(g, dx + (7 * 2), dy, ni("group") & ":", mForeColor, uiF_BOLD, ni("name"), ni("color"), uiF_BOLD, Nothing, Nothing)
                For Each tni As xml_node In ni.Nodes
                    Dim mfont = uiF_NORMAL
                    ' Properties flagged main = 1 have their value drawn bold. Every property
                    ' value uses the property's own valueColor.
                    If tni("main") = 1 Then mfont = uiF_BOLD
                    Dim vvv As String = tni.Attributes("value").GetStrValue
                    ' Property lines are indented 28 pixels (7 * 4), one step deeper than the
                    ' modification line above them.
                    Paint_String(g, dx + (7 * 4), dy, tni("name"), mForeColor, uiF_NORMAL, vvv, tni("valueColor"), mfont, Nothing, Nothing)
                Next
            Next
            Paint_Separator(g, dx, dy)
        End If
        Return
    End Sub


    '######################################################################
    ' Map info
    '######################################################################
    Private Function Paint_StationInfo(ByVal g As Graphics) As Integer
        ' Clears the station panel to black and paints the station sections starting at minus the
        ' scroll offset. Returns the final dy, which is the bottom of the painted content relative
        ' to the visible top.
        Dim wbr As SolidBrush = New SolidBrush(Color.Black)
        Dim pval As Long = 0
        If Scroll Is Nothing = False Then
            pval = Scroll.Value
        End If
        ' With the scroll value at 120, painting starts at -120, so the first 120 pixels of
        ' content fall above the panel.
        Dim pdy As Integer = -pval
        Dim pdx As Integer = 5
        ' The cleared area is mStationInfoWidth wide and as tall as the container's client area.
        Dim rc As Rectangle = uiGetRectangle(0, 0, mStationInfoWidth, Container.ClientRectangle.Height)
        Dim time As Stopwatch = New Stopwatch()
        time.Start()
        g.FillRectangle(wbr, rc)
        wbr.Dispose()
        Paint_Station(g, pdx, pdy, mObjectInfo)
        time.Stop()
        Return pdy
    End Function


    ''' <summary>
    ''' Paints the station sections in a fixed top-to-bottom order, each advancing dy.
    ''' </summary>
    Private Sub Paint_Station(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)
        Dim color_select As Color = Color.Transparent
        Dim color_default As Color = Color.WhiteSmoke
        ' One cell of height is reserved at the top for the caption painted at the end.
        dy += uiSIZE_CELL_HEIGHT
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
        Paint_Buildtasks(g, dx, dy, station)
        ' The caption is drawn last at y 0 so it covers any scrolled section under it. The literal
        ' 0 goes to a ByRef parameter, so the caption's own dy increment is discarded and the
        ' caller's dy is unchanged.
        Paint_Station_Caption(g, dx, 0, station)
    End Sub


    ''' <summary>
    ''' Paints the caption bar: a black strip, the station name in the owner's faction colour, and a
    ''' right-aligned code or virtual label when present.
    ''' </summary>
    Private Sub Paint_Station_Caption(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)
        Dim tx As String = GetStationName(station, False, True, True)
        Dim color_default As Color = Color.WhiteSmoke
        ' Owners found in Factions set the text colour. Non-player owners with a shortname also
        ' get that translated shortname placed before the name.
        If station("owner") Is Nothing = False Then
            If Factions.Contains(station("owner")) = True Then
                Dim finfo As xml_node = Factions(station("owner"))
                If finfo("shortname") Is Nothing = False And
                station("owner") <> "player" Then
                    tx = module_translate.Languages.GetText(finfo("shortname")) & " " & tx
                End If
                color_default = GetFactionColor(station("owner"))
            End If
        End If
        Dim rc As Rectangle = New Rectangle
        Dim rctbr As SolidBrush = New SolidBrush(Color.Black)
        ' The strip is 2 pixels wider and 1 taller than the panel cell so it fully covers what
        ' lies beneath. Without a code, the name is drawn in this same rectangle.
        rc = uiGetRectangle(dx, dy, mStationInfoWidth + 2, uiSIZE_CELL_HEIGHT + 1)
        g.FillRectangle(rctbr, rc)
        ' A label is drawn when the station has a code or a virtual connection. For virtual
        ' stations the translated virtual text replaces the code.
        If station("code") Is Nothing = False Or
            station("connection") = "virtual" Then
            Dim station_code As String = station("code")
            If station("connection") = "virtual" Then
                station_code = module_translate.Languages.GetText("\({1021,8002}\)").Trim
            End If
            ' The label width is measured in the bold font plus 1 pixel, and the label is
            ' right-aligned against the panel's right edge.
            Dim text_width As Single = g.MeasureString(station_code, uiF_BOLD).Width + 1
            rc = uiGetRectangle(mStationInfoWidth - text_width, dy, text_width, uiSIZE_CELL_HEIGHT)
            uiDRAW_Text(station_code, g, rc, color_default, Color.Transparent, uiF_BOLD, uiSF_RIGHT, False, False)
            ' The name rectangle is moved back to dx and narrowed to the space left of the label,
            ' so a long name cannot overlap the code.
            rc.X = dx
            rc.Width = mStationInfoWidth - text_width
        End If
        uiDRAW_Text(tx, g, rc, color_default, Color.Transparent, uiF_BOLD, uiSF_LEFT, False, False)
        ' The cursor moves past the strip plus 1 pixel, and the separator is drawn 4 pixels above
        ' that new position, inside the caption area.
        dy += uiSIZE_CELL_HEIGHT + 1
        rctbr.Dispose()
        Paint_Separator(g, dx, dy - 4)
        Return
    End Sub


End Class
