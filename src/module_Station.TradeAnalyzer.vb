' Builds per-station summaries of traded wares, storage, offers, build storage and subordinate
' ships, and caches each one under the station's "analyzer" child node. Every function creates
' "analyzer" when absent and fills its own sub-node only when that sub-node is missing, so later
' calls return the cached result without rebuilding it. The storages summary is the exception: it
' is rebuilt whenever the requested withDisabledModules flag differs from the cached one. The
' build-storage and subordinate-ship summaries resolve ids through the complex's
' "universe.analyzer.targets" collection, and the subordinate-ship summary recurses through each
' resolved ship.
Partial Module module_Station
    Public Function Analyzer_Station_Tradewares(station As xml_node) As Collection
        ' Only station nodes with a "trade.wares" list get a summary; any other input returns
        ' Nothing before the analyzer node is touched.
        If station Is Nothing OrElse (Not station("class") = "station") OrElse station("trade.wares") Is Nothing Then Return Nothing

        If station("analyzer.tradewares") Is Nothing Then
            If station("analyzer") Is Nothing Then station.Nodes.Add(New xml_node("analyzer"))
            If station("analyzer.tradewares") Is Nothing Then station("analyzer").Nodes.Add(New xml_node("tradewares"))
            station("analyzer.tradewares").Nodes.Clear()

            Dim tradewares As Collection = station("analyzer.tradewares").Nodes

            Dim ware As xml_node = Nothing
            ' "trade.wares" is split on single spaces, and each id is used as the collection key,
            ' so a ware id that repeats in the list yields a single entry.
            For Each w_id As String In CType(station("trade.wares").Split(" "), String())
                If Not tradewares.Contains(w_id) Then
                    ware = New xml_node("ware")
                    ware("id") = w_id
                    ware("name") = Wares(w_id)("name")

                    ' Both strings are padded with spaces so only whole tokens match: for id "ab",
                    ' the list "xab y" becomes " xab y ", which does not contain " ab ", so the
                    ' ware is not marked as bought.
                    If station("trade.buy.wares") IsNot Nothing AndAlso (" " & station("trade.buy.wares") & " ").Contains(" " & w_id & " ") Then ware("buy") = True
                    If station("trade.sell.wares") IsNot Nothing AndAlso (" " & station("trade.sell.wares") & " ").Contains(" " & w_id & " ") Then ware("sell") = True

                    tradewares.Add(ware, w_id)
                End If
            Next

            ' The list is sorted by name once, before it is cached, so cached lookups return it
            ' already ordered.
            Call SortBalance(station("analyzer.tradewares").Nodes, ui_draw.uiSortMethods.Name)
        End If

        Return station("analyzer.tradewares").Nodes
    End Function

    Public Function Analyzer_Station_Storages(
        station As xml_node,
        Optional withDisabledModules As Boolean = False
    ) As xml_node

        ' A station without storages, judged with the same withDisabledModules flag, gets Nothing
        ' rather than an empty summary.
        If station Is Nothing OrElse Not station("class") = "station" Or Not StationHasStorages(station, withDisabledModules) Then Return Nothing

        ' The flag is stored beside the cached node, so switching between including and excluding
        ' disabled modules forces a rebuild instead of returning stale cargo.
        If station("analyzer.storages") Is Nothing OrElse Not station("analyzer.storages.withDisabledModules") = withDisabledModules Then
            If station("analyzer") Is Nothing Then station.Nodes.Add(New xml_node("analyzer"))
            ' Any old "storages" node is removed before the new one is added, so the path
            ' "analyzer.storages" resolves to the fresh node.
            station("analyzer").RemoveSubNodes("storages")

            Dim storages As xml_node = GetStationCargos(station, withDisabledModules)
            ' The cargo node is renamed to "storages" so that the "analyzer.storages" path finds
            ' it, and an empty node stands in when the station has no cargo.
            If storages Is Nothing Then storages = New xml_node("storages") Else storages.Name = "storages"

            station("analyzer").Nodes.Add(storages)

            station("analyzer.storages.withDisabledModules") = withDisabledModules
        End If

        Return station("analyzer.storages")
    End Function

    Public Function Analyzer_Station_Offers(station As xml_node) As Collection
        ' The inner check for "offers" always passes once this guard has run; sell and buy offers
        ' are handled separately, and a side is skipped when it has no child nodes.
        If station Is Nothing OrElse (Not station("class") = "station") OrElse station("offers") Is Nothing Then Return Nothing

        If station("analyzer.offers") Is Nothing Then
            If station("analyzer") Is Nothing Then station.Nodes.Add(New xml_node("analyzer"))
            If station("analyzer.offers") Is Nothing Then station("analyzer").Nodes.Add(New xml_node("offers"))

            Dim offers As Collection = station("analyzer.offers").Nodes, offersSell As Collection, offersBuy As Collection, ware As xml_node = Nothing

            If station("offers") IsNot Nothing Then
                If Not station("offers.sell") Is Nothing AndAlso Not station("offers.sell").Nodes.Count = 0 Then
                    If Not offers.Contains("sell") Then offers.Add(New xml_node("sell"), "sell")
                    offersSell = offers("sell").Nodes

                    For Each o As xml_node In station("offers.sell").Nodes
                        Dim id As String = o("id")

                        ' Entries are keyed by ware id, so several offers for the same ware merge
                        ' into one entry.
                        If Not offersSell.Contains(id) Then
                            ware = New xml_node("ware")
                            ware("id") = id
                            ware("name") = Wares(id)("name")

                            offersSell.Add(ware, id)
                        End If

                        ware = offersSell(id)
                        ' Amounts from all offers with the same id are summed, while price and
                        ' discount are overwritten, so the last offer's price is the one kept.
                        ware("amount") += o("amount")

                        If True Then
                            ' The raw price is divided by 100, so a stored 1250 becomes 12.5, and
                            ' GetDiscount is called with that scaled value.
                            Dim price As String = o("price") / 100
                            Dim discount As Single = GetDiscount(id, price)

                            ware("price") = price
                            ware("discount") = discount
                        End If
                    Next

                    Call SortBalance(offers("sell").Nodes, ui_draw.uiSortMethods.Name)
                End If

                If Not station("offers.buy") Is Nothing AndAlso Not station("offers.buy").Nodes.Count = 0 Then
                    If Not offers.Contains("buy") Then offers.Add(New xml_node("buy"), "buy")
                    offersBuy = offers("buy").Nodes

                    For Each o As xml_node In station("offers.buy").Nodes
                        Dim id As String = o("id")

                        If Not offersBuy.Contains(id) Then
                            ware = New xml_node("ware")
                            ware("id") = id
                            ware("name") = Wares(id)("name")

                            offersBuy.Add(ware, id)
                        End If

                        ' The buy side mirrors the sell side: one entry per ware id, summed
                        ' amounts, and the price and discount of the last offer.
                        ware = offersBuy(id)
                        ware("amount") += o("amount")

                        If True Then
                            Dim price As String = o("price") / 100
                            Dim discount As Single = GetDiscount(id, price)

                            ware("price") = price
                            ware("discount") = discount
                        End If
                    Next

                    Call SortBalance(offers("buy").Nodes, ui_draw.uiSortMethods.Name)
                End If
            End If
        End If

        Return station("analyzer.offers").Nodes
    End Function

    Public Function Analyzer_Station_Buildstorage(station As xml_node, complex As xml_node) As xml_node
        If station Is Nothing OrElse (Not station("class") = "station") OrElse station("buildstorage") Is Nothing Then Return Nothing

        If station("analyzer.buildstorage") Is Nothing Then
            If station("analyzer") Is Nothing Then station.Nodes.Add(New xml_node("analyzer"))

            If station("analyzer.buildstorage") Is Nothing Then station("analyzer").Nodes.Add(New xml_node("buildstorage"))

            Dim info As xml_node = station("analyzer.buildstorage")
            Dim targets As Collection = Nothing

            If complex IsNot Nothing AndAlso complex("universe.analyzer.targets") IsNot Nothing Then
                targets = complex("universe.analyzer.targets").Nodes
            End If

            ' Details are filled in only for stations connected to space when the complex provides
            ' a targets collection; otherwise the empty "buildstorage" node is cached and
            ' returned.
            If station("connection") = "space" And Not targets Is Nothing Then
                Call GetObjectGalaxy(station)

                Dim buildStorageId As String = station("buildstorage.id"), buildStorage As xml_node = Nothing

                ' The build storage is found by its id in the targets collection; an unknown id
                ' leaves the summary empty.
                If targets.Contains(buildStorageId) Then buildStorage = targets(buildStorageId)

                If buildStorage IsNot Nothing Then
                    Dim money As Long = Val(buildStorage("account.amount"))
                    info("account") = money

                    Dim macro As xml_node = GetMacro(buildStorage("macro"))
                    If macro IsNot Nothing Then info("name") = macro("properties.identification.name")

                    Dim connS As xml_node = Nothing
                    If macro IsNot Nothing AndAlso macro("connections") IsNot Nothing Then
                        ' Exit For leaves only the inner loop, so the outer loop goes on, and a
                        ' later connection group holding a storage macro replaces connS; the first
                        ' storage reference within the last such group wins.
                        For Each c As xml_node In macro("connections").Nodes
                            For Each cc As xml_node In c.Nodes
                                If cc("ref") IsNot Nothing Then
                                    Dim cRef As xml_node = GetMacro(cc("ref"))
                                    If cRef IsNot Nothing AndAlso cRef("class") = "storage" Then
                                        connS = cRef
                                        Exit For
                                    End If
                                End If
                            Next
                        Next
                    End If

                    If connS IsNot Nothing Then
                        info("capacity") = connS("properties.cargo.max")
                        info("transport") = connS("properties.cargo.tags")

                        Dim filled As Long = 0

                        If buildStorage("connections.storage.wares") IsNot Nothing Then
                            For Each ware As xml_node In buildStorage("connections.storage.wares").Nodes
                                Dim amount As Integer = ware("amount")
                                ' An amount of 0 is counted as 1, so every listed ware adds at
                                ' least its unit volume to "filled".
                                If amount = 0 Then amount = 1
                                Dim id As String = ware("id")

                                Dim w0 As xml_node = Wares(id)

                                Dim w As New xml_node("ware")
                                w("id") = id
                                w("name") = w0("name")
                                w("amount") = amount
                                info.Nodes.Add(w)

                                ' Filled volume is amount times the ware's unit volume, summed
                                ' over all wares: 10 units of volume 5 add 50.
                                filled += amount * w0("volume")
                            Next
                        End If

                        info("filled") = filled
                    End If
                End If
            End If
        End If

        Return station("analyzer.buildstorage")
    End Function

    Public Function Analyzer_Subordinates_Ships(component As xml_node, complex As xml_node) As xml_node
        If component Is Nothing OrElse component("subordinates") Is Nothing Then
            Return Nothing
        ElseIf Not component("class") = "station" And Not component("class").Contains("ship_") Then
            Return Nothing
        End If

        If component("analyzer.subordinates") Is Nothing Then
            If component("analyzer") Is Nothing Then component.Nodes.Add(New xml_node("analyzer"))
            If component("analyzer.subordinates") Is Nothing Then component("analyzer").Nodes.Add(New xml_node("subordinates"))

            Dim subordinates As xml_node = component("analyzer.subordinates")
            Dim amount As Integer = 0, targets As Collection = Nothing

            If complex IsNot Nothing AndAlso complex("universe.analyzer.targets") IsNot Nothing Then targets = complex("universe.analyzer.targets").Nodes

            If targets IsNot Nothing Then
                For Each s0 As xml_node In component("subordinates").Nodes
                    ' Groups with no children are skipped entirely and are not added to the
                    ' summary.
                    If s0.Nodes.Count = 0 Then Continue For

                    ' The group is deep-cloned to keep its attributes, then its children are
                    ' cleared so they can be replaced with resolved "subordinated" entries.
                    Dim s As xml_node = s0.Clone(True, True)
                    s.Nodes.Clear()

                    For Each sKey As xml_node In s0.Nodes
                        Dim key As String = sKey("id")
                        Dim ship As xml_node = Nothing
                        ' Ids missing from targets are skipped silently and do not count toward
                        ' amount.
                        If targets.Contains(key) Then ship = targets(key)
                        If ship Is Nothing Then Continue For

                        ' Recursion builds the ship's own subordinate tree and caches it on that
                        ' ship, so a ship reached twice is analysed only once.
                        Dim analyzer As xml_node = Analyzer_Subordinates_Ships(ship, complex)
                        Dim nN As Object() = GetShipNameParams(ship, True)

                        Dim subord As New xml_node("subordinated")
                        subord("class") = ship("class")
                        subord("name") = nN(0)
                        subord("nameColor") = nN(2)
                        subord("code") = ship("code")
                        subord("id") = ship("id")

                        ' The ship node itself is stored on the entry, so consumers can reach the
                        ' full ship data from the summary.
                        subord("ship") = ship

                        If analyzer IsNot Nothing Then subord.Nodes.Add(analyzer)

                        s.Nodes.Add(subord, key)

                        ' amount counts only direct subordinates resolved across all groups;
                        ' nested subordinates are counted on their own summaries.
                        amount += 1
                    Next

                    subordinates.Nodes.Add(s)
                Next
            End If

            ' amount is written even when targets is missing, so in that case the cached summary
            ' reports 0.
            subordinates("amount") = amount
        End If

        Return component("analyzer.subordinates")
    End Function
End Module
