Option Explicit On
Option Infer Off

Partial Module module_map


    '#######################################################################################
    'map related functions and subs

    ''' <summary>
    ''' Builds and caches one galaxy-wide list of stations, merged by id over every sector of the
    ''' non-hidden clusters, then returns either that cached node or, when checkRelation is set and
    ''' relations is given, a new "stations" node holding only entries whose player relation is not
    ''' below -10.
    ''' </summary>
    Private Function GetGalaxyAnalyzerStations(galaxy As xml_node, checkRelation As Boolean, relations As Collection) As xml_node


        If galaxy Is Nothing Then Return Nothing
        ' The merged list is built only when "analyzer.stations" is absent, so later calls reuse
        ' it whatever checkRelation is; the relation filter below is applied afresh on every call.
        If galaxy("analyzer.stations") Is Nothing Then
            If galaxy("analyzer") Is Nothing Then galaxy.Nodes.Add(New xml_node("analyzer"))
            If galaxy("analyzer.stations") Is Nothing Then galaxy("analyzer").Nodes.Add(New xml_node("stations"))
            ' Missing "analyzer" and "stations" nodes are created first so the assignments after
            ' the loops always have a target.
            galaxy("analyzer.stations").Nodes.Clear()

            Dim sum, sectorCount As Integer
            sum = 0
            sectorCount = 0


            Dim col As New Collection

            Dim analyzer As xml_node = Nothing
            If galaxy("connections.clusters") IsNot Nothing Then
                For Each cluster As xml_node In galaxy("connections.clusters").Nodes
                    ' Hidden clusters are skipped entirely, so neither their sectors nor their
                    ' stations reach any total.
                    If cluster("hidden") Then Continue For
                    If cluster("connections.sectors") IsNot Nothing Then
                        For Each sector As xml_node In cluster("connections.sectors").Nodes
                            ' Counts every sector of a visible cluster, stored as
                            ' "analyzer.sectors".
                            sectorCount += 1

                            analyzer = GetSectorAnalyzerStation(sector, False, Nothing)

                            For Each child As xml_node In analyzer.Nodes
                                Dim id As String = CStr(child("id"))
                                ' The first entry for an id is cloned so that adding later amounts
                                ' does not change the sector's own node.
                                If Not col.Contains(id) Then
                                    col.Add(child.Clone(True, True), id)
                                Else
                                    ' Same id in several sectors adds up, e.g. 3 in one sector and
                                    ' 2 in another gives 5.
                                    col(id)("amount") += child("amount")
                                End If
                                ' Grand total of all amounts, later stored as
                                ' "analyzer.stations.count".
                                sum += child("amount")
                            Next

                        Next
                    End If
                Next
            End If

            ' The collection is keyed by id, which lets the filter below and other callers look
            ' entries up directly.
            galaxy("analyzer.stations").Nodes = col
            galaxy("analyzer.stations.count") = sum
            galaxy("analyzer.sectors") = sectorCount

        End If

        Dim result As xml_node = Nothing
        If checkRelation And relations IsNot Nothing Then
            result = New xml_node("stations")
            For Each child As xml_node In galaxy("analyzer.stations").Nodes
                Dim id As String = CStr(child("id"))
                ' An id with no relations entry, or none for the faction "player", keeps relation
                ' 0 and therefore stays in the result.
                Dim relation As Single = 0
                If relations.Contains(id) Then
                    For Each child2 As xml_node In relations(id)("relations").Nodes
                        If child2("faction") = "player" Then
                            relation = ui_GetRelation(child2("relation"))
                            Exit For
                        End If
                    Next
                End If

                ' The cut is strict: -10 is kept, -10.5 or -11 is dropped.
                If Not relation < -10 Then
                    result.Nodes.Add(child, id)
                    ' The filtered node's "count" holds the amount of the kept entries only.
                    result("count") += child("amount")
                End If
            Next
        Else
            result = galaxy("analyzer.stations")
        End If


        ' Sorting runs on every call, on the cached node as well as on a filtered one.
        SortBalance(result.Nodes, uiSortMethods.Name)

        Return result
    End Function


    ''' <summary>
    ''' Merges the mining entries of all sectors in visible clusters into a cached collection keyed
    ''' by id and returns it sorted by name.
    ''' </summary>
    Public Function GetGalaxyAnalyzerMining(galaxy As xml_node) As Collection

        If galaxy Is Nothing Then Return Nothing
        If galaxy("analyzer.mining") Is Nothing Then
            If galaxy("analyzer") Is Nothing Then galaxy.Nodes.Add(New xml_node("analyzer"))
            If galaxy("analyzer.mining") Is Nothing Then galaxy("analyzer").Nodes.Add(New xml_node("mining"))
            galaxy("analyzer.mining").Nodes.Clear()

            Dim col As New Collection

            Dim analyzer As Collection

            If galaxy("connections.clusters") IsNot Nothing Then
                For Each cluster As xml_node In galaxy("connections.clusters").Nodes
                    If cluster("hidden") Then Continue For
                    If cluster("connections.sectors") IsNot Nothing Then
                        For Each sector As xml_node In cluster("connections.sectors").Nodes
                            analyzer = GetSectorAnalyzerMinings(sector)
                            ' Sectors that return no mining collection are skipped.
                            If analyzer Is Nothing Then Continue For
                            For Each child As xml_node In analyzer
                                Dim id As String = CStr(child("id"))
                                If Not col.Contains(id) Then
                                    col.Add(child.Clone(True, True), id)
                                Else
                                    ' Yields are not added up: the highest one wins, e.g. 5 in one
                                    ' sector and 8 in another leaves 8.
                                    If col(id)("yield") < child("yield") Then col(id)("yield") = child("yield")
                                End If
                            Next
                        Next
                    End If
                Next
            End If
            galaxy("analyzer.mining").Nodes = col
        End If
        ' The cache is sorted again on each call, including when it was already built.
        SortBalance(galaxy("analyzer.mining").Nodes, uiSortMethods.Name)
        Return galaxy("analyzer.mining").Nodes
    End Function


    ''' <summary>
    ''' Returns the galaxy balance entry whose id equals analizedWareId, or Nothing when the galaxy
    ''' is Nothing or the ware is not in the balance.
    ''' </summary>
    Private Function GetGalaxyAnalyzerWare(galaxy As xml_node, analizedWareId As String, checkRelation As Boolean, relations As Collection) As xml_node
        If galaxy Is Nothing Then Return Nothing
        Dim result As xml_node = Nothing
        Dim col As Collection = GetGalaxyAnalyzerBalance(galaxy, checkRelation, relations)
        If col Is Nothing Then Return Nothing
        If col.Contains(analizedWareId) Then result = col(analizedWareId)
        Return result
    End Function
