' Paints the station part of the map page's analyzer panel: a general info block, collapsible
' module groups, a ship build list and ware balance groups. Each Paint_Station_ method takes a
' left offset dx and a ByRef vertical cursor dy, draws its rows at dy and leaves dy below the last
' row, so callers can stack the sections one after another. Open or closed state of each group is
' kept in mGroupsState by group id, registered through SetGroup and drawn by Paint_Group; a
' group's rows are drawn only while its state is False. Rows outside g.VisibleClipBounds are not
' drawn but still take up their row height, so the rows below keep the same positions while the
' panel scrolls.
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports X4Builder.module_DataCenter
Imports X4Builder.module_faction
Imports X4Builder.module_galaxy
Imports X4Builder.module_Script
Imports X4Builder.module_sector
Imports X4Builder.module_Ship
Imports X4Builder.module_station
Imports X4Builder.module_translate
Imports X4Builder.module_virtualgates
Imports X4Builder.ui_draw
Imports X4Builder.ui_window

Partial Public Class page_Map
    Inherits ui_Page_Template

#Region "Private Analyzer Painting Functions"

    ''' <summary>
    ''' Draws a header line, a separator and rows for ID, owner, sector, managers, workforce and
    ''' radar range, moving dy down one cell height per row.
    ''' </summary>
    Private Sub Paint_Station_GeneralInfo(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)

        Dim tempRectangle As Rectangle = Nothing
        Dim tempString1 As String = Nothing
        Dim tempString2 As String = Nothing
        Dim tempColor As Color = Color.WhiteSmoke
        ' Strip at the top of the panel, one cell high. An ID value that overlaps it is drawn but
        ' not registered as a clickable item.
        Dim tempHeaderItemBox As Rectangle = uiGetRectangle(dx, 0, mStationInfoWidth, uiSIZE_CELL_HEIGHT)
        Dim tempItem As uiTRACKED_ITEM = Nothing

        '-------------------------------------------------- General Infos

        tempRectangle = uiGetRectangle(dx, dy, mStationInfoWidth - dx, uiSIZE_CELL_HEIGHT)
        ' The header is drawn only when it reaches into the clip region, but dy advances either
        ' way so the layout stays the same.
        If Not RectangleF.Intersect(g.VisibleClipBounds, tempRectangle).IsEmpty Then uiDRAW_Text(Languages.GetText("{1001,1111}"), g, tempRectangle, Color.WhiteSmoke, Color.Transparent, uiF_BOLD, uiSF_LEFT, False, False)
        dy += uiSIZE_CELL_HEIGHT

        Paint_Separator(g, dx, dy)

        'id
        tempString1 = "ID"
        tempString2 = CStr(station("id"))
        tempColor = Color.WhiteSmoke

        ' Text area width is the panel width less the scrollbar and the left offset. Both label
        ' and value must fit inside it.
        Dim tempTextWidth As Integer = mStationInfoWidth - Scroll.Width - dx
        tempRectangle = uiGetRectangle(dx, dy, tempTextWidth, uiSIZE_CELL_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, tempRectangle).IsEmpty Then
            ' The value is measured so it can be right aligned. For example, with tempTextWidth
            ' 300, dx 10 and a measured width of 40, the value box starts at 300 - 40 + 10 = 270
            ' and is 40 wide.
            Dim tempWidth As Single = g.MeasureString(tempString2, uiF_NORMAL).Width + 2
            tempRectangle = uiGetRectangle(tempTextWidth - tempWidth + dx, dy, tempWidth, uiSIZE_CELL_HEIGHT)
            tempItem = uiDRAW_Text(tempString2, g, tempRectangle, tempColor, mBackColor, uiF_NORMAL, uiSF_RIGHT, False, False)
            If tempItem IsNot Nothing Then
                ' The ID is added to mTrackedItems as clipboard text, with the ID string as its
                ' tag, so it can be picked up later. This only happens when it does not overlap
                ' the header strip.
                If RectangleF.Intersect(tempHeaderItemBox, tempRectangle).IsEmpty Then
                    tempItem.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    tempItem.Tag = tempString2
                    mTrackedItems.Add(tempItem)
                End If
            End If
            ' The label takes the space left of the value box, starting at dx.
            tempRectangle.X = dx
            tempRectangle.Width = tempTextWidth - tempWidth
            uiDRAW_Text(tempString1, g, tempRectangle, Color.WhiteSmoke, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            tempRectangle.X = dx + 12
            tempRectangle.Width = tempTextWidth - tempWidth - 12
        End If

        'owner
        dy += uiSIZE_CELL_HEIGHT
        ' Owner row: the faction name, with its short name in parentheses when one exists, in the
        ' faction's color, followed by the standing toward the player.
        tempString1 = Languages.GetText("{1001,9040}")
        tempString2 = Nothing
        If station("owner") IsNot Nothing Then
            ' An owner id missing from Factions shows the 'unknown' text in gray, and no relation
            ' is appended.
            If Factions.Contains(CStr(station("owner"))) Then
                Dim tempFaction As xml_node = Factions(station("owner"))
                tempString2 = Languages.GetText(CStr(tempFaction("name")))
                If tempFaction("shortname") IsNot Nothing Then
                    tempString2 += " (" & Languages.GetText(CStr(tempFaction("shortname"))) & ")"
                End If
                tempColor = GetFactionColor(CStr(station("owner")))
                ' When the loaded universe has a factions list, the node with the same id replaces
                ' the static faction. Relations are then read from that node.
                If mUniverse IsNot Nothing AndAlso mUniverse("factions") IsNot Nothing Then
                    For Each tempUniverseFaction As xml_node In Form_Main.mActiveComplex("universe.factions").Nodes
                        If tempUniverseFaction("id") = station("owner") Then
                            tempFaction = tempUniverseFaction
                            Exit For
                        End If
                    Next
                End If

                ' No relation is added for the player's own faction. If no relation entry names
                ' the player, the value stays 0.
                If Not (tempFaction("id") = "player") AndAlso tempFaction("relations") IsNot Nothing Then
                    Dim tempRelation As Single = 0
                    For Each relation As xml_node In tempFaction("relations").Nodes
                        If relation("faction") = "player" Then
                            tempRelation = ui_GetRelation(CSng(relation("relation")))
                            Exit For
                        End If
                    Next
                    ' Positive values get an explicit plus sign: 5 gives " [+5]", -3 gives " [-3]"
                    ' and 0 gives " [0]".
                    If tempRelation > 0 Then
                        tempString2 += " [+" & tempRelation & "]"
                    Else
                        tempString2 += " [" & tempRelation & "]"
                    End If
                End If
            Else
                tempString2 = Languages.GetText("{1001,2687}") 'unknown
                tempColor = Color.Gray
            End If
        End If
        Paint_String(g, dx, dy, tempString1, Color.WhiteSmoke, uiF_NORMAL, tempString2, tempColor, uiF_NORMAL, Nothing, Nothing)

        'parent
        tempString1 = Languages.GetText("{1001,2943}")
        tempString2 = Nothing

        tempColor = Color.WhiteSmoke
        ' The station's grandparent node supplies the sector name. Its color comes from
        ' GetSectorColor, unless the sector has an owner, in which case the owner's faction color
        ' is used.
        If station("parent")("parent") IsNot Nothing Then
            tempColor = GetSectorColor(station("parent")("parent"))
            tempString2 = Languages.GetText(CStr(station("parent")("parent")("properties.identification.name")))
            If station("parent")("parent")("owner") IsNot Nothing Then
                tempColor = GetFactionColor(CStr(station("parent")("parent")("owner")))
            End If
        End If
        Paint_String(g, dx, dy, tempString1, Color.WhiteSmoke, uiF_NORMAL, tempString2, tempColor, uiF_NORMAL, Nothing, Nothing)

        ' Stations with a virtual connection skip both manager rows.
        If Not station("connection") = "virtual" Then

            'trader
            tempString1 = Languages.GetText("{20208,30301}")
            tempString2 = Nothing
            tempColor = Color.WhiteSmoke
            ' A missing manager shows 'unknown' in yellow. Otherwise the loop leaves tempString2
            ' holding the name of the last child node.
            Dim tempNode As xml_node = GetStationManager(station)
            If tempNode Is Nothing Then
                tempString2 = Languages.GetText("{1001,2687}")
                tempColor = Color.Yellow
            Else
                For Each tempMacro As xml_node In tempNode.Nodes
                    tempString2 = CStr(tempMacro("name"))
                Next
            End If
            Paint_String(g, dx, dy, tempString1, Color.WhiteSmoke, uiF_NORMAL, tempString2, tempColor, uiF_NORMAL, Nothing, Nothing)

            'ship trader
            If StationHasBuildmodules(station) Then
                tempString1 = Languages.GetText("{20208,30501}")
                tempString2 = Nothing
                tempColor = Color.WhiteSmoke
                tempNode = GetStationShiptrader(station)
                If tempNode Is Nothing Then
                    tempString2 = Languages.GetText("{1001,2687}")
                    tempColor = Color.Yellow
                Else
                    For Each tempMacro As xml_node In tempNode.Nodes
                        tempString2 = CStr(tempMacro("name"))
                    Next
                End If
                Paint_String(g, dx, dy, tempString1, Color.WhiteSmoke, uiF_NORMAL, tempString2, tempColor, uiF_NORMAL, Nothing, Nothing)
            End If

        End If

        'personal
        Dim tempWorkforces As xml_node = station("calculator.workforces")
        ' The workforce row is shown only when need is positive, which also keeps the division on
        ' the next lines away from zero.
        If Not tempWorkforces Is Nothing AndAlso tempWorkforces("need") > 0 Then

            tempString1 = Languages.GetText("{1001,9415}")
            Dim tempFactor As Single = station("workexist") / tempWorkforces("need")
            ' The percentage is capped at 100% while the raw counts are shown as they are. For
            ' example, 150 of 100 shows "100% (150 / 100)" in green, and 50 of 100 shows "50% (50
            ' / 100)" in orange.
            If tempFactor > 1 Then tempFactor = 1
            tempString2 = Format(tempFactor, "##0%") & " (" & station("workexist") & " / " & tempWorkforces("need") & ")"
            tempColor = Color.LimeGreen
            If station("workexist") < tempWorkforces("need") Then
                tempColor = Color.Orange
            End If

            Paint_String(g, dx, dy, tempString1, Color.WhiteSmoke, uiF_NORMAL, tempString2, tempColor, uiF_NORMAL, Nothing, Nothing)
        End If

        'radar
        tempString1 = Languages.GetText("{1001,2426}")
        ' The radar range is divided by 1000, rounded to a whole number, grouped with spaces,
        ' trimmed and followed by the translated unit text.
        tempString2 = Format(Analyzer_Station_Radar(station) / 1000, "### ### ### ##0").Trim & Languages.GetText(" {1001,108}")
        tempColor = Color.WhiteSmoke
        Paint_String(g, dx, dy, tempString1, Color.WhiteSmoke, uiF_NORMAL, tempString2, tempColor, uiF_NORMAL, Nothing, Nothing)

        Paint_Separator(g, dx, dy)

    End Sub

    ''' <summary>
    ''' Paints one collapsible group per module type, in a fixed order: build, production,
    ''' processing, habitation, welfare, storage, dock and defence. Types not present in the
    ''' collection are skipped.
    ''' </summary>
    Private Sub Paint_Station_Modules(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)

        ' Analyzer_Station_Modules returns a Collection keyed by module type. Each entry is a node
        ' whose children are the modules of that type.
        Dim tempModules As Collection = Analyzer_Station_Modules(station, False)
        If tempModules Is Nothing Then Exit Sub

        If tempModules.Contains("buildmodule") Then
            Paint_Station_Modules_Group(g, dx, dy, tempModules("buildmodule"), "station_modules_buildmodules", "{1001,2439}")
        End If

        If tempModules.Contains("production") Then
            Paint_Station_Modules_Group(g, dx, dy, tempModules("production"), "station_modules_production", "{1001,1106}")
        End If

        If tempModules.Contains("moduletypes_processing") Then
            Paint_Station_Modules_Group(g, dx, dy, tempModules("moduletypes_processing"), "station_modules_processing", "{1001,9621}")
        End If

        If tempModules.Contains("habitation") Then
            Paint_Station_Modules_Group(g, dx, dy, tempModules("habitation"), "station_modules_habitation", "{1001,2451}")
        End If

        If tempModules.Contains("welfaremodule") Then
            Paint_Station_Modules_Group(g, dx, dy, tempModules("welfaremodule"), "station_modules_welfaremodule", "{1001,9620}")
        End If

        If tempModules.Contains("storage") Then
            Paint_Station_Modules_Group(g, dx, dy, tempModules("storage"), "station_modules_storage", "{1001,2422}")
        End If

        If tempModules.Contains("dock") Then
            Paint_Station_Modules_Group(g, dx, dy, tempModules("dock"), "station_modules_dock", "{1001,2452}")
        End If

        If tempModules.Contains("defencemodule") Then
            Paint_Station_Modules_Group(g, dx, dy, tempModules("defencemodule"), "station_modules_defencemodule", "{1001,2424}")
        End If

    End Sub

    ''' <summary>
    ''' Draws one module group: a header with the module count and, when the group is open, one row
    ''' per module showing its name, hull state and state or info text.
    ''' </summary>
    Private Sub Paint_Station_Modules_Group(g As Graphics, dx As Integer, ByRef dy As Integer, modules As xml_node, groupId As String, groupName As String)

        If modules Is Nothing Then Exit Sub
        If modules.Nodes.Count = 0 Then Exit Sub
        ' Nothing is drawn, and dy does not move, for an empty group or when the id or name is
        ' missing.
        If groupId Is Nothing Or groupName Is Nothing Then Exit Sub

        Dim tempRectangle As Rectangle = Nothing
        Dim tempGroupState As Boolean = True
        ' A group never seen before defaults to True, which keeps it closed. SetGroup records the
        ' state under groupId before the header is painted.
        If mGroupsState.Contains(groupId) Then tempGroupState = mGroupsState(groupId).state
        SetGroup(groupId, tempGroupState, False)
        ' The count is written with escaped parentheses, for example "(3)" for three modules,
        ' matching the escaped form used in the other text ids in this file.
        groupName += " \(" & modules.Nodes.Count.ToString & "\)"
        Paint_Group(g, dx, dy, groupId, groupName, tempGroupState, Nothing, Nothing, Nothing)

        If Not tempGroupState Then
            ' Module rows are indented 14 pixels. dx is passed by value, so the caller's offset is
            ' unchanged.
            dx += 14
            For Each tempModule As xml_node In modules.Nodes
                ' The visibility test uses a 100 pixel strip on the row. Only its vertical
                ' position matters for deciding whether the row is drawn.
                tempRectangle = uiGetRectangle(dx, dy + 2, 100, uiSIZE_CELL_HEIGHT - 4)
                If Not RectangleF.Intersect(g.VisibleClipBounds, tempRectangle).IsEmpty Then

                    Dim tempColorStyleFirst As Color = Color.WhiteSmoke
                    Dim tempColorStyleSecond As Color = Color.LimeGreen
                    Dim tempStringFirst As String = Languages.GetText(CStr(tempModule("name")))
                    Dim tempStringSecond As String = Nothing
                    ' A hull of 0 marks the module name red, and a wrecked state below also sets
                    ' red.
                    If tempModule("hull") = 0 Then tempColorStyleFirst = Color.Red

                    ' Info can be a string, which is translated, or a number, which is formatted
                    ' with space grouping. Either way it may get a translated units suffix.
                    If tempModule("info") IsNot Nothing Then
                        Dim tempInfo As Object = tempModule("info")
                        If TypeOf tempInfo Is String Then
                            tempStringSecond = Languages.GetText(CStr(tempInfo))
                            tempColorStyleSecond = Color.WhiteSmoke
                        ElseIf Not tempInfo Is Nothing Then
                            tempStringSecond = Format(tempInfo, "### ### ### ###").Trim
                            tempColorStyleSecond = Color.WhiteSmoke
                        End If
                        If Not tempModule("units") Is Nothing Then
                            tempStringSecond += " " & Languages.GetText(CStr(tempModule("units")))
                        End If
                    End If

                    ' A partial hull is truncated to one decimal and shown in orange. For example,
                    ' 0.87654 gives Fix(876.54) = 876, divided by 10 is 87.6, shown as "87.6%".
                    If tempModule("hull") > 0 And tempModule("hull") < 1 Then
                        Dim tempValue As Single = Fix(tempModule("hull") * 1000) / 10
                        tempStringFirst += Languages.GetText(" \({1001,1}: " & Format(tempValue, "##0.0").Trim & "%\)")
                        tempColorStyleFirst = Color.Orange
                    End If

                    ' The module state chooses the right hand text and colors. States not listed
                    ' fall through to a plain name and info row.
                    Select Case tempModule("state")
                        Case "wrecked"
                            tempColorStyleFirst = Color.Red
                            tempColorStyleSecond = Color.Red
                            tempStringSecond = Languages.GetText("{1001,1502}") 'wrecked
                            Paint_String(g, dx, dy, tempStringFirst, tempColorStyleFirst, uiF_NORMAL, tempStringSecond, tempColorStyleSecond, uiF_NORMAL, Nothing, Nothing)
                        Case "building"
                            tempColorStyleFirst = Color.WhiteSmoke
                            tempColorStyleSecond = Color.WhiteSmoke
                            tempStringSecond = Languages.GetText("{1001,8353}") 'building
                            Paint_String(g, dx, dy, tempStringFirst, tempColorStyleFirst, uiF_NORMAL, tempStringSecond, tempColorStyleSecond, uiF_NORMAL, Nothing, Nothing)
                        Case "producing"
                            ' Products are held as "ware=amount" pairs joined by ';'. A single
                            ' pair puts only its amount on the module row. Several pairs give a
                            ' module row ending in a colon, followed by one row per ware.
                            If tempModule("products") IsNot Nothing AndAlso Not tempModule("products").Length = 0 Then
                                Dim tempSplittedValues As String() = tempModule("products").Split(";")
                                Select Case tempSplittedValues.Length
                                    Case 1
                                        ' For example, "x=120" gives tempValue 120 and a right
                                        ' hand text of "+120". A value of 0 or less shows "0" in
                                        ' WhiteSmoke.
                                        Dim tempValue As Single = tempSplittedValues(0).Split("=")(1)
                                        If tempValue > 0 Then
                                            tempStringSecond = "+" & Format(tempValue, "### ### ### ###").Trim
                                        Else
                                            tempColorStyleSecond = Color.WhiteSmoke
                                            tempStringSecond = "0"
                                        End If
                                        Paint_String(g, dx, dy, tempStringFirst, tempColorStyleFirst, uiF_NORMAL, tempStringSecond, tempColorStyleSecond, uiF_NORMAL, Nothing, Nothing)
                                    ' Each product row is indented a further cell height. Its ware
                                    ' name goes through Languages.GetText, and its amount follows
                                    ' the same plus sign or "0" rule.
                                    Case Is > 1
                                        tempStringFirst = tempStringFirst + ":"
                                        tempStringSecond = Nothing
                                        Paint_String(g, dx, dy, tempStringFirst, tempColorStyleFirst, uiF_NORMAL, tempStringSecond, tempColorStyleSecond, uiF_NORMAL, Nothing, Nothing)
                                        For Each tempValue As String In tempSplittedValues
                                            Dim tempSplittedValue As String() = tempValue.Split("=")
                                            Dim tempStringDetailFirst As String = Languages.GetText(tempSplittedValue(0))
                                            Dim tempValueDetail As Single = tempSplittedValue(1)
                                            If tempValueDetail > 0 Then
                                                tempColorStyleSecond = Color.LimeGreen
                                                tempStringSecond = "+" & Format(tempValueDetail, "### ### ### ###").Trim
                                            Else
                                                tempColorStyleSecond = Color.WhiteSmoke
                                                tempStringSecond = "0"
                                            End If
                                            Paint_String(g, dx + uiSIZE_CELL_HEIGHT, dy, tempStringDetailFirst, tempColorStyleFirst, uiF_NORMAL, tempStringSecond, tempColorStyleSecond, uiF_NORMAL, Nothing, Nothing)
                                        Next
                                End Select
                            Else
                                ' A producing module without a product list still gets its name
                                ' and info row.
                                Paint_String(g, dx, dy, tempStringFirst, tempColorStyleFirst, uiF_NORMAL, tempStringSecond, tempColorStyleSecond, uiF_NORMAL, Nothing, Nothing)
                            End If
                        Case "choosingitem"
                            tempColorStyleSecond = Color.Orange
                            tempStringSecond = Languages.GetText("{1001,1606}")
                            Paint_String(g, dx, dy, tempStringFirst, tempColorStyleFirst, uiF_NORMAL, tempStringSecond, tempColorStyleSecond, uiF_NORMAL, Nothing, Nothing)
                        Case "waitingforresources"
                            tempColorStyleSecond = Color.DarkOrange
                            tempStringSecond = Languages.GetText("{1001,4231}")
                            Paint_String(g, dx, dy, tempStringFirst, tempColorStyleFirst, uiF_NORMAL, tempStringSecond, tempColorStyleSecond, uiF_NORMAL, Nothing, Nothing)
                        Case Else
                            Paint_String(g, dx, dy, tempStringFirst, tempColorStyleFirst, uiF_NORMAL, tempStringSecond, tempColorStyleSecond, uiF_NORMAL, Nothing, Nothing)
                    End Select
                Else
                    ' A module row outside the clip region is not drawn, but dy still moves down
                    ' one row.
                    dy += uiSIZE_CELL_HEIGHT
                End If
            Next
            ' The separator is drawn at the indented offset, after the last module row.
            Paint_Separator(g, dx, dy)
        End If

    End Sub

    ''' <summary>
    ''' Lists the station's ship build processors, from Analyzer_Station_Buildprocessors with
    ''' mPlayer, as a collapsible group of name and size class rows.
    ''' </summary>
    Private Sub Paint_Station_BuildShips(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)

        Dim tempBuildProcessors As Collection = Analyzer_Station_Buildprocessors(station, False, mPlayer)
        If tempBuildProcessors Is Nothing OrElse tempBuildProcessors.Count = 0 Then Exit Sub

        Dim tempRectangle As Rectangle = Nothing
        Dim tempGroupState As Boolean = True
        Dim tempGroupId As String = ("station_buildships")
        If mGroupsState.Contains(tempGroupId) Then tempGroupState = mGroupsState(tempGroupId).state

        ' The header count includes every processor, even those later skipped for having an
        ' unlisted class.
        Dim tempGroupName As String = "{1001,2301} \(" & tempBuildProcessors.Count.ToString & "\)" 'build ships
        SetGroup(tempGroupId, tempGroupState, False)
        Paint_Group(g, dx, dy, tempGroupId, tempGroupName, tempGroupState, Nothing, Nothing, Nothing)

        If Not tempGroupState Then
            dx += 14
            For Each tempModule As xml_node In tempBuildProcessors
                tempRectangle = uiGetRectangle(dx, dy + 2, 100, uiSIZE_CELL_HEIGHT - 4)
                If Not RectangleF.Intersect(g.VisibleClipBounds, tempRectangle).IsEmpty Then
                    Dim tempStringSecond As String = Nothing
                    ' The ship class picks a size text id. Any other class skips the processor
                    ' through Continue For, which leaves dy unchanged, so no blank row appears.
                    Select Case tempModule("class")
                        Case "ship_xl"
                            tempStringSecond = "{1001,48}" 'XL
                        Case "ship_l"
                            tempStringSecond = "{1001,49}" 'L
                        Case "ship_m"
                            tempStringSecond = "{1001,50}" 'M
                        Case "ship_s"
                            tempStringSecond = "{1001,51}" 'S
                        Case "ship_xs"
                            tempStringSecond = "{1001,52}" 'XS
                        Case Else
                            Continue For
                    End Select
                    Dim tempStringFirst As String = Languages.GetText(CStr(tempModule("name")))
                    Paint_String(g, dx, dy, tempStringFirst, Color.WhiteSmoke, uiF_NORMAL, Languages.GetText(tempStringSecond), Color.WhiteSmoke, uiF_NORMAL, Nothing, Nothing)
                Else
                    ' An off-screen processor row only moves dy down one row.
                    dy = dy + uiSIZE_CELL_HEIGHT
                End If
            Next
            Paint_Separator(g, dx, dy)
        End If

    End Sub

    ''' <summary>
    ''' Shows the station's ware balances from calculator.balance in up to three subgroups:
    ''' products, intermediates and resources, each painted by Paint_Station_Balance.
    ''' </summary>
    Private Sub Paint_Station_Balances(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)

        If station Is Nothing OrElse station("calculator.balance") Is Nothing Then Exit Sub

        Dim tempBalances As Collection = station("calculator.balance").Nodes
        If tempBalances Is Nothing OrElse tempBalances.Count = 0 Then Exit Sub

        Dim tempGroupState As Boolean = True
        Dim tempGroupId As String = ("station_balance")
        If mGroupsState.Contains(tempGroupId) Then tempGroupState = mGroupsState(tempGroupId).state

        SetGroup(tempGroupId, tempGroupState, False)
        ' The header count covers every balance node, including ones that fall into none of the
        ' three subgroups.
        Dim tempGroupName As String = "{1001,2004} \(" & tempBalances.Count.ToString & "\)" 'balance
        Paint_Group(g, dx, dy, tempGroupId, tempGroupName, tempGroupState, Nothing, Nothing, Nothing)

        If Not tempGroupState Then

            ' Balances are sorted into subgroups only while the group is open, and they are keyed
            ' by their id. Ids must therefore be unique, because Collection.Add rejects a key that
            ' is already present.
            Dim tempProducts As New Collection
            Dim tempIntermediates As New Collection
            Dim tempResources As New Collection
            For Each tempBalance As xml_node In tempBalances
                ' Sorting rules: a positive debit with zero credit is a product, a positive debit
                ' with negative credit is an intermediate, and zero debit with negative credit is
                ' a resource. Any other pair, such as both zero, is shown in no subgroup.
                If tempBalance("debit") > 0 And tempBalance("credit") = 0 Then tempProducts.Add(tempBalance, CStr(tempBalance("id")))
                If tempBalance("debit") > 0 And tempBalance("credit") < 0 Then tempIntermediates.Add(tempBalance, CStr(tempBalance("id")))
                If tempBalance("debit") = 0 And tempBalance("credit") < 0 Then tempResources.Add(tempBalance, CStr(tempBalance("id")))
            Next

            dx += 14

            ' A nonzero Count counts as True, so each subgroup is painted only when it has
            ' entries. Each subgroup has its own group id, so it opens and closes on its own.
            If tempProducts.Count Then Paint_Station_Balance(g, dx, dy, tempProducts, "station_balance_products", "{1001,1613}")
            If tempIntermediates.Count Then Paint_Station_Balance(g, dx, dy, tempIntermediates, "station_balance_intermediate", "{1001,6100}")
            If tempResources.Count Then Paint_Station_Balance(g, dx, dy, tempResources, "station_balance_resources", "{1001,41}")
        End If

    End Sub

#End Region

End Class
