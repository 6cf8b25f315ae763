Partial Module module_map

    '!!!!!!!!!!!!SECTOR!!!!!!!!!!!!!!!

  

    Private Function GetSectorAnalyzerBalance(sector As xml_node, checkRelation As Boolean, relations As Collection) As Collection

        ' A missing sector returns Nothing rather than an empty collection, so callers must test
        ' the result before enumerating it.
        If sector Is Nothing Then Return Nothing

        ' Results are cached under the sector's analyzer node and rebuilt only when the balance
        ' node is missing or was built with a different checkRelation value; otherwise the stored
        ' collections are reused and only re-sorted below.
        If sector("analyzer.balance") Is Nothing OrElse Not sector("analyzer.balance.checkRelation") = checkRelation Then

            If sector("analyzer") Is Nothing Then
                sector.Nodes.Add(New xml_node("analyzer"))
            End If

            If sector("analyzer.balance") Is Nothing Then
                sector("analyzer").Nodes.Add(New xml_node("balance"))
            End If

            ' The new flag is stored before the stations are scanned, so the early return below
            ' still leaves a valid cache entry for this flag.
            sector("analyzer.balance.checkRelation") = checkRelation
            sector("analyzer.balance").Nodes.Clear()

            If sector("analyzer.offers") Is Nothing Then
                sector("analyzer").Nodes.Add(New xml_node("offers"))
            End If

            ' Offers are rebuilt in the same pass as the balance, so both are cleared together to
            ' keep them matching.
            sector("analyzer.offers").Nodes.Clear()

            Dim stations As New Collection
            Dim playerStations As New Collection
            ' With no stations the balance is returned empty and the offers stay cleared.
            If GetSectorStations(sector, stations, playerStations, checkRelation, relations) = 0 Then Return sector("analyzer.balance").Nodes

            ' Player stations are appended to the station list so one loop aggregates both kinds
            ' of station in the same way.
            For Each station As xml_node In playerStations
                stations.Add(station)
            Next

            Dim wares As New Collection
            Dim offers As New Collection

            For Each station As xml_node In stations
                ' Nodes with neither a balance nor offers add nothing, so they are skipped before
                ' the relation lookup.
                If station("calculator.balance") Is Nothing And station("offers") Is Nothing Then Continue For
                ' Relation filtering applies only when requested, a relations collection is given
                ' and the station has an owner. The relation starts at 0, so an owner that is
                ' missing from relations or has no player entry is kept, and a station is dropped
                ' only when its value is below -10.
                If checkRelation And relations IsNot Nothing AndAlso station("owner") IsNot Nothing Then
                    Dim relation As Single = 0
                    If relations.Contains(CType(station("owner"), String)) Then
                        For Each xnode As xml_node In relations(station("owner"))("relations").Nodes
                            If xnode("faction") = "player" Then
                                relation = ui_GetRelation(CType(xnode("relation"), Single))
                                Exit For
                            End If
                        Next
                    End If
                    If relation < -10 Then Continue For
                End If

                Dim todo As xml_node = Nothing
                If station("calculator.balance") IsNot Nothing AndAlso station("calculator.balance").Nodes IsNot Nothing Then
                    For Each xnode As xml_node In station("calculator.balance").Nodes
                        ' Per-ware totals are keyed by ware id: the first station that reports a
                        ' ware creates the summary node, and later stations add to it.
                        If Not wares.Contains(CType(xnode("id"), String)) Then
                            todo = New xml_node("ware")
                            todo("id") = xnode("id")
                            todo("name") = xnode("name")
                            wares.Add(todo, CStr(todo("id")))
                        End If
                        todo = CType(wares(xnode("id")), xml_node)
                        ' Positive debits count as production and negative credits as consumption,
                        ' each with a station count; for example, debits of 100 and 50 from two
                        ' stations give debit 150 and manufacturers 2. Amount is summed whatever
                        ' its sign.
                        If xnode("debit") > 0 Then
                            todo("debit") += xnode("debit")
                            todo("manufacturers") += 1
                        End If
                        If xnode("credit") < 0 Then
                            todo("credit") += xnode("credit")
                            todo("consumers") += 1
                        End If
                        todo("amount") += xnode("amount")
                    Next
                End If


                ' Trade offers are grouped by ware id in a separate collection from the production
                ' balance, so a ware can appear in one and not the other.
                If station("offers") IsNot Nothing Then
                    If station("offers.buy") IsNot Nothing Then
                        For Each xnode As xml_node In station("offers.buy").Nodes
                            If Not offers.Contains(CType(xnode("id"), String)) Then
                                todo = New xml_node("ware")
                                todo("id") = xnode("id")
                                todo("name") = module_ware.Wares(xnode("id"))("name")
                                offers.Add(todo, CStr(todo("id")))
                            End If
                            todo = CType(offers(xnode("id")), xml_node)
                            ' Buy offers raise both the total offer count and the buyer count, add
                            ' their amounts, and keep the highest price seen; buy prices of 10 and
                            ' 14 leave max_buy_price at 14.
                            todo("offers") += 1
                            todo("buyers") += 1
                            todo("buy") += xnode("amount")
                            ' The first offer sets the price before any comparison, so the max
                            ' compare never runs against an empty value.
                            If todo("max_buy_price") Is Nothing Then todo("max_buy_price") = xnode("price")
                            If xnode("price") > todo("max_buy_price") Then todo("max_buy_price") = xnode("price")
                        Next
                    End If
                    If station("offers.sell") IsNot Nothing Then
                        For Each xnode As xml_node In station("offers.sell").Nodes
                            If Not offers.Contains(CType(xnode("id"), String)) Then
                                todo = New xml_node("ware")
                                todo("id") = xnode("id")
                                todo("name") = module_ware.Wares(xnode("id"))("name")
                                offers.Add(todo, CStr(todo("id")))
                            End If
                            todo = CType(offers(xnode("id")), xml_node)
                            ' Sell offers mirror the buy side but keep the lowest price, so prices
                            ' of 12 and 9 leave min_sell_price at 9.
                            todo("offers") += 1
                            todo("sellers") += 1
                            todo("sell") += xnode("amount")
                            If todo("min_sell_price") Is Nothing Then todo("min_sell_price") = xnode("price")
                            If xnode("price") < todo("min_sell_price") Then todo("min_sell_price") = xnode("price")
                        Next
                    End If
                End If
            Next

            ' The freshly built collections replace the cached child nodes as a whole.
            sector("analyzer.balance").Nodes = wares
            sector("analyzer.offers").Nodes = offers
        End If

        ' Sorting by name runs on every call, including when cached results are reused.
        SortBalance(sector("analyzer.balance").Nodes, uiSortMethods.Name)
        SortBalance(sector("analyzer.offers").Nodes, uiSortMethods.Name)

        ' Only the balance is returned; the offers remain stored under the sector's
        ' analyzer.offers node.
        Return CType(sector("analyzer.balance").Nodes, Collection)

    End Function

    Public Function GetSectorSunlight(sector As xml_node) As Single

        ' Because the function returns Single, Nothing becomes 0 here, so a missing or non-sector
        ' node gives the same result as a sector with no sunlight.
        If sector Is Nothing OrElse Not sector("class") = "sector" Then Return Nothing

        Dim sunlight As Single = 0
        ' A sector's own sunlight wins; otherwise the parent's value is used, and with neither the
        ' result stays 0.
        If sector("properties.area.sunlight") IsNot Nothing Then
            sunlight = CSng(sector("properties.area.sunlight"))
        ElseIf sector("parent") IsNot Nothing Then
            sunlight = CSng(sector("parent")("properties.area.sunlight"))
        End If

        Return sunlight

    End Function

    '!!!!!!!!!!!!!!AREAS!!!!!!!!!!!!!!

    Public Function GetResourceAreaExclamation(area As xml_node) As Collection

        If area Is Nothing Then Return Nothing

        Dim node As ui_draw.ToolTipInfoString
        Dim nodes As New Collection

        Dim tempNodes As New Collection
        Dim tempTodo As xml_node
        ' Regions are merged by ware id, and each ware keeps the largest yield value and the
        ' largest value seen across its regions.
        For Each region As xml_node In area.Nodes
            Dim tempId As String = CStr(region("id"))
            ' The region's yield is turned into an integer through GetRegionYieldValue, so yields
            ' can be compared as numbers when merging duplicates.
            Dim yieldvalue As Integer = GetRegionYieldValue(CStr(region("yield")))
            If tempNodes.Contains(tempId) Then
                If tempNodes(tempId)("yield") < yieldvalue Then
                    tempNodes(tempId)("yield") = yieldvalue
                End If
                If tempNodes(tempId)("value") < region("value") Then
                    tempNodes(tempId)("value") = region("value")
                End If
            Else
                tempTodo = New xml_node("ware")
                tempTodo("id") = tempId
                tempTodo("name") = module_ware.Wares(tempId)("name")
                tempTodo("yield") = yieldvalue
                tempTodo("value") = region("value")
                tempNodes.Add(tempTodo, tempId)
            End If
        Next

        ' Rows are built after sorting by name; each takes its colour from the ware's transport
        ' type and its status text and colour from the merged yield.
        SortBalance(tempNodes, uiSortMethods.Name)
        For Each ware As xml_node In tempNodes
            node = New ui_draw.ToolTipInfoString()
            node.IsGroupCaption = False
            node.Caption = module_translate.Languages.GetText(CStr(ware("name")))
            node.CaptionColor = ui_WareTransportColor(CStr(module_ware.Wares(ware("id"))("transport")))
            node.SignState = uiSTYLES_STATE_ICON.NONE
            SetRegionYieldValueParams(CInt(ware("yield")), node.Status, node.StatusColor)
            nodes.Add(node)
        Next
        ' The group caption is added last but inserted before item 1 of the one-based Collection,
        ' so it ends up as the first entry above the ware rows.
        node = New ui_draw.ToolTipInfoString()
        node.IsGroupCaption = True
        node.Caption = module_translate.Languages.GetText("{1001,9210}:")
        node.SignState = 19
        If nodes.Count = 0 Then nodes.Add(node) Else nodes.Add(node, Before:=1)

        Return nodes

    End Function


    Public Function GetResourceAreasExclamation(areas As Collection) As Collection

        ' Null or empty input returns Nothing rather than a tooltip holding only a header.
        If areas Is Nothing OrElse areas.Count = 0 Then Return Nothing

        Dim node As ui_draw.ToolTipInfoString
        Dim nodes As New Collection

        'retrieve resources (Ore/Silicon/Ice/Gas/Hydrogen) for every area
        Dim todo As xml_node
        Dim resources As New Collection

        For Each area As xml_node In areas
            Dim yid As String = CStr(area("yieldid"))
            ' Areas without a yieldid are skipped.
            If yid Is Nothing Then Continue For
            'initiate values and find resource
            Dim resourceParams = GetRegionYieldParams(yid)
            Dim region As xml_node = resourceParams(0)
            Dim rid As String = CStr(resourceParams(1))
            todo = Nothing
            If resources.Contains(rid) Then
                todo = resources(rid)
            Else
                ' A new resource entry stores the translated name and transport once, and its
                ' rating starts at 0 so the first area always sets it.
                todo = New xml_node("resource")
                todo("id") = rid
                Dim ware = CType(module_ware.Wares(rid), xml_node)
                todo("name") = module_translate.Languages.GetText(CStr(ware("name")))
                todo("transport") = ware("transport")
                todo("rating") = 0
                resources.Add(todo, rid)
            End If
            Dim nodeYield As Integer = area("yield")
            ' An area yield of 0 falls back to the region's default ware yield, which makes its
            ' ratio exactly 1.
            If nodeYield = 0 Then
                nodeYield = CInt(region("ware.yield"))
            End If
            ' The area's yield relative to the default scales the gather-speed rating; for
            ' example, a default of 1000, an area yield of 500 and a rating of 8 give a ratio of
            ' 0.5 and a rating of 4, rounded on conversion to Integer.
            Dim yieldPerPercentage As Single = nodeYield / region("ware.yield")
            Dim ntpTemp As Integer = region("gatherspeed.rating") * yieldPerPercentage
            ' Yields add up across all areas of a resource, while the rating keeps only the
            ' highest value from any single area.
            todo("yield") += nodeYield
            If ntpTemp > todo("rating") Then todo("rating") = ntpTemp
        Next

        SortBalance(resources, uiSortMethods.Name)
        For Each resource As xml_node In resources
            node = New ui_draw.ToolTipInfoString()
            node.IsGroupCaption = False
            node.Caption = CStr(resource("name"))
            node.CaptionColor = ui_WareTransportColor(CStr(resource("transport")))
            node.SignState = uiSTYLES_STATE_ICON.NONE
            ' The format groups digits with spaces, and Trim drops the padding left by unused
            ' placeholders; for example, 12500 becomes "12 500" before the unit text is appended.
            node.Status = Format(resource("yield"), "### ### ### ##0").Trim & " " & module_translate.Languages.GetText("{1001,110}")
            node.StatusColor = Color.Black
            ' The rating is carried in the Tag after a fixed prefix, for example
            ' "resourcearea_with_rating 4", instead of in the visible status.
            node.Tag = "resourcearea_with_rating " & resource("rating")
            nodes.Add(node)
        Next
        ' As in the single-area version, the header is inserted at position 1 so it comes first;
        ' its Tag marks the whole list as a multi-area tooltip.
        node = New ui_draw.ToolTipInfoString()
        node.IsGroupCaption = True
        node.Caption = module_translate.Languages.GetText("{1001,9210}:")
        node.SignState = 19
        node.Tag = "resourceareas"
        If nodes.Count = 0 Then nodes.Add(node) Else nodes.Add(node, Before:=1)

        Return nodes

    End Function

End Module