#Disable Warning BC42105 ' Die Funktion gibt nicht für alle Codepfade einen Wert zurück.
#Disable Warning BC42106 ' Die Funktion gibt nicht für alle Codepfade einen Wert zurück.
    ''' <summary>
    ''' Builds, caches and returns the galaxy-wide ware balance keyed by ware id, and fills
    ''' "analyzer.offers" with the merged trade offers during the same pass.
    ''' </summary>
    Private Function GetGalaxyAnalyzerBalance(galaxy As xml_node, checkRelation As Boolean, relations As Collection) As Collection
        ' Exit Function here yields Nothing, the default for the Collection return type.
        If galaxy Is Nothing Then Exit Function
        ' The cache is rebuilt when it is absent or was built with the other checkRelation value,
        ' e.g. a call with True after one with False; only that flag is stored, so the contents of
        ' relations are not compared.
        If galaxy("analyzer.balance") Is Nothing OrElse Not galaxy("analyzer.balance.checkRelation") = checkRelation Then
            If galaxy("analyzer") Is Nothing Then galaxy.Nodes.Add(New xml_node("analyzer"))
            If galaxy("analyzer.balance") Is Nothing Then galaxy("analyzer").Nodes.Add(New xml_node("balance"))
            ' The flag is recorded before building so the next call can tell whether the cached
            ' balance matches.
            galaxy("analyzer.balance.checkRelation") = checkRelation
            galaxy("analyzer.balance").Nodes.Clear()


            ' Offers are cleared only together with a balance rebuild, so both caches always come
            ' from the same pass.
            If galaxy("analyzer.offers") Is Nothing Then galaxy("analyzer").Nodes.Add(New xml_node("offers"))
            galaxy("analyzer.offers").Nodes.Clear()

            Dim col As New Collection
            Dim col2 As New Collection

            Dim bal, off As Collection
            If galaxy("connections.clusters") IsNot Nothing Then
                For Each cluster As xml_node In galaxy("connections.clusters").Nodes
                    If cluster("hidden") Then Continue For
                    If cluster("connections.sectors") IsNot Nothing Then
                        For Each sector As xml_node In cluster("connections.sectors").Nodes
                            bal = GetSectorAnalyzerBalance(sector, checkRelation, relations)
                            ' Balance entries for the same ware add their manufacturers, debit,
                            ' consumers, credit and amount.
                            For Each child As xml_node In bal
                                If Not col.Contains(CStr(child("id"))) Then
                                    col.Add(child.Clone(True, True), CStr(child("id")))
                                Else
                                    col(child("id"))("manufacturers") += child("manufacturers")
                                    col(child("id"))("debit") += child("debit")
                                    col(child("id"))("consumers") += child("consumers")
                                    col(child("id"))("credit") += child("credit")
                                    col(child("id"))("amount") += child("amount")
                                End If
                            Next
                            ' Offers are read from each sector's "analyzer.offers" node.
                            off = sector("analyzer.offers").Nodes
                            For Each child As xml_node In off
                                If Not col2.Contains(CStr(child("id"))) Then
                                    col2.Add(child.Clone(True, True), CStr(child("id")))
                                Else
                                    Dim offer As xml_node = col2(child("id"))
                                    offer("offers") += child("offers")
                                    offer("sell") += child("sell")
                                    offer("sellers") += child("sellers")
                                    ' A sector's price counts only when it has sellers and a
                                    ' price, and the lowest sell price is kept, e.g. 100 then 90
                                    ' leaves 90; a missing price is taken over first so the
                                    ' comparison has a value.
                                    If child("sellers") > 0 And child("min_sell_price") IsNot Nothing Then
                                        If offer("min_sell_price") Is Nothing Then offer("min_sell_price") = child("min_sell_price")
                                        If offer("min_sell_price") > child("min_sell_price") Then offer("min_sell_price") = child("min_sell_price")
                                    End If
                                    offer("buy") += child("buy")
                                    offer("buyers") += child("buyers")
                                    ' Buy prices mirror this but keep the highest, e.g. 80 then 95
                                    ' leaves 95.
                                    If child("buyers") > 0 And child("max_buy_price") IsNot Nothing Then
                                        If offer("max_buy_price") Is Nothing Then offer("max_buy_price") = child("max_buy_price")
                                        If offer("max_buy_price") < child("max_buy_price") Then offer("max_buy_price") = child("max_buy_price")
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next
            End If

            galaxy("analyzer.balance").Nodes = col
            galaxy("analyzer.offers").Nodes = col2

        End If

        SortBalance(galaxy("analyzer.balance").Nodes, uiSortMethods.Name)
        SortBalance(galaxy("analyzer.offers").Nodes, uiSortMethods.Name)
        ' Only the balance is returned; callers read the merged offers from "analyzer.offers" on
        ' the galaxy node.
        Return galaxy("analyzer.balance").Nodes


    End Function
