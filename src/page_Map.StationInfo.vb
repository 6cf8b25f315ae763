Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Math
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports StringFormat = System.Drawing.StringFormat
Imports System.Threading.Thread

Partial Public Class page_Map
    Inherits ui_Page_Template


#Region "Paint Station"
    ''' <summary>
    ''' Draws the header, then one row each for ID, owner, sector, managers, workforce and radar,
    ''' and closes with a separator. dy is ByRef, so each row moves the caller's cursor down by one
    ''' cell height.
    ''' </summary>
    Private Sub Paint_Station_GeneralInfo(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        Dim rect As New Rectangle
        Dim text1 As String = Nothing
        Dim text2 As String = Nothing
        Dim color2 As Color = Color.WhiteSmoke
        ' A cell-high band at y 0 and full panel width. The ID value becomes a clipboard item only
        ' when its rectangle does not overlap this band.
        Dim rectId As Rectangle = ui_draw.uiGetRectangle(dx, 0, mStationInfoWidth, ui_draw.uiSIZE_CELL_HEIGHT)
        Dim tempTrackedIt As ui_draw.uiTRACKED_ITEM = Nothing

        'header
        rect = ui_draw.uiGetRectangle(dx, dy, mStationInfoWidth - dx, ui_draw.uiSIZE_CELL_HEIGHT)
        ' The clip test only skips the drawing. dy still advances below, so rows after an
        ' off-screen header keep their positions.
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            ui_draw.uiDRAW_Text(Languages.GetText("{1001,1111}"), g, rect, Color.WhiteSmoke, Color.Transparent, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT)
        End If
        dy += ui_draw.uiSIZE_CELL_HEIGHT
        Paint_Separator(g, dx, dy)
        'id
        text1 = "ID"
        text2 = station("id")
        color2 = Color.WhiteSmoke
        ' The scrollbar width is subtracted so the right-aligned ID value ends to the left of the
        ' scrollbar.
        Dim width As Integer = mStationInfoWidth - Scroll.Width - dx

        rect = ui_draw.uiGetRectangle(dx, dy, width, ui_draw.uiSIZE_CELL_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            ' The ID text is measured and padded by 2 pixels. Its rectangle is then placed flush
            ' against the right edge, and the "ID" label gets the width that is left over.
            Dim cx As Single = g.MeasureString(text2, ui_draw.uiF_NORMAL).Width + 2
            rect = ui_draw.uiGetRectangle(width - cx + dx, dy, cx, ui_draw.uiSIZE_CELL_HEIGHT)
            tempTrackedIt = ui_draw.uiDRAW_Text(text2, g, rect, color2, mBackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT)
            ' Only a visible, non-overlapping ID value is added to mTrackedItems with the
            ' ClipboardText style, and its Tag carries the ID string.
            If tempTrackedIt IsNot Nothing Then
                If RectangleF.Intersect(rectId, rect).IsEmpty Then
                    tempTrackedIt.Style = ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                    tempTrackedIt.Tag = text2
                    mTrackedItems.Add(tempTrackedIt)
                End If
            End If
            rect.X = dx
            rect.Width = width - cx
            ui_draw.uiDRAW_Text(text1, g, rect, Color.WhiteSmoke, mBackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT)
            rect.X = dx + 12
            rect.Width = width - cx - 12
        End If
        dy += ui_draw.uiSIZE_CELL_HEIGHT
        'owner
        text1 = Languages.GetText("{1001,9040}")
        text2 = Nothing
        ' With no owner attribute, text2 stays Nothing and color2 keeps the WhiteSmoke set for the
        ' ID row.
        If station("owner") IsNot Nothing Then
            If Factions.Contains(CStr(station("owner"))) Then
                Dim faction As xml_node = Factions.Item(station("owner"))
                text2 = Languages.GetText(CStr(faction("name")))
                If faction("shortname") IsNot Nothing Then text2 += " (" & Languages.GetText(CStr(faction("shortname"))) & ")"
                color2 = GetFactionColor(station("owner"))
                ' If a node in the active complex's universe factions has the same id, it replaces
                ' the Factions entry. Relations are then read from that node, while the name and
                ' color already come from the Factions entry.
                If mUniverse IsNot Nothing AndAlso
                    mUniverse("factions") IsNot Nothing Then
                    For Each playerFaction As xml_node In Form_Main.mActiveComplex("universe.factions").Nodes
                        If playerFaction("id") = station("owner") Then
                            faction = playerFaction
                            Exit For
                        End If
                    Next
                End If
                ' Relation to the player is added only for non-player factions that have a
                ' relations child. If no relation entry names "player", the value stays 0.
                If Not faction("id") = "player" AndAlso faction("relations") IsNot Nothing Then
                    Dim relation As Single = 0
                    For Each xNode As xml_node In faction("relations").Nodes
                        If xNode("faction") = "player" Then
                            relation = ui_draw.ui_GetRelation(xNode("relation"))
                            Exit For
                        End If
                    Next
                    ' Positive values get an explicit plus sign, and zero or negative values print
                    ' as they are. For example, 10 gives " [+10]", -5 gives " [-5]" and 0 gives "
                    ' [0]".
                    If relation > 0 Then
                        text2 += " [" & "+" & relation & "]"
                    Else
                        text2 += " [" & relation & "]"
                    End If
                End If
            Else
                ' The owner id is set but unknown to Factions, so the row shows text {1001,2687}
                ' in gray.
                text2 = Languages.GetText("{1001,2687}")
                color2 = Color.Gray
            End If
        End If
        Paint_String(g, dx, dy, text1, Color.WhiteSmoke, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
        'sector
        text1 = Languages.GetText("{1001,2943}")
        text2 = Nothing
        color2 = Color.WhiteSmoke
        ' The sector is the station's grandparent node; its text color is the sector's color, or the
        ' sector owner's faction color when an owner is set.
        If station("parent")("parent") IsNot Nothing Then
            color2 = GetSectorColor(station("parent")("parent"))
            text2 = Languages.GetText(CStr(station("parent")("parent")("properties.identification.name")))
            If station("parent")("parent")("owner") IsNot Nothing Then color2 = (GetFactionColor(station("parent")("parent")("owner")))
        End If
        Paint_String(g, dx, dy, text1, Color.WhiteSmoke, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
        'manager
        If Not station("connection") = "virtual" Then
            text1 = Languages.GetText("{20208,30301}") '"Station Manager"
            text2 = Nothing
            color2 = Color.WhiteSmoke
            Dim nodes As xml_node = GetStationManager(station)
            ' No manager node is shown as text {1001,2687} in yellow.
            If nodes Is Nothing Then
                text2 = Languages.GetText("{1001,2687}")
                color2 = Color.Yellow
            Else
                ' Each child overwrites text2, so with several children only the last name is
                ' shown.
                For Each node As xml_node In nodes.Nodes
                    text2 = node("name")
                Next
            End If
            Paint_String(g, dx, dy, text1, Color.WhiteSmoke, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
            'shiptrader
            If StationHasBuildmodules(station) Then

                text1 = Languages.GetText("{20208,30501}") '"Shiptrader"
                text2 = Nothing
                color2 = Color.WhiteSmoke
                nodes = GetStationShiptrader(station)
                If nodes Is Nothing Then
                    text2 = Languages.GetText("{1001,2687}")
                    color2 = Color.Yellow
                Else
                    ' As with the manager, only the last child's name survives the loop.
                    For Each node As xml_node In nodes.Nodes
                        text2 = node("name")
                    Next
                End If
                Paint_String(g, dx, dy, text1, Color.WhiteSmoke, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)

            End If
        End If
        'worker
        Dim workforces As xml_node = station("calculator.workforces")
        If workforces IsNot Nothing Then
            ' The need > 0 check keeps the division below from dividing by zero, and the row is
            ' omitted when nothing is needed.
            If workforces("need") > 0 Then
                text1 = Languages.GetText("{1001,9415}")
                ' The ratio is capped at 1 but the raw counts are still printed. 150 of 200 gives
                ' "75% (150 / 200)" in orange, and 250 of 200 gives "100% (250 / 200)" in green.
                Dim workfull As Single = station("workexist") / workforces("need")
                If workfull > 1 Then workfull = 1
                text2 = Format$(workfull, "##0%") & " (" & station("workexist") & " / " & workforces("need") & ")"
                color2 = Color.LimeGreen
                If station("workexist") < workforces("need") Then color2 = Color.Orange
                Paint_String(g, dx, dy, text1, Color.WhiteSmoke, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
            End If
        End If
        'radar
        text1 = Languages.GetText("{1001,2426}")
        ' The radar value is divided by 1000 and grouped in threes with literal spaces. Trim drops
        ' the leading spaces that unused digit placeholders leave, so 40000 becomes "40" followed
        ' by the unit text.
        text2 = Format$((Analyzer_Station_Radar(station) / 1000), "### ### ### ##0").Trim & Languages.GetText(" {1001,108}")
        color2 = Color.WhiteSmoke
        Paint_String(g, dx, dy, text1, Color.WhiteSmoke, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)

        Paint_Separator(g, dx, dy)
    End Sub

    Private Sub Paint_Station_Modules(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        ' The module groups are drawn in a fixed order: build, production, processing, habitation,
        ' welfare, storage, dock, defence. A key missing from the analyzer result skips that
        ' group, and a Nothing result draws nothing.
        Dim modules As Collection = Analyzer_Station_Modules(station, False)
        If modules Is Nothing Then Return
        If modules.Contains("buildmodule") Then
            Paint_Station_Modules_Group(g, dx, dy, modules("buildmodule"), "station_modules_buildmodules", "{1001,2439}")
        End If
        If modules.Contains("production") Then
            Paint_Station_Modules_Group(g, dx, dy, modules("production"), "station_modules_production", "{1001,1106}")
        End If
        If modules.Contains("moduletypes_processing") Then
            Paint_Station_Modules_Group(g, dx, dy, modules("moduletypes_processing"), "station_modules_processing", "{1001,9621}")
        End If
        If modules.Contains("habitation") Then
            Paint_Station_Modules_Group(g, dx, dy, modules("habitation"), "station_modules_habitation", "{1001,2451}")
        End If
        If modules.Contains("welfaremodule") Then
            Paint_Station_Modules_Group(g, dx, dy, modules("welfaremodule"), "station_modules_welfaremodule", "{1001,9620}")
        End If
        If modules.Contains("storage") Then
            Paint_Station_Modules_Group(g, dx, dy, modules("storage"), "station_modules_storage", "{1001,2422}")
        End If
        If modules.Contains("dock") Then
            Paint_Station_Modules_Group(g, dx, dy, modules("dock"), "station_modules_dock", "{1001,2452}")
        End If
        If modules.Contains("defencemodule") Then
            Paint_Station_Modules_Group(g, dx, dy, modules("defencemodule"), "station_modules_defencemodule", "{1001,2424}")
        End If
    End Sub

    ''' <summary>
    ''' Draws one collapsible module group with its own persisted open/closed state keyed by
    ''' groupId. Each module is one row, or a header row plus one row per product when it produces
    ''' several wares.
    ''' </summary>
    Private Sub Paint_Station_Modules_Group(g As Graphics, dx As Integer, ByRef dy As Integer, modules As xml_node, groupId As String, groupName As String)
        ' Nothing is drawn and dy is not moved for an empty group or a missing id or name.
        If modules Is Nothing OrElse modules.Nodes.Count = 0 OrElse groupId Is Nothing Or groupName Is Nothing Then Return
        Dim rect As New Rectangle
        Dim groupState As Boolean = True
        ' The state defaults to True for a group not yet in mGroupsState. Rows are drawn only when
        ' the state is False, so a new group starts closed and its header alone is painted.
        If mGroupsState.Contains(groupId) Then groupState = mGroupsState(groupId).state
        SetGroup(groupId, groupState)
        ' The module count is appended to the label, so a group of 3 modules shows "(3)" after its
        ' name.
        groupName += " \(" & modules.Nodes.Count.ToString & "\)"
        Paint_Group(g, dx, dy, groupId, groupName, groupState)
        If Not groupState Then

            ' Module rows are indented 14 pixels. dx is a ByVal copy, so the caller's indent is
            ' unchanged.
            dx += 14
            For Each node As xml_node In modules.Nodes
                ' This 100-pixel-wide rectangle is only used for the visibility test. An
                ' off-screen module still advances dy by one cell so later rows stay aligned.
                rect = ui_draw.uiGetRectangle(dx, dy + 2, 100, ui_draw.uiSIZE_CELL_HEIGHT - 4)
                If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                    Dim color1 As Color = Color.WhiteSmoke
                    Dim color2 As Color = Color.LimeGreen
                    Dim text1 As String = Languages.GetText(node("name"))
                    Dim text2 As String = Nothing

                    ' A hull of 0 colors the module name red. The "wrecked" state below also sets
                    ' red.
                    If node("hull") = 0 Then
                        color1 = Color.Red
                    End If
                    ' A string info is translated. Any other info value is formatted as a grouped
                    ' number, and the units text is appended after a space when present.
                    If node("info") IsNot Nothing Then
                        Dim info As Object = node("info")
                        If TypeOf info Is String Then
                            text2 = Languages.GetText(CStr(info))
                            color2 = Color.WhiteSmoke
                        ElseIf info IsNot Nothing Then
                            text2 = Format$(info, "### ### ### ###").Trim
                            color2 = Color.WhiteSmoke
                        End If
                        If node("units") IsNot Nothing Then
                            text2 &= " " & Languages.GetText(node("units"))
                        End If
                    End If

                    ' A partly damaged hull adds a percentage truncated to one decimal and turns
                    ' the name orange. For example, 0.4567 becomes Fix(456.7) / 10 = 45.6, shown
                    ' as "45.6%". A hull of exactly 1 adds nothing.
                    If node("hull") > 0 And node("hull") < 1 Then
                        Dim hullPercent As Single = Fix(node("hull") * 1000) / 10
                        text1 += Languages.GetText(" \({1001,1}: " & Format(hullPercent, "##0.0").Trim & "%\)")
                        color1 = Color.Orange
                    End If
                    ' The state picks the right-hand text and colors. "wrecked" and "building"
                    ' replace any info text, and unknown states keep the info text chosen above.
                    Select Case node("state")
                        Case "wrecked"
                            color1 = Color.Red
                            color2 = Color.Red
                            text2 = Languages.GetText("{1001,1502}") '"Wrecked"
                            Paint_String(g, dx, dy, text1, color1, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
                        Case "building"
                            color1 = Color.WhiteSmoke
                            color2 = Color.WhiteSmoke
                            text2 = Languages.GetText("{1001,8353}") '"Building"
                            Paint_String(g, dx, dy, text1, color1, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
                        Case "producing"
                            If node("products") IsNot Nothing AndAlso Not node("products").Length = 0 Then
                                ' Products come as "ware=amount" pairs separated by ";". A single
                                ' pair prints its amount on the module row, while several pairs
                                ' get a header row ending in ":" and then one indented row per
                                ' ware.
                                Dim products As String() = node("products").Split(";")
                                Select Case products.Length
                                    Case 1
                                        ' Only the amount after "=" is used for a single product,
                                        ' so "energycells=1200" shows "+1 200".
                                        Dim cx As Single = products(0).Split("="c)(1)
                                        ' An explicit "0" is needed because the all-"#" format
                                        ' renders zero as an empty string.
                                        If cx > 0 Then
                                            text2 = "+" & Format(cx, "### ### ### ###").Trim
                                        Else
                                            color2 = Color.WhiteSmoke
                                            text2 = "0"
                                        End If
                                        Paint_String(g, dx, dy, text1, color1, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
                                    Case Is > 1
                                        text1 = text1 & ":"
                                        text2 = Nothing
                                        Paint_String(g, dx, dy, text1, color1, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
                                        For Each Item As String In products
                                            Dim arr = Item.Split("="c)
                                            Dim item_text As String = Languages.GetText(arr(0))
                                            Dim item_value As Single = arr(1)
                                            If item_value > 0 Then
                                                color2 = Color.LimeGreen
                                                text2 = "+" & Format(item_value, "### ### ### ###").Trim
                                            Else
                                                color2 = Color.WhiteSmoke
                                                text2 = "0"
                                            End If
                                            ' Ware rows are indented by one cell height beyond the
                                            ' module row, and the ware id is translated for the
                                            ' label.
                                            Paint_String(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, item_text, color1, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
                                        Next
                                End Select
                            Else
                                Paint_String(g, dx, dy, text1, color1, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
                            End If
                        Case "choosingitem"
                            color2 = Color.Orange
                            text2 = Languages.GetText("{1001,1606}") '"No Wares"
                            Paint_String(g, dx, dy, text1, color1, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)

                        Case "waitingforresources"
                            color2 = Color.DarkOrange
                            text2 = Languages.GetText("{1001,4231}") '"Waiting for Resources"
                            Paint_String(g, dx, dy, text1, color1, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
                        Case Else
                            Paint_String(g, dx, dy, text1, color1, ui_draw.uiF_NORMAL, text2, color2, ui_draw.uiF_NORMAL)
                    End Select
                Else
                    dy += ui_draw.uiSIZE_CELL_HEIGHT
                End If
            Next

            Paint_Separator(g, dx, dy)
        End If
    End Sub

    ''' <summary>
    ''' Lists the ships the station can build, with name on the left and size class on the right,
    ''' inside a collapsible group keyed "station_buildships" that starts closed like the module
    ''' groups.
    ''' </summary>
    Private Sub Paint_Station_BuildShips(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        Dim ships As Collection = Analyzer_Station_Buildprocessors(station, False, mPlayer)
        ' The group is omitted entirely when the analyzer returns Nothing or no ships.
        If ships Is Nothing OrElse ships.Count = 0 Then Return
        Dim rect As New Rectangle
        Dim groupState As Boolean = True
        Dim groupId As String = "station_buildships"
        If mGroupsState.Contains(groupId) Then groupState = mGroupsState(groupId).state
        ' The count in the label includes every entry, also ships whose class is not one of the
        ' five mapped below.
        Dim groupName As String = "{1001,2301} \(" & ships.Count.ToString & "\)"
        SetGroup(groupId, groupState)
        Paint_Group(g, dx, dy, groupId, groupName, groupState)
        If Not groupState Then

            dx += 14
            For Each ship As xml_node In ships
                rect = ui_draw.uiGetRectangle(dx, dy + 2, 100, ui_draw.uiSIZE_CELL_HEIGHT - 4)
                If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                    Dim buildclass As String = Nothing
                    ' Only the five classes ship_xl to ship_xs are mapped to label texts. Other
                    ' classes are skipped with Continue For, which draws nothing and leaves dy
                    ' unchanged.
                    Select Case ship("class")
                        Case "ship_xl" : buildclass = "{1001,48}"
                        Case "ship_l" : buildclass = "{1001,49}"
                        Case "ship_m" : buildclass = "{1001,50}"
                        Case "ship_s" : buildclass = "{1001,51}"
                        Case "ship_xs" : buildclass = "{1001,52}"
                        Case Else
                            Continue For
                    End Select
                    Paint_String(g, dx, dy, Languages.GetText(CStr(ship("name"))), Color.WhiteSmoke, ui_draw.uiF_NORMAL,
                                  Languages.GetText(buildclass), Color.WhiteSmoke, ui_draw.uiF_NORMAL)
                Else
                    dy += ui_draw.uiSIZE_CELL_HEIGHT
                End If
            Next

            Paint_Separator(g, dx, dy)
        End If
    End Sub

    ''' <summary>
    ''' Shows the station's ware balance in a collapsible group, split into products, intermediates
    ''' and resources, each drawn by Paint_Station_Balance as its own subgroup.
    ''' </summary>
    Private Sub Paint_Station_Balances(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        If station Is Nothing OrElse station("calculator.balance") Is Nothing Then Return
        Dim nodes As Collection = station("calculator.balance").Nodes
        If nodes Is Nothing OrElse nodes.Count = 0 Then Return
        Dim groupState As Boolean = True
        Dim groupId As String = "station_balance"
        If mGroupsState.Contains(groupId) Then groupState = mGroupsState(groupId).state
        SetGroup(groupId, groupState)
        ' The count covers all balance nodes, including any that fit none of the three categories
        ' below.
        Dim groupName As String = "{1001,2004} \(" & nodes.Count.ToString & "\)"
        Paint_Group(g, dx, dy, groupId, groupName, groupState)
        If Not groupState Then

            Dim nodes_products As New Collection
            Dim nodes_intermediate As New Collection
            Dim nodes_resources As New Collection
            ' Classification uses the signs of debit and credit. For debit > 0 with credit 0 the
            ' node is a product, for debit > 0 with credit < 0 an intermediate, and for debit 0
            ' with credit < 0 a resource. Other combinations, such as both zero or a positive
            ' credit, are left out, and a repeated id would make Collection.Add throw because the
            ' id is the key.
            For Each node As xml_node In nodes
                If node("debit") > 0 And node("credit") = 0 Then nodes_products.Add(node, node("id"))
                If node("debit") > 0 And node("credit") < 0 Then nodes_intermediate.Add(node, node("id"))
                If node("debit") = 0 And node("credit") < 0 Then nodes_resources.Add(node, node("id"))
            Next

            dx += 14
            ' A non-zero Count converts to True, so empty categories get no subgroup. The
            ' subgroups are drawn in the order products, intermediates, resources, each indented
            ' 14 pixels.
            If nodes_products.Count Then Paint_Station_Balance(g, dx, dy, nodes_products, "station_balance_products", "{1001,1613}")
            If nodes_intermediate.Count Then Paint_Station_Balance(g, dx, dy, nodes_intermediate, "station_balance_intermediate", "{1001,6100}")
            If nodes_resources.Count Then Paint_Station_Balance(g, dx, dy, nodes_resources, "station_balance_resources", "{1001,41}")
        End If
    End Sub


#End Region

End Class
