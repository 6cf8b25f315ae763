' Builds cached per-sector summaries for a sector analyzer: mining yields from overlapping
' resource regions, station counts per owning faction, and per-ware supply and demand, plus a
' sunlight lookup. Each summary is computed once and stored as child nodes under the sector's own
' "analyzer" node ("mining", "stations", "balance"), so later calls return the stored result
' instead of recomputing. The stations and balance summaries both start from GetSectorStations,
' which fills two collections that are merged before aggregation. GetSectorAnalyzerWare is the
' public entry that reads one ware out of the balance summary, and every returned collection is
' passed through SortBalance by name first.
Imports X4Builder.builder_ui
Imports System.Drawing.Imaging
Imports System.Drawing

Partial Module module_map

#Region "Sector Analyzer"


    ''' <summary>
    ''' Returns the sector's mining summary, keyed by ware id with the highest yield seen for each
    ''' ware. It is only rebuilt when "analyzer.mining" is absent, so a sector whose regions change
    ''' keeps its old result until that node is removed.
    ''' </summary>
    Private Function GetSectorAnalyzerMinings(ByVal sector As xml_node) As Collection
        If sector Is Nothing Then Return Nothing

        'Reset mining_Analyzer
        If sector("analyzer.mining") Is Nothing Then
            ' The analyzer and mining nodes are created on demand so the cache path exists before
            ' it is cleared and filled.
            If sector("analyzer") Is Nothing Then
                sector.Nodes.Add(New xml_node("analyzer"))
            End If
            If sector("analyzer.mining") Is Nothing Then sector("analyzer").Nodes.Add(New xml_node("mining"))
            sector("analyzer.mining").Nodes.Clear()

            ' Holds one node per ware id, using the id as the collection key so repeated wares can
            ' be found and merged.
            Dim jesus_christ As New Collection
            ' Candidate regions come from the parent's region connections, and only those with at
            ' least one resource that SectorIntersectRegion reports as overlapping the sector are
            ' used.
            If sector("parent")("connections.regions") IsNot Nothing Then
                For Each map_region As xml_node In sector("parent")("connections.regions").Nodes
                    If map_region("resources") IsNot Nothing Then
                        If Not map_region("resources").Nodes.Count = 0 Then
                            If SectorIntersectRegion(sector, map_region) Then
                                ' When the sector defines its own resource areas, those entries
                                ' supply the yields, limited to wares the region offers. Otherwise
                                ' the region's resources are used directly.
                                If sector("resourceareas") IsNot Nothing Then
                                    ' Starts as Nothing. Appending to it and trimming gives a
                                    ' space-separated id list, e.g. wares ore and silicon become
                                    ' "ore silicon".
                                    Dim resourceIdsList As String = Nothing
                                    For Each resource As xml_node In map_region("resources").Nodes
                                        resourceIdsList &= " " & resource("ware")
                                    Next
                                    resourceIdsList = resourceIdsList.Trim()
                                    For Each resourceAreaNode As xml_node In sector("resourceareas").Nodes
                                        For Each resourceAreaResource As xml_node In resourceAreaNode.Nodes
                                            Dim resourceId As String = resourceAreaResource("id")
                                            ' A substring test on the joined list, so an id counts
                                            ' as offered when its text appears anywhere in that
                                            ' list.
                                            If resourceIdsList.Contains(resourceId) Then
                                                Dim distanceTake As Integer = GetRegionYieldValue(resourceAreaResource("yield"))
                                                ' The first sighting adds a new entry. Later
                                                ' sightings only raise the yield, e.g. mapped yields
                                                ' 3 then 5 leave 5, and 5 then 3 also leave 5.
                                                If Not jesus_christ.Contains(resourceId) Then
                                                    Dim e As New xml_node("resource")
                                                    e("id") = resourceId
                                                    e("name") = Wares(resourceId)("name")
                                                    e("yield") = distanceTake
                                                    jesus_christ.Add(e, resourceId)
                                                Else
                                                    Dim existingResource As xml_node = jesus_christ(resourceId)
                                                    If distanceTake > existingResource("yield") Then existingResource("yield") = distanceTake
                                                End If
                                            End If
                                        Next
                                    Next
                                Else
                                    ' Fallback branch with the same keep-the-maximum rule, but
                                    ' these entries are named "ware" instead of "resource".
                                    For Each resource As xml_node In map_region("resources").Nodes
                                        Dim wareId As String = resource("ware")
                                        Dim yieldValue As Integer = GetRegionYieldValue(resource("yield"))
                                        If jesus_christ.Contains(wareId) Then
                                            If jesus_christ(wareId)("yield") < yieldValue Then jesus_christ(wareId)("yield") = yieldValue
                                        Else
                                            Dim e As New xml_node("ware")
                                            e("id") = wareId
                                            e("name") = Wares(wareId)("name")
                                            e("yield") = yieldValue
                                            jesus_christ.Add(e, wareId)

                                        End If
                                    Next
                                End If

                            End If
                        End If
                    End If
                Next
            End If

            ' The collection built above replaces the cache node's children.
            sector("analyzer.mining").Nodes = jesus_christ

        End If

        ' Sorting runs on every call, including calls served from the cache.
        SortBalance(sector("analyzer.mining").Nodes, ui_draw.uiSortMethods.Name)
        Return sector("analyzer.mining").Nodes
    End Function
    ''' <summary>
    ''' Returns the balance entry for one ware id, or Nothing when the sector or id is Nothing or no
    ''' station in the sector trades or balances that ware.
    ''' </summary>
    Public Function GetSectorAnalyzerWare(ByVal sector As xml_node, ByVal analizedWareId As String, ByVal checkRelation As Boolean, ByVal relations As Collection) As xml_node
        If sector Is Nothing Or analizedWareId Is Nothing Then Return Nothing
        Dim retnode As xml_node = Nothing

        ' Can rebuild the sector's balance cache as a side effect when the relation flag differs
        ' from the cached one.
        Dim balances As Collection = GetSectorAnalyzerBalance(sector, checkRelation, relations)
        If balances IsNot Nothing Then
            If balances.Contains(analizedWareId) Then
                retnode = balances(analizedWareId)
            End If
        End If
        Return retnode
    End Function
    ''' <summary>
    ''' Returns per-owner station counts for the sector. The counts are cached once without regard
    ''' to relations, and the relation filter is applied afresh on each call to that cached data.
    ''' </summary>
    Private Function GetSectorAnalyzerStation(ByVal sector As xml_node, ByVal checkRelation As Boolean, ByVal relations As Collection) As xml_node
        If sector Is Nothing Then Return Nothing

        'Reset stations_Analyzer
        If sector("analyzer.stations") Is Nothing Then
            If sector("analyzer") Is Nothing Then sector.Nodes.Add(New xml_node("analyzer"))
            If sector("analyzer.stations") Is Nothing Then sector("analyzer").Nodes.Add(New xml_node("stations"))
            ' With no stations, the empty, unsorted stations node is returned. It stays cached, so
            ' later calls reach the filtering step.
            sector("analyzer.stations").Nodes.Clear()

            Dim stationsNotRelationFiltred As New Collection
            Dim stationsFactions As New Collection
            ' GetSectorStations fills both collections and returns the total, which is stored as
            ' "analyzer.stations.count" further down.
            Dim totalStationsCount As Long = GetSectorStations(sector, stationsNotRelationFiltred, stationsFactions, checkRelation, relations)

            If totalStationsCount = 0 Then
                Return sector("analyzer.stations")
            End If


            ' The second collection is appended to the first so one loop counts every station.
            For Each Station As xml_node In stationsFactions
                stationsNotRelationFiltred.Add(Station)
            Next

            Dim jesus_christ As New Collection
            Dim factionNode As xml_node = Nothing
            For Each Station As xml_node In stationsNotRelationFiltred
                Dim stationOwnerId As String = Station("owner")
                ' Stations without an owner, or whose owner is not a known faction, are grouped
                ' under the single "ownerless" key.
                If stationOwnerId Is Nothing OrElse Not Factions.Contains(stationOwnerId) Then stationOwnerId = "ownerless"
                If Not jesus_christ.Contains(stationOwnerId) Then
                    Dim sourceFaction As xml_node
                    ' The ownerless group gets a made-up faction node with a fixed name and an RGB
                    ' colour of 151,151,151, because it has no entry in Factions to copy from.
                    If Not Factions.Contains(stationOwnerId) Then
                        sourceFaction = New xml_node("faction")
                        sourceFaction("name") = "{1001,9002}"
                        sourceFaction.Nodes.Add(New xml_node("color"))
                        sourceFaction("color.r") = 151
                        sourceFaction("color.g") = 151
                        sourceFaction("color.b") = 151
                    Else
                        sourceFaction = Factions(stationOwnerId)
                    End If
                    factionNode = New xml_node("faction")
                    factionNode("id") = stationOwnerId
                    factionNode("name") = sourceFaction("name")
                    Dim colory As Color = Color.FromArgb(sourceFaction("color.r"), sourceFaction("color.g"), sourceFaction("color.b"))
                    ' The player's group always uses Color.Green, overriding the faction's stored
                    ' colour.
                    If stationOwnerId = "player" Then colory = Color.Green
                    factionNode("color") = colory
                    jesus_christ.Add(factionNode, stationOwnerId)
                End If
                ' Re-fetches the group so the count is incremented for both new and existing
                ' owners. Two player stations give "amount" 2.
                factionNode = jesus_christ(stationOwnerId)
                factionNode("amount") += 1

            Next

            sector("analyzer.stations").Nodes = jesus_christ
            sector("analyzer.stations.count") = totalStationsCount
        End If

        Dim truestations As xml_node = Nothing
        ' Both a true flag and a non-Nothing relations collection are needed for filtering.
        ' Otherwise the cached node itself is returned and sorted in place.
        If checkRelation And relations IsNot Nothing Then
            truestations = New xml_node("stations")
            For Each station As xml_node In sector("analyzer.stations").Nodes
                Dim stationOwnerId As String = station("id")
                Dim stationRelation As Single = 0
                ' Factions missing from relations, or with no "player" entry, keep relation 0 and
                ' so pass the filter.
                If relations.Contains(stationOwnerId) Then
                    For Each relationFaction As xml_node In relations(stationOwnerId)("relations").Nodes
                        If relationFaction("faction") = "player" Then
                            stationRelation = ui_GetRelation(relationFaction("relation"))
                            Exit For
                        End If
                    Next
                End If
                ' Keeps a faction unless its relation to the player, as returned by
                ' ui_GetRelation, is below -10. A value of exactly -10 is kept.
                If Not stationRelation < -10 Then truestations.Nodes.Add(station, stationOwnerId)
            Next
        Else
            truestations = sector("analyzer.stations")
        End If
        SortBalance(truestations.Nodes, ui_draw.uiSortMethods.Name)
        Return truestations
    End Function
    ''' <summary>
    ''' Returns per-ware totals across the sector's stations. The cache is keyed by the
    ''' checkRelation flag, so switching the flag forces a rebuild, while a change in the relations
    ''' collection alone does not.
    ''' </summary>
    Private Function GetSectorAnalyzerBalance(ByVal sector As xml_node, ByVal checkRelation As Boolean, ByVal relations As Collection) As Collection
        If sector Is Nothing Then Return Nothing

        'Reset stationBalance_Analyzer
        If sector("analyzer.balance") Is Nothing OrElse Not sector("analyzer.balance.checkRelation") = checkRelation Then
            If sector("analyzer") Is Nothing Then sector.Nodes.Add(New xml_node("analyzer"))
            If sector("analyzer.balance") Is Nothing Then sector("analyzer").Nodes.Add(New xml_node("balance"))
            ' The flag is stored before aggregation, so an early return for a stationless sector
            ' still caches an empty result for that flag.
            sector("analyzer.balance.checkRelation") = checkRelation
            sector("analyzer.balance").Nodes.Clear()

            Dim stationsNotRelationFiltred As New Collection
            Dim stationsFactions As New Collection

            If GetSectorStations(sector, stationsNotRelationFiltred, stationsFactions, checkRelation, relations) = 0 Then
                Return sector("analyzer.balance").Nodes
            End If


            For Each Station As xml_node In stationsFactions
                stationsNotRelationFiltred.Add(Station)
            Next

            Dim jesus_christ As New Collection
            For Each station As xml_node In stationsNotRelationFiltred
                ' Stations with neither a calculated balance nor offers contribute nothing.
                If station("calculator.balance") Is Nothing And station("offers") Is Nothing Then Continue For
                ' Same player-relation rule as the stations summary, applied per station owner.
                ' Ownerless stations are never filtered out.
                If checkRelation And relations IsNot Nothing Then
                    If station("owner") IsNot Nothing Then
                        Dim itemFactionRelation As Single = 0
                        If relations.Contains(station("owner")) Then
                            For Each relationFaction As xml_node In relations(station("owner"))("relations").Nodes
                                If relationFaction("faction") = "player" Then
                                    itemFactionRelation = ui_GetRelation(relationFaction("relation"))
                                    Exit For
                                End If
                            Next
                        End If
                        If itemFactionRelation < -10 Then
                            Continue For
                        End If
                    End If
                End If
                ' Shared by the balance and offer loops to point at the current ware's aggregate
                ' node.
                Dim station_balance_ware As xml_node = Nothing
                If station("calculator.balance") IsNot Nothing AndAlso station("calculator.balance").Nodes IsNot Nothing Then
                    For Each lala As xml_node In station("calculator.balance").Nodes
                        If Not jesus_christ.Contains(lala("id")) Then
                            station_balance_ware = New xml_node("ware")
                            station_balance_ware("id") = lala("id")
                            station_balance_ware("name") = lala("name")
                            jesus_christ.Add(station_balance_ware, station_balance_ware("id"))
                        End If
                        station_balance_ware = jesus_christ(lala("id"))

                        ' Only positive debits count as production and only negative credits count
                        ' as consumption. Two stations each with debit 10 for a ware give debit 20
                        ' and manufacturers 2, while "amount" is summed unconditionally.
                        If lala("debit") > 0 Then
                            station_balance_ware("debit") += lala("debit")
                            station_balance_ware("manufacturers") += 1
                        End If

                        If lala("credit") < 0 Then
                            station_balance_ware("credit") += lala("credit")
                            station_balance_ware("consumers") += 1
                        End If
                        station_balance_ware("amount") += lala("amount")
                    Next
                End If
                ' Stations without offers stop here, after their calculator balance has been
                ' added.
                If station("offers") Is Nothing Then Continue For
                If station("offers.buy") IsNot Nothing Then
                    For Each offer_node As xml_node In station("offers.buy").Nodes
                        If Not jesus_christ.Contains(offer_node("id")) Then
                            station_balance_ware = New xml_node("ware")
                            station_balance_ware("id") = offer_node("id")
                            ' Wares first seen through an offer take their display name from the
                            ' Wares table, whereas balance entries copy the name from the station
                            ' data.
                            station_balance_ware("name") = Wares(offer_node("id"))("name")
                            jesus_christ.Add(station_balance_ware, station_balance_ware("id"))
                        End If
                        station_balance_ware = jesus_christ(offer_node("id"))
                        station_balance_ware("offers") += 1
                        ' Buy and sell offers both raise "offers", so for any ware it equals
                        ' buyers plus sellers. The offered amounts accumulate separately in "buy"
                        ' and "sell".
                        station_balance_ware("buyers") += 1
                        station_balance_ware("buy") += offer_node("amount")
                    Next
                End If
                If station("offers.sell") IsNot Nothing Then
                    For Each offer_node As xml_node In station("offers.sell").Nodes
                        If Not jesus_christ.Contains(offer_node("id")) Then
                            station_balance_ware = New xml_node("ware")
                            station_balance_ware("id") = offer_node("id")
                            station_balance_ware("name") = Wares(offer_node("id"))("name")
                            jesus_christ.Add(station_balance_ware, station_balance_ware("id"))
                        End If
                        station_balance_ware = jesus_christ(offer_node("id"))
                        station_balance_ware("offers") += 1
                        station_balance_ware("sellers") += 1
                        station_balance_ware("sell") += offer_node("amount")
                    Next
                End If
            Next


            sector("analyzer.balance").Nodes = jesus_christ
        End If
        SortBalance(sector("analyzer.balance").Nodes, ui_draw.uiSortMethods.Name)
        Return sector("analyzer.balance").Nodes
    End Function
    ''' <summary>
    ''' Returns 0 for anything that is not a sector node. A sector without its own sunlight value
    ''' inherits its parent's, and it stays 0 when there is neither a value nor a parent.
    ''' </summary>
    Function GetSectorSunlight(ByVal sector As xml_node) As Single
        If sector Is Nothing OrElse Not sector("class") = "sector" Then Return 0
        Dim sectorSunLight As Single = 0
        If sector("properties.area.sunlight") IsNot Nothing Then
            sectorSunLight = sector("properties.area.sunlight")
        Else
            If sector("parent") IsNot Nothing Then
                sectorSunLight = sector("parent")("properties.area.sunlight")
            End If
        End If
        Return sectorSunLight
    End Function

#End Region


End Module