#Enable Warning BC42105 ' Die Funktion gibt nicht für alle Codepfade einen Wert zurück.
#Enable Warning BC42106 ' Die Funktion gibt nicht für alle Codepfade einen Wert zurück.



    ''' <summary>
    ''' Picks a sector's display name in a fixed order: localized "imp_name", then localized
    ''' "properties.identification.name", then the name of the matching map_Defaults entry, and
    ''' finally the raw "name" value.
    ''' </summary>
    Public Function GetSectorName(sector As xml_node) As String
        If sector("imp_name") IsNot Nothing Then
            Return Languages.GetText(sector("imp_name")).Trim
        ElseIf sector("properties.identification.name") IsNot Nothing Then
            Return Languages.GetText(sector("properties.identification.name")).Trim
        ElseIf map_Defaults.Contains(CStr(sector("name"))) Then
            Return CType(map_Defaults(sector("name")), map_Default).Name
        End If
        Return sector("name")
    End Function

    ''' <summary>
    ''' Galaxy counterpart of GetSectorAnalizeExclamation: the rows for one ware over all visible
    ''' clusters, the ware's trade balance (or, with showOffers, its trade offers) and its best
    ''' mining yield, headed by the galaxy's name with the ware's sign. Building the balance also
    ''' fills the galaxy's "analyzer.offers", which the map reads for the price extremes.
    ''' </summary>
    Public Function GetGalaxyAnalizeExclamations(ByVal galaxy As xml_node, ByVal analizedWareId As String, ByVal checkRelation As Boolean, ByVal relations As Collection, ByVal showOffers As Boolean) As Collection
        If galaxy Is Nothing Or analizedWareId Is Nothing Then Return Nothing

        Dim tti As New ui_draw.ToolTipInfoString, result As New Collection, galaxyValue As Long = 0
        If checkRelation And relations Is Nothing Then checkRelation = False

        Dim trade As xml_node = GetGalaxyAnalyzerWare(galaxy, analizedWareId, checkRelation, relations)
        If showOffers Then
            trade = galaxy("analyzer.offers")
            If trade.Nodes.Contains(analizedWareId) Then trade = trade.Nodes(analizedWareId) Else trade = Nothing
        End If
        Dim minings As Collection = GetGalaxyAnalyzerMining(galaxy)

        If trade IsNot Nothing Then
            If Not showOffers Then
                galaxyValue = trade("amount")
                Dim statusColor As Color = Color.Gray, status As String = Format(Math.Abs(galaxyValue), "### ### ### ###").Trim
                If galaxyValue > 0 Then status = "+" & status : statusColor = Color.Green
                If galaxyValue < 0 Then status = "-" & status : statusColor = Color.DarkRed
                Dim number As Integer = trade("manufacturers") + trade("consumers")
                result.Add(New ui_draw.ToolTipInfoString With {.IsGroupCaption = True, .Caption = Languages.GetText("{1001,2004}") & " (" & number & "): ", .SignState = uiSTYLES_STATE_ICON.NONE, .Status = status, .StatusColor = statusColor})
                If trade("manufacturers") > 0 Then
                    tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = Space(4) & Languages.GetText("{1001,1600}") & " (" & trade("manufacturers") & ")", .SignState = uiSTYLES_STATE_ICON.NONE, .Status = Format(Math.Abs(trade("debit")), "### ### ### ##0").Trim, .StatusColor = Color.Black}
                    If trade("debit") > 0 Then tti.Status = "+" & tti.Status
                    result.Add(tti)
                End If
                If trade("consumers") > 0 Then
                    tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = Space(4) & Languages.GetText("{1001,1609}") & " (" & trade("consumers") & ")", .SignState = uiSTYLES_STATE_ICON.NONE, .Status = Format(Math.Abs(trade("credit")), "### ### ### ##0").Trim, .StatusColor = Color.Black}
                    If trade("credit") < 0 Then tti.Status = "-" & tti.Status
                    result.Add(tti)
                End If
            Else
                Dim offerBalance As Integer = trade("sell") - trade("buy")
                galaxyValue = offerBalance
                tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = True, .Caption = Languages.GetText("{1001,1113}") & " (" & trade("offers") & "):", .SignState = uiSTYLES_STATE_ICON.NONE, .Status = Format(Math.Abs(offerBalance), "### ### ### ##0").Trim, .StatusColor = Color.Gray}
                If offerBalance > 0 Then tti.Status = "+" & tti.Status : tti.StatusColor = Color.Green
                If offerBalance < 0 Then tti.Status = "-" & tti.Status : tti.StatusColor = Color.DarkRed
                result.Add(tti)
                If Not trade("sell") = 0 Then
                    result.Add(New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = Space(4) & Languages.GetText("{1001,8308}") & " (" & trade("sellers") & ")", .SignState = uiSTYLES_STATE_ICON.NONE, .Status = "+" & Format(trade("sell"), "### ### ### ##0").Trim, .StatusColor = Color.Black})
                End If
                If Not trade("buy") = 0 Then
                    result.Add(New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = Space(4) & Languages.GetText("{1001,8309}") & " (" & trade("buyers") & ")", .SignState = uiSTYLES_STATE_ICON.NONE, .Status = "-" & Format(trade("buy"), "### ### ### ##0").Trim, .StatusColor = Color.Black})
                End If
            End If
        End If

        If minings IsNot Nothing AndAlso minings.Contains(analizedWareId) Then
            tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = True, .Caption = Languages.GetText("{1001,8616}:"), .SignState = uiSTYLES_STATE_ICON.NONE}
            SetRegionYieldValueParams(CInt(minings(analizedWareId)("yield")), tti.Status, tti.StatusColor)
            result.Add(tti)
        End If

        If result.Count = 0 Then
            result.Add(New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = Languages.GetText("{1001,39}"), .SignState = uiSTYLES_STATE_ICON.NONE})
        End If

        tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = True, .Caption = Languages.GetText(galaxy("properties.identification.name"))}
        If galaxyValue = 0 Then
            tti.SignState = ui_draw.SignState.none
        ElseIf galaxyValue > 0 Then
            tti.SignState = If(showOffers, ui_draw.SignState.select_add, ui_draw.SignState.add)
        Else
            tti.SignState = If(showOffers, ui_draw.SignState.select_remove, ui_draw.SignState.remove)
        End If
        tti.Status = Languages.GetText(module_ware.Wares(analizedWareId)("name"))
        tti.StatusColor = ui_draw.ui_WareTransportColor(module_ware.Wares(analizedWareId)("transport"))
        result.Add(tti, , 1)

        Return result
    End Function

    ''' <summary>
    ''' Galaxy counterpart of GetSectorBalanceExclamations: one row per ware whose galaxy-wide
    ''' balance is not zero, under the balance header and the galaxy's name.
    ''' </summary>
    Public Function GetGalaxyBalanceExclamations(ByVal galaxy As xml_node, ByVal checkRelation As Boolean, ByVal relations As Collection) As Collection
        If galaxy Is Nothing Then Return Nothing
        If checkRelation And relations Is Nothing Then checkRelation = False
        Return GetBalanceExclamations(GetGalaxyAnalyzerBalance(galaxy, checkRelation, relations), Languages.GetText(galaxy("properties.identification.name")))
    End Function

End Module
