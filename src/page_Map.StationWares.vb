Imports System.Drawing.Imaging
Imports System.Math
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' Paints one ware-balance group. Each row has the ware on the left and a signed, coloured
    ''' amount right-aligned at the panel edge. Rows outside the clip area are not drawn but still
    ''' advance dy, so the rows below keep their positions.
    ''' </summary>
    Private Sub Paint_Station_Balance(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal balance As Collection, ByVal groupId As String, ByVal groupName As String)

        ' check
        If balance Is Nothing OrElse balance.Count = 0 OrElse (groupId Is Nothing) Or (groupName Is Nothing) Then Return

        ' init
        Dim rect As New Rectangle
        ' Default colour for zero amounts; positive amounts override it with green and negative
        ' ones with orange-red.
        Dim color_back As Color = Color.WhiteSmoke
        Dim track_item As ui_draw.uiTRACKED_ITEM = Nothing

        ' sort
        module_Station.SortBalance(balance, ui_draw.uiSortMethods.Name)

        ' statex
        Dim state As Boolean = True
        ' A stored True means collapsed, and a group with no stored entry also starts collapsed.
        If mGroupsState.Contains(groupId) Then state = CBool(mGroupsState.Item(groupId).state)

        ' group
        SetGroup(groupId, state, False)
        ' Appends the row count to the header, e.g. 5 balance entries give "Name \(5\)".
        groupName = groupName & " \(" & balance.Count.ToString & "\)"
        Paint_Group(g, dx, dy, groupId, groupName, state, Nothing, Nothing, Nothing)

        ' close
        If state Then Return

        ' indent
        dx = dx + 14

        ' paint
        Dim dw As Integer = mStationInfoWidth - Scroll.Width - dx

        ' The usable row width dw excludes the scrollbar and the indent, so every row's right edge
        ' lines up with the panel's inner edge.
        For Each item As xml_node In balance

            ' init
            rect = ui_draw.uiGetRectangle(dx, dy, dw, ui_draw.uiSIZE_CELL_HEIGHT)

            ' visible 
            If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then

                Dim ware_name As String = Languages.GetText(CStr(item("name")))
                Dim amount As Integer = CInt(item("amount"))
                Dim s As String = ""

                Dim color_amount As Color = color_back

                ' When debit or credit is set, a breakdown follows the net amount. Credit is
                ' negated before formatting, so amount 500, debit 800 and credit -300 print as
                ' "+500 ( +800 | -300)".
                If amount > 0 Then
                    color_amount = Color.LimeGreen
                    s = "+" & Format(amount, "### ### ### ###").Trim
                    If CBool(item("credit")) Then s = s & " ( +" & Format(item("debit"), "### ### ### ###").Trim & " | -" & Format(-item("credit"), "### ### ### ###").Trim & ")"
                ElseIf amount < 0 Then
                    color_amount = Color.OrangeRed
                    s = "-" & Format(-amount, "### ### ### ###").Trim
                    If CBool(item("debit")) Then s = s & " ( +" & Format(item("debit"), "### ### ### ###").Trim & " | -" & Format(-item("credit"), "### ### ### ###").Trim & ")"
                Else
                    ' A literal "0" is used here because the all-# format pattern yields nothing
                    ' for a zero value.
                    s = "0"
                    ' The bitwise Or of the two integers is nonzero exactly when either one is
                    ' nonzero, so the breakdown appears if there is any debit or credit at all.
                    If CBool(item("debit") Or item("credit")) Then s = s & " ( +" & Format(item("debit"), "### ### ### ###").Trim & " | -" & Format(-item("credit"), "### ### ### ###").Trim & ")"
                End If

                ' The amount's measured width plus 2 pixels sets the amount cell, anchored so that
                ' it ends at dx + dw.
                Dim sw As Single = g.MeasureString(s, ui_draw.uiF_NORMAL).Width + 2
                rect = ui_draw.uiGetRectangle(CInt(dw - sw + dx), dy, CInt(sw), ui_draw.uiSIZE_CELL_HEIGHT)

                ' draw
                ui_draw.uiDRAW_Text(s, g, rect, color_amount, mBackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT, False, False)

                ' ware
                rect.X = dx
                ' The ware label gets whatever width the amount leaves, less a 14-pixel gap, so a
                ' long amount text shortens the name cell.
                rect.Width = CInt(dw - sw - 14)
                ' Paint_Filter_Ware may return a tracked item for the drawn ware; only non-null
                ' results are collected in mTrackedItems.
                track_item = Paint_Filter_Ware(g, rect, item, False)
                If track_item IsNot Nothing Then mTrackedItems.Add(track_item)

            End If

            ' next line
            dy = dy + ui_draw.uiSIZE_CELL_HEIGHT

        Next

        ' done
        Paint_Separator(g, dx, dy)

    End Sub

    ''' <summary>
    ''' Lists the station's traded wares with a buy/sell label on each row. The group header shows
    ''' the count, and the group is collapsed by default.
    ''' </summary>
    Private Sub Paint_Station_Tradewares(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)

        ' check
        Dim tradewares As Collection = module_Station.Analyzer_Station_Tradewares(station)
        ' With no traded wares, no header and no separator are drawn.
        If tradewares Is Nothing OrElse tradewares.Count = 0 Then Return

        ' init
        Dim rect As New Rectangle

        ' statex
        Dim state As Boolean = True
        Dim group As String = "station_tradewares"
        If mGroupsState.Contains(group) Then state = CBool(mGroupsState.Item(group).state)

        ' group
        Dim s As String = "{1001,7104} \(" & tradewares.Count.ToString & "\)"
        SetGroup(group, state, False)
        Paint_Group(g, dx, dy, group, s, state, Nothing, Nothing, Nothing)
        If state Then Return

        ' indent
        dx = dx + 14

        ' paint
        For Each item As xml_node In tradewares

            ' init
            rect = ui_draw.uiGetRectangle(dx, dy + 2, 100, ui_draw.uiSIZE_CELL_HEIGHT - 4)

            ' visible 
            If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then

                ' The label becomes the buy text, the sell text, or both joined by " / "; a ware
                ' with neither passes an empty string to Languages.GetText.
                Dim price As String = ""

                If CBool(item("buy")) Then price = "{1001,2954}"


                If CBool(item("sell")) Then
                    If price.Length > 0 Then price = price & " / "
                    price = price & "{1001,2955}"
                End If

                ' For visible rows dy is advanced by Paint_String, so the Else branch adds the
                ' cell height only for rows it skips.
                Paint_String(g, dx, dy, Languages.GetText(CStr(item("name"))), Color.WhiteSmoke, ui_draw.uiF_NORMAL, Languages.GetText(price), Color.WhiteSmoke, ui_draw.uiF_NORMAL, Nothing, Nothing)

            Else
                'next line
                dy = dy + ui_draw.uiSIZE_CELL_HEIGHT
            End If

        Next

        ' done
        Paint_Separator(g, dx, dy)

    End Sub

    ''' <summary>
    ''' Shows each storage's fill as text and a bar. It then sorts every ware's production info into
    ''' four lists and prints them as titled blocks.
    ''' </summary>
    Private Sub Paint_Station_Storages(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)

        ' check
        Dim analyzer As xml_node = module_Station.Analyzer_Station_Storages(station, False)
        ' The header count is the number of storages, not the number of wares listed beneath it.
        If analyzer Is Nothing OrElse analyzer.Nodes.Count = 0 Then Return

        ' init
        Dim color_back As Color = Color.WhiteSmoke

        ' statex
        Dim state As Boolean = True
        Dim group As String = "station_storages"
        If mGroupsState.Contains(group) Then state = CBool(mGroupsState.Item(group).state)

        ' group
        SetGroup(group, state, False)
        Dim s As String = "{1001,1400} \(" & analyzer.Nodes.Count.ToString & "\)"
        Paint_Group(g, dx, dy, group, s, state, Nothing, Nothing, Nothing)
        If state Then Return

        ' indent
        dx = dx + 14

        ' group storages
        '''   idea is to create five groups of storages. Basicly a storage can be seen as a producer
        '''   or as a consumer. Every producer and consumer should be positiv apart from few exceptions.
        '''   But there are always some side effects within the production ( it generates garbage ) or 
        '''   there is a "dump" consumer which consumes rest wares - look to shipyards and weapsmiths.
        '''   idea is to filter out all producers and consumers and than treat the rest as importers,
        '''   exporters and mismatches.
        '''   a producer/consumer is:
        '''   - no misc production       : production > 0 and consumption = 0 and added = 0
        '''   - no misc consumpotion     : production < 0 and consumption < 0 and added = 0
        '''   - no garbage production    : production > 0 and consumption = 0 and added > 0  
        ''' 
        '''   there is always another side effect which is a storage for an ware which is not
        '''   used for production or consumption. that are probably to much, but it requires still
        '''   a lot of thoughts to find out how to filter that makro

        ' devide info groups
        Dim list_producers As New SortedList(Of String, xml_node)
        ' All four lists are keyed by translated ware name. SortedList.Add throws on a repeated
        ' key, so each ware name may appear only once across all storages.
        Dim list_consumers As New SortedList(Of String, xml_node)
        Dim list_import_export As New SortedList(Of String, xml_node)
        Dim list_else As New SortedList(Of String, xml_node)

        ' loop storages
        For Each item As xml_node In analyzer.Nodes

            ' load production info
            Dim group_name As String = Languages.GetText("{1001,1402}") & " (" & Languages.GetText(CStr(item("name"))) & ")"
            ' Fill text reads "filling / capacity" followed by a unit text; the 0 at the end of
            ' the pattern keeps an empty storage shown as "0".
            s = Format(item("filling"), "### ### ### ##0").Trim & " / " & Format(item("capacity"), "### ### ### ##0").Trim & Languages.GetText(" {1001,110}")
            ' The filling/capacity ratio drives the fill bar, e.g. 2500 of 10000 gives 0.25.
            Dim value As Double = CDbl(item("filling") / item("capacity"))
            Paint_String(g, dx, dy, group_name, color_back, ui_draw.uiF_NORMAL, s, color_back, ui_draw.uiF_NORMAL, value, Nothing)

            ' check station production
            Dim full_production As Boolean = Not module_Station.StationHasProductions(station, True)

            ' group production wares
            For Each info As xml_node In item.Nodes

                ' check already scaned products
                Dim info_name As String = Languages.GetText(CStr(info("name")))

                ' count producers
                If Not full_production Then

                    ' producer
                    If info("production") > 0 Then

                        ' pure producer
                        If info("consumption") = 0 And info("added") = 0 Then
                            ' Taken when the station has productions and the ware has production
                            ' above zero with no consumption and nothing added.
                            list_producers.Add(info_name, info)

                        Else
                            ' Any positive production with some consumption or an added amount
                            ' counts here. A ware with production 0 or below goes to
                            ' list_import_export instead.
                            list_consumers.Add(info_name, info)
                        End If

                    Else

                        ' no producer
                        list_import_export.Add(info_name, info)

                    End If

                Else

                    ' idle production
                    If info("added") = 0 Then

                        ' ware storage
                        list_else.Add(info_name, info)

                    Else

                        ' no producer
                        list_import_export.Add(info_name, info)

                    End If
                End If

            Next

        Next

        ' done
        Paint_Separator(g, dx, dy)

        ' list info groups
        For n As Integer = 1 To 4

            ' init
            Dim collection As SortedList(Of String, xml_node) = Nothing
            ' The four blocks always print in the same order: producers, consumers, import/export,
            ' then the rest. Each block's wares are in key order, and empty blocks print nothing,
            ' not even their title.
            s = ""
            ' select group
            Select Case n
                Case 1
                    collection = list_producers
                    s = Languages.GetText("{1001,46}:")

                Case 2
                    collection = list_consumers
                    s = Languages.GetText("{1001,6100}:")

                Case 3
                    collection = list_import_export
                    s = Languages.GetText("{1001,41}:")

                Case 4
                    collection = list_else
                    s = Languages.GetText("{1001,1400}:")


            End Select


            ' storages
            If collection.Count > 0 Then

                ' name
                Paint_String(g, dx, dy, s, color_back, ui_draw.uiF_BOLD, Nothing, color_back, ui_draw.uiF_NORMAL, Nothing, Nothing)

                ' list wares
                For Each pair As KeyValuePair(Of String, xml_node) In collection

                    ' collect data
                    Dim item As xml_node = pair.Value
                    Dim ware_name As String = Languages.GetText(CStr(item("name")))
                    Dim ware_amount As String = Format(item("exist"), "### ### ### ##0").Trim
                    Dim ware_volume As Double = 0

                    ' A ware with limit 0 shows only its stock and a bar of 0. Otherwise it shows
                    ' "exist / limit", and the bar is clamped to 1, so exist 1500 with limit 1000
                    ' draws a full bar.
                    If CBool(item("limit") = 0) = False Then
                        ware_amount = ware_amount & " / " & Format(item("limit"), "### ### ### ##0").Trim
                        ware_volume = CDbl(item("exist") / item("limit"))
                    End If
                    If ware_volume > 1 Then ware_volume = 1

                    Paint_String(g, dx, dy, ware_name, color_back, ui_draw.uiF_NORMAL, ware_amount, color_back, ui_draw.uiF_NORMAL, ware_volume, Nothing)

                Next

            End If
        Next

        ' done
        Paint_Separator(g, dx, dy)

    End Sub

    ''' <summary>
    ''' Lists buy and sell offers as two sub-groups with their own collapse keys,
    ''' "station_offers_buy" and "station_offers_sell", under a main offers group.
    ''' </summary>
    Private Sub Paint_Station_Offers(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)

        ' check
        Dim analyzer As Collection = module_Station.Analyzer_Station_Offers(station)
        If analyzer Is Nothing OrElse analyzer.Count = 0 Then Return

        ' init
        Dim rect As New Rectangle
        Dim color_back As Color = Color.WhiteSmoke

        ' group
        Dim amount_offers As Integer = 0
        ' The main header count is the total of buy and sell entries, e.g. 3 buys and 4 sells give
        ' "(7)".
        If analyzer.Contains("buy") Then amount_offers = amount_offers + analyzer("buy").Nodes.Count
        If analyzer.Contains("sell") Then amount_offers = amount_offers + analyzer("sell").Nodes.Count

        ' statex
        Dim state As Boolean = True
        Dim group As String = "station_offers"
        If mGroupsState.Contains(group) Then state = CBool(mGroupsState.Item(group).state)

        ' main group
        SetGroup(group, state, False)
        Dim s As String = "{1001,1113} \(" & amount_offers.ToString & "\)"
        Paint_Group(g, dx, dy, group, s, state, Nothing, Nothing, Nothing)
        If state Then Return

        ' indent
        dx = dx + 14

        ' group
        For Each group_info As xml_node In analyzer

            ' init
            rect = ui_draw.uiGetRectangle(dx, dy + 2, 100, ui_draw.uiSIZE_CELL_HEIGHT - 4)

            ' statex
            group = "station_offers_" & group_info.Name
            ' Each sub-group reloads its own state and defaults to collapsed. A collapsed
            ' sub-group skips both its rows and its trailing separator.
            state = True
            If mGroupsState.Contains(group) Then state = CBool(mGroupsState.Item(group).state)

            ' info box
            If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then

                ' name
                Select Case group_info.Name
                    Case "buy"
                        s = "{1001,2954} \(" & analyzer.Item(group_info.Name).Nodes.Count.ToString & "\):"

                    Case "sell"
                        s = "{1001,2955} \(" & analyzer.Item(group_info.Name).Nodes.Count.ToString & "\):"

                End Select

                ' visible
                SetGroup(group, state, False)
                Paint_Group(g, dx, dy, group, s, state, Nothing, Nothing, Nothing)

            Else

                ' skip
                dy = dy + ui_draw.uiSIZE_CELL_HEIGHT

            End If

            ' list
            If state Then Continue For

            ' eac ware
            For Each item As xml_node In analyzer.Item(group_info.Name).Nodes

                ' init
                rect = ui_draw.uiGetRectangle(dx + 14, dy + 2, 100, ui_draw.uiSIZE_CELL_HEIGHT - 4)

                ' info box
                If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then

                    ' check
                    If item("amount") <> 0 Then

                        ' Offers with amount 0 are neither drawn nor given a row.
                        Dim name As String = Format(item("amount"), "### ### ### ###").Trim
                        Dim price As String = Format(item("price"), "### ### ##0.#0").Trim & " " & Languages.GetText("{1001,101}").Trim
                        Dim discount As Single = CSng(item("discount"))
                        ' The percent format multiplies by 100, so a discount of 0.15 shows "15%"
                        ' and gets "+" added below; negative values carry their own minus sign.
                        Dim discount_text As String = Format(discount, "##0%")
                        Dim discount_color As Color = Color.WhiteSmoke
                        ' Colour depends on the side. On sells, a positive discount is gold and a
                        ' negative one green; on buys the colours are reversed.
                        If group_info.Name = "sell" Then
                            If discount > 0 Then
                                discount_text = "+" & discount_text
                                discount_color = Color.Gold
                            ElseIf discount < 0 Then
                                discount_color = Color.LimeGreen
                            End If
                        Else
                            If discount > 0 Then
                                discount_text = "+" & discount_text
                                discount_color = Color.LimeGreen
                            ElseIf discount < 0 Then
                                discount_color = Color.Gold
                            End If
                        End If
                        ' The row text reads "amount x price currency (discount)", e.g. "2 000 x …
                        ' (+15%)".
                        name = name & " x " & price & " (" & discount_text & ")"

                        ' draw
                        Paint_String(g, dx + 14, dy, Languages.GetText(CStr(item("name"))), Color.WhiteSmoke, ui_draw.uiF_NORMAL, name, discount_color, ui_draw.uiF_NORMAL, Nothing, Nothing)
                    End If

                ElseIf item("amount") <> 0 Then

                    ' skip
                    dy = dy + ui_draw.uiSIZE_CELL_HEIGHT

                End If

            Next

            ' done
            Paint_Separator(g, dx, dy)

        Next

    End Sub


    ''' <summary>
    ''' Draws a 2-pixel SteelBlue bar across the full panel from x = 5. It ignores dx, so nested
    ''' sections do not indent the bar.
    ''' </summary>
    Private Sub Paint_Separator(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        ' init
        Dim brush As New SolidBrush(Color.SteelBlue)

        ' break
        Dim rect As Rectangle = ui_draw.uiGetRectangle(5, dy, mStationInfoWidth - 10, 2)
        If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then g.FillRectangle(brush, rect)


        ' dy advances even when the bar is clipped away, keeping the rows below in place.
        dy = dy + 2

        brush.Dispose()

    End Sub


    ''' <summary>
    ''' Shows the station's build storage: total volume used against capacity, then each ware's
    ''' stored amount. The header is a fixed text with no count.
    ''' </summary>
    Private Sub Paint_Station_Buildstorage(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)

        ' check
        Dim analyzer As xml_node = module_Station.Analyzer_Station_Buildstorage(station, mGalaxyComplex)
        If analyzer Is Nothing OrElse analyzer.Nodes.Count = 0 Then Return

        ' init
        Dim color_back As Color = Color.WhiteSmoke

        ' statex
        Dim state As Boolean = True
        Dim group As String = "station_buildstorage"
        If mGroupsState.Contains(group) Then state = CBool(mGroupsState.Item(group).state)

        ' group
        SetGroup(group, state, False)
        Dim s As String = "{20104,80101}"
        Paint_Group(g, dx, dy, group, s, state, Nothing, Nothing, Nothing)
        If state Then Return

        ' indent
        dx = dx + 14

        ' group storages
        Dim list_wares As New SortedList(Of String, xml_node)
        Dim wares As Collection = analyzer.Nodes
        module_Station.SortBalance(wares, ui_draw.uiSortMethods.Name)

        ' Used space is the sum of ware volume times amount, looked up by id in module_ware.Wares.
        ' For example, 50 units of volume 10 plus 100 units of volume 6 give 1100. CInt rounds the
        ' running total at each step.
        Dim occupied_space As Integer = 0
        For Each item As xml_node In wares
            Dim ware As xml_node = module_ware.Wares.Item(item("id"))
            occupied_space = CInt(occupied_space + (ware("volume") * item("amount")))
        Next

        ' name
        Dim name As String = Languages.GetText(ui_draw.ui_WareTransportName(CStr(analyzer("transport"))))
        ' Reads "used / capacity" followed by a unit text, e.g. "1 100 / 5 000".
        Dim value As String = Format(occupied_space, "### ### ### ##0").Trim & " / " & Format(analyzer("capacity"), "### ### ### ##0").Trim & Languages.GetText(" {1001,110}")
        ' The used/capacity ratio fills the bar on the transport-type line, e.g. 1100 of 5000
        ' gives 0.22.
        Dim percent As Double = CDbl(occupied_space / analyzer("capacity"))
        Paint_String(g, dx, dy, name, color_back, ui_draw.uiF_NORMAL, value, color_back, ui_draw.uiF_NORMAL, percent, Nothing)

        ' separator
        Paint_Separator(g, dx, dy)

        ' individual storages
        Paint_String(g, dx, dy, Languages.GetText("{1001,46}:"), Color.WhiteSmoke, ui_draw.uiF_BOLD, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Each ware row is drawn with a bar value of 0, so only the total line above shows a fill
        ' level.
        For Each item As xml_node In wares

            Dim ware_name As String = Languages.GetText(CStr(item("name")))
            Dim ware_amount As String = Format(item("amount"), "### ### ### ##0").Trim
            Dim ware_volume As Double = 0

            Paint_String(g, dx, dy, ware_name, color_back, ui_draw.uiF_NORMAL, ware_amount, color_back, ui_draw.uiF_NORMAL, ware_volume, Nothing)

        Next


        ' done
        Paint_Separator(g, dx, dy)

    End Sub


End Class
