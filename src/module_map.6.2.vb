' Builds galaxy-wide mining and ware-balance summaries by walking every non-hidden cluster's
' sectors, and assembles the tooltip rows describing one sector. Both galaxy summaries are cached
' as child nodes under the galaxy's "analyzer" node. They are rebuilt only when their container is
' missing or, for the balance, when the relation flag changes. Either way they are re-sorted by
' name on each call and handed back by reference. Sector population is also computed once from the
' planets and moons of the sector's worlds and stored on the sector node. Later calls reuse that
' stored value.
Partial Module module_map

    ''' <summary>
    ''' Returns one merged mining entry per resource id across the whole galaxy. Callers get the
    ''' cached collection itself, so any changes they make to it persist in the galaxy node.
    ''' </summary>
    Public Function GetGalaxyAnalyzerMining(ByVal galaxy As xml_node) As Collection
        ' A missing galaxy yields Nothing rather than an empty collection.
        If galaxy Is Nothing Then Return Nothing

        ' The merge runs only when no cached "analyzer.mining" node exists; once it exists, later
        ' calls skip straight to sorting.
        If galaxy("analyzer.mining") Is Nothing Then
            'Create empty containers
            '
            If (galaxy("analyzer") Is Nothing) Then galaxy.Nodes.Add(New xml_node("analyzer"))
            If galaxy("analyzer.mining") Is Nothing Then galaxy("analyzer").Nodes.Add(New xml_node("mining"))
            ' The container is emptied before rebuilding, and its whole node collection is
            ' replaced once merging finishes.
            galaxy("analyzer.mining").Nodes.Clear()

            'Update the map surveil container by iterating over the clusters
            '
            Dim ii As Collection = New Collection
            ' A galaxy without "connections.clusters" ends up with an empty but existing cache, so
            ' it is not rebuilt again.
            If (galaxy("connections.clusters") IsNot Nothing) Then
                For Each cluster As xml_node In galaxy("connections.clusters").Nodes
                    ' Hidden clusters contribute nothing to the summary.
                    If (Not CBool(cluster("hidden")) AndAlso cluster("connections.sectors") IsNot Nothing) Then
                        For Each sector As xml_node In cluster("connections.sectors").Nodes
                            Dim sectorMinings As Collection = GetSectorAnalyzerMinings(sector)
                            If (sectorMinings IsNot Nothing) Then
                                For Each sectorMining As xml_node In sectorMinings
                                    Dim id As String = sectorMining("id")
                                    ' The first sector to report an id supplies a cloned node,
                                    ' keyed by that id. The sector's own node is never altered by
                                    ' the later yield updates.
                                    If ii.Contains(id) = False Then
                                        'Set the node
                                        ii.Add(sectorMining.Clone(True, True), id)
                                    Else
                                        ' Duplicates keep the highest yield rather than a sum. For
                                        ' example, yields 3 and 5 in two sectors leave 5 on the
                                        ' merged entry.
                                        If (ii(id)("yield") < sectorMining("yield")) Then ii(id)("yield") = sectorMining("yield")
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End If
            ' Assigning the collection here makes the cached container hold exactly the merged
            ' clones.
            galaxy("analyzer.mining").Nodes = ii
        End If

        'Sort the content
        SortBalance(galaxy("analyzer.mining").Nodes, ui_draw.uiSortMethods.Name)

        'return reference
        '
        Return galaxy("analyzer.mining").Nodes
    End Function

    ''' <summary>
    ''' Looks up one ware's aggregated balance node by id in the galaxy balance. Returns Nothing
    ''' when the galaxy is missing, the balance is missing, or the ware is absent.
    ''' </summary>
    Private Function GetGalaxyAnalyzerWare(ByVal galaxy As xml_node,
                              ByVal analizedWareId As String,
                              ByVal checkRelation As Boolean,
                              ByVal relations As Collection) As xml_node

        If galaxy Is Nothing Then Return Nothing

        Dim r As xml_node = Nothing

        ' This call may rebuild the cached balance when checkRelation differs from the flag stored
        ' with it.
        Dim balance As Collection = GetGalaxyAnalyzerBalance(galaxy, checkRelation, relations)

        If balance IsNot Nothing AndAlso balance.Contains(analizedWareId) Then
            r = balance(analizedWareId)
        End If

        Return r
    End Function

    ''' <summary>
    ''' Sums each ware's per-sector balance figures over all visible sectors into one node per ware
    ''' id, cached under "analyzer.balance". The stored checkRelation flag decides whether the cache
    ''' can be reused.
    ''' </summary>
    Private Function GetGalaxyAnalyzerBalance(ByVal galaxy As xml_node, ByVal checkRelation As Boolean, ByVal relations As Collection) As Collection
        If galaxy Is Nothing Then Return Nothing

        ' The cache is rebuilt when it is missing or when the stored checkRelation flag differs
        ' from the requested one. Switching the flag back and forth therefore recomputes the whole
        ' galaxy each time.
        If galaxy("analyzer.balance") Is Nothing OrElse Not (galaxy("analyzer.balance.checkRelation") = checkRelation) Then
            'Create empty containers

            If (galaxy("analyzer") Is Nothing) Then galaxy.Nodes.Add(New xml_node("analyzer"))
            If galaxy("analyzer.balance") Is Nothing Then galaxy("analyzer").Nodes.Add(New xml_node("balance"))
            ' The flag is written before the rebuild so that the next call with the same value
            ' reuses the result.
            galaxy("analyzer.balance.checkRelation") = checkRelation
            galaxy("analyzer.balance").Nodes.Clear()

            'Update the map surveil container by iterating over the clusters
            '
            Dim ii As Collection = New Collection
            If (galaxy("connections.clusters") IsNot Nothing) Then
                For Each cluster As xml_node In galaxy("connections.clusters").Nodes
                    If (Not CBool(cluster("hidden")) AndAlso cluster("connections.sectors") IsNot Nothing) Then
                        For Each sector As xml_node In cluster("connections.sectors").Nodes
                            ' The same checkRelation and relations values are passed to every
                            ' sector, so all sector figures follow one relation setting.
                            Dim sectorBalance As Collection = GetSectorAnalyzerBalance(sector, checkRelation, relations)

                            'iterate over the returned node and add 
                            '
                            For Each node As xml_node In sectorBalance
                                'one node per ware
                                If ii.Contains(node("id")) = False Then
                                    ' The first sector reporting a ware supplies a cloned node as
                                    ' the running total, keyed by the ware id.
                                    ii.Add(node.Clone(True, True), node("id"))
                                Else
                                    ' Later sectors add their figures into that clone field by
                                    ' field. For example, amounts of 10 and 5 for the same ware in
                                    ' two sectors give 15.
                                    With DirectCast(ii(node("id")), xml_node)
                                        .Item("manufacturers") += node("manufacturers")
                                        .Item("debit") += node("debit")
                                        .Item("consumers") += node("consumers")
                                        .Item("credit") += node("credit")
                                        .Item("amount") += node("amount")
                                        .Item("offers") += node("offers")
                                        .Item("sell") += node("sell")
                                        .Item("sellers") += node("sellers")
                                        .Item("buy") += node("buy")
                                        .Item("buyers") += node("buyers")
                                    End With
                                End If
                            Next
                        Next
                    End If
                Next
            End If
            ' The cached container is replaced by the accumulated per-ware clones.
            galaxy("analyzer.balance").Nodes = ii
        End If

        'Sort the content
        SortBalance(galaxy("analyzer.balance").Nodes, ui_draw.uiSortMethods.Name)

        'return reference
        '
        Return galaxy("analyzer.balance").Nodes
    End Function

    ''' <summary>
    ''' Picks a display name by priority: "imp_name" first, then "properties.identification.name",
    ''' then a map_Defaults entry keyed by the raw name, and finally the raw "name" itself.
    ''' </summary>
    Public Function GetSectorName(ByVal sector As xml_node) As String
        Dim r As String = ""

        If (sector("imp_name") IsNot Nothing) Then
            ' Localized texts are trimmed, but the default and raw names are returned as stored.
            r = Languages.GetText(sector("imp_name")).Trim
        ElseIf (sector("properties.identification.name") IsNot Nothing) Then
            r = Languages.GetText(sector("properties.identification.name")).Trim
        ElseIf map_Defaults.Contains(sector("name")) Then
            r = DirectCast(map_Defaults.Item(sector("name")), map_Default).Name
        Else
            r = sector("name")
        End If

        Return r
    End Function

    ''' <summary>
    ''' Produces the ordered tooltip rows for a sector. The rows are the name caption, owner,
    ''' population, growth, sunlight, station groups and optionally minings. Each is a
    ''' ToolTipInfoString, so callers can render them without further lookups.
    ''' </summary>
    Public Function GetSectorExclamations(ByVal sector As xml_node,
                              ByVal checkRelation As Boolean,
                              ByVal relations As Collection, Optional ByVal minings As Boolean = True) As Collection

        If sector Is Nothing Then Return Nothing

        'Create the return list
        Dim r As New Collection
        Dim oldestFaction As xml_node = Nothing

        ' Relation filtering is turned off when no relations collection is supplied, so both
        ' analyzers below are called without it.
        If (checkRelation = True And relations Is Nothing) Then checkRelation = False

        Dim analyzerStation As xml_node = GetSectorAnalyzerStation(sector, checkRelation, relations)
        Dim analyzerMinings As Collection = GetSectorAnalyzerMinings(sector)
        Dim sectorPopulation As Long = GetSectorPopulation(sector)

        '==========================================================================================
        'Population
        '==========================================================================================
        'Add the population information
        '
        Dim populationString As String = ""
        ' Cases are tested from largest to smallest, so each value falls into the first band it
        ' reaches. For example, 250,000,000 gives Fix(250) and shows "250 M", while 1,500,000
        ' gives Fix(1500) and shows "1 500 K".
        Select Case sectorPopulation
            Case >= 1000 * 1000 * 1000
                populationString = Format(Fix(sectorPopulation / (1000 * 1000)), "### ### ### ### ### ### ##0").Trim & " M"
            Case >= 100 * 1000 * 1000
                populationString = Format(Fix(sectorPopulation / (1000 * 1000)), "### ### ### ### ### ### ##0").Trim & " M"
            Case >= 1000 * 1000
                populationString = Format(Fix(sectorPopulation / (1000)), "### ### ### ### ### ### ##0").Trim & " K"
            Case >= 100 * 1000
                populationString = Format(Fix(sectorPopulation / (1000)), "### ### ### ### ### ### ##0").Trim & " K"
            Case Else
                ' Values under 100,000 are shown in full. The Trim removes the leading spaces left
                ' by unused digit groups in the format.
                populationString = Format(sectorPopulation, "### ### ### ### ### ### ##0").Trim
        End Select

        Dim populationTip As New ui_draw.ToolTipInfoString
        With populationTip
            .IsGroupCaption = False
            .Caption = Languages.GetText("{1001,9041}")
            .Status = populationString.Trim
            .StatusColor = Color.Black
            .SignState = -1
        End With
        r.Add(populationTip)

        'Population growth
        '
        Dim populationGrowth As Single = sectorPopulation / (1000 * 1000 * 1000)
        If populationGrowth > 10 Then populationGrowth = 10
        ' Sectors under 10 million people (a ratio below 0.01) get no growth row at all.
        If populationGrowth >= 0.01 Then
            Dim tip2 As New ui_draw.ToolTipInfoString
            With tip2
                .IsGroupCaption = False
                .Caption = Languages.GetText("{1001,11296}")
                .Status = "+" & Format(populationGrowth, "### ### ##0%").Trim
                .StatusColor = Color.Green
                .SignState = -1
            End With
            r.Add(tip2)
        End If

        '==========================================================================================
        'Sunlight
        '==========================================================================================
        If (sector("parent") IsNot Nothing) Then
            ' Sunlight is shown only for sectors that have a parent node.
            Dim sectorSunlight As Single = GetSectorSunlight(sector)

            Dim tip As New ui_draw.ToolTipInfoString
            With tip
                .IsGroupCaption = False
                .Caption = Languages.GetText("{1001,2412}")
                Select Case (sectorSunlight)
                    Case Is > 1
                        .Status = Format(sectorSunlight, "#0%")
                        .StatusColor = Color.Green
                    Case Is < 1
                        ' Values of 1% or below are written as the raw product instead, so a tiny
                        ' value does not round to "0%". For example, 0.005 shows "0.5%".
                        If (sectorSunlight * 100 > 1) Then
                            .Status = Format(sectorSunlight, "#0%")
                        Else
                            .Status = (sectorSunlight * 100).ToString.Trim & "%"
                        End If
                        .StatusColor = Color.DarkRed
                    ' Exactly 1 is the neutral case and is shown in black.
                    Case Else
                        .Status = Format(sectorSunlight, "#0%")
                        .StatusColor = Color.Black
                End Select

                .SignState = -1
            End With
            r.Add(tip)
        End If

        '==========================================================================================
        'Wirtschaft
        '===========================================================================================
        'Main Node
        '
        If analyzerStation.Nodes.Count > 0 Then
            Dim tip As New ui_draw.ToolTipInfoString
            With tip
                .IsGroupCaption = True
                .Caption = Languages.GetText("{1001,4}:")
                .SignState = -1
                ' The group's count is read from the sector's "analyzer.stations.count" value, not
                ' from the number of station nodes.
                .Status = Format(sector("analyzer.stations.count"), "### ### ##0").Trim
                .StatusColor = Color.Black
            End With
            r.Add(tip)

            'First add the player
            '
            If analyzerStation.Nodes.Contains("player") Then
                Dim tip2 As New ui_draw.ToolTipInfoString
                Dim station As xml_node = analyzerStation.Nodes("player")
                With station
                    tip2.IsGroupCaption = True
                    tip2.Caption = Space(4) & Languages.GetText(.Item("name"))
                    tip2.CaptionColor = .Item("color")
                    tip2.SignState = -1
                    tip2.Status = Format(.Item("amount"), "### ### ##0").Trim
                    tip2.StatusColor = Color.Black
                End With
                r.Add(tip2)
            End If

            For Each station As xml_node In analyzerStation.Nodes
                ' The player entry was already added above and is skipped here to avoid listing it
                ' twice.
                If station.Item("id") = "player" Then Continue For

                Dim tip2 As New ui_draw.ToolTipInfoString
                With station
                    tip2.IsGroupCaption = False
                    ' Four leading spaces indent each owner under the stations caption.
                    tip2.Caption = Space(4) & Languages.GetText(.Item("name"))
                    tip2.CaptionColor = .Item("color")
                    tip2.SignState = -1
                    tip2.Status = Format(.Item("amount"), "### ### ##0").Trim
                    tip2.StatusColor = Color.Black
                End With
                r.Add(tip2)
            Next
        End If

        '==========================================================================================
        'Minings
        '===========================================================================================
        If minings And analyzerMinings.Count > 0 Then
            Dim main As New ui_draw.ToolTipInfoString
            With main
                .IsGroupCaption = True
                .Caption = Languages.GetText("{1001,8616}:")
                .SignState = -1
            End With
            r.Add(main)

            For Each mining As xml_node In analyzerMinings
                Dim tip As New ui_draw.ToolTipInfoString
                With tip
                    .IsGroupCaption = False
                    .Caption = Space(4) & Languages.GetText(mining.Item("name"))
                    ' The caption colour comes from the ware's transport type, looked up in
                    ' module_ware.Wares by the mining id.
                    .CaptionColor = ui_draw.ui_WareTransportColor(
                        CStr(module_ware.Wares(mining.Item("id"))("transport"))
                    )
                    .SignState = -1
                    ' The yield is handed to SetRegionYieldValueParams together with the tip's
                    ' Status and StatusColor, which decides how the yield appears.
                    SetRegionYieldValueParams(mining.Item("yield"), .Status, .StatusColor)
                End With
                r.Add(tip)
            Next
        End If

        '==========================================================================================
        'Belonging to
        '===========================================================================================
        'Add the belonging
        '
        'Find the faction
        '
        Dim result1 As String = Languages.GetText("{1001,9002}")
        Dim result2 As Color = Color.Gray

        ' The name, short name and colour always come from the global faction table.
        If sector("owner") IsNot Nothing AndAlso module_faction.Factions.Contains(sector("owner")) Then
            oldestFaction = DirectCast(module_faction.Factions(sector("owner")), xml_node)

            result1 = Languages.GetText(oldestFaction("name"))
            If oldestFaction("shortname") IsNot Nothing Then
                result1 &= " (" & Languages.GetText(oldestFaction("shortname")) & ")"
            End If
            result2 = ui_draw.uiGetFactionColor(CStr(oldestFaction("id")), True)

            ' If the active complex holds its own faction list, that entry replaces the global
            ' one. Its "relations" are then used for the player relation.
            If Form_Main.mActiveComplex IsNot Nothing AndAlso Form_Main.mActiveComplex("universe.factions") IsNot Nothing Then
                For Each factionNode As xml_node In Form_Main.mActiveComplex("universe.factions").Nodes
                    If (factionNode("id") = sector("owner")) Then
                        oldestFaction = factionNode
                        Exit For
                    End If
                Next
            End If

            ' No relation suffix is added for the player's own sectors or for factions without a
            ' relations list.
            If (Not (oldestFaction("id") = "player") AndAlso oldestFaction("relations") IsNot Nothing) Then
                Dim relation As Single = 0
                For Each n As xml_node In oldestFaction("relations").Nodes
                    If (n("faction") = "player") Then
                        relation = ui_draw.ui_GetRelation(n("relation"))
                        Exit For
                    End If
                Next

                ' A positive relation gets an explicit plus sign; zero and negatives print as they
                ' are. For example, 5 gives " [+5]", 0 gives " [0]" and -3 gives " [-3]".
                If (relation > 0) Then
                    result1 &= " [+" & relation & "]"
                Else
                    result1 &= " [" & relation & "]"
                End If
            End If

        End If

        Dim tip3 As New ui_draw.ToolTipInfoString
        With tip3
            .IsGroupCaption = False
            .Caption = Languages.GetText("{1001,2455}")
            .Status = result1
            .StatusColor = result2
            .SignState = -1
        End With
        ' The owner row is inserted at position 1, ahead of the population row.
        r.Add(tip3, Before:=1)

        'Add the system caption 
        Dim result As String = GetSectorName(sector)
        Dim tip4 As New ui_draw.ToolTipInfoString
        With tip4
            .IsGroupCaption = True
            .Caption = result
            .SignState = 17
        End With
        ' The name caption is inserted before the owner row, giving the final order: name, owner,
        ' population, and then the remaining rows.
        r.Add(tip4, Before:=1)

        Return r
    End Function

    ''' <summary>
    ''' Returns the summed maximum population of the planets and moons that make up the sector's
    ''' worlds. The result is cached in the sector's "maxpopulation" value.
    ''' </summary>
    Public Function GetSectorPopulation(ByVal sector As xml_node) As Long

        ' Sectors without a parent or without "properties.worlds" report 0 and cache nothing.
        If sector Is Nothing OrElse sector("parent") Is Nothing Then Return 0
        If sector("properties.worlds") Is Nothing Then Return 0

        ' The sum is computed only once, because the cached value is checked for presence rather
        ' than for being non-zero.
        If sector("maxpopulation") Is Nothing Then
            'Get the cluster
            '
            Dim system As xml_node = sector("parent")

            'Find all systems
            '
            Dim systems As New Collection
            ' The parent counts as a star system only if it has "properties.system". The
            ' collection is keyed by name.
            If system("properties.system") IsNot Nothing Then systems.Add(system, system("name"))
            If system("properties.identification.system") IsNot Nothing AndAlso system("parent") IsNot Nothing Then
                Dim cluster As xml_node = system("parent")

                ' Sibling clusters that share the parent's "properties.identification.system" but
                ' have a different name are added, so that their planets count too.
                For Each n As xml_node In cluster("connections.clusters").Nodes
                    If n("properties.identification.system") = system("properties.identification.system") AndAlso
                       Not (n("name") = system("name")) AndAlso n("properties.system") IsNot Nothing Then systems.Add(n, n("name"))
                Next
            End If
            ' The total starts at 0 and is marked as computed before summing begins.
            sector("maxpopulation") = 0

            For Each part As xml_node In sector("properties.worlds").Nodes
                Dim partId As String = part("part")
                ' A world part without an explicit "factor" counts at full weight.
                Dim factor As Single = 1.0

                If (part("factor") IsNot Nothing) Then factor = part("factor")

                ' This loop reuses the outer "system" variable, so it stops pointing at the parent
                ' during the loop.
                For Each system In systems
                    Dim system_properties As xml_node = system("properties.system")

                    If (system_properties("planets") IsNot Nothing) Then
                        For Each planet As xml_node In system_properties("planets").Nodes
                            ' Only planets whose "part" matches the world's part contribute,
                            ' scaled by the factor. For example, factor 0.5 on a planet with 4
                            ' billion adds 2 billion.
                            If planet("part") = partId AndAlso (planet("maxpopulation") IsNot Nothing) Then sector("maxpopulation") += (planet("maxpopulation") * factor)

                            If (planet("moons") IsNot Nothing) Then
                                For Each moon As xml_node In planet("moons").Nodes
                                    ' Moons are matched and scaled the same way as their planets.
                                    If (moon("part") = partId AndAlso (moon("maxpopulation") IsNot Nothing)) Then sector("maxpopulation") += (moon("maxpopulation") * factor)
                                Next
                            End If
                        Next
                    End If
                Next
            Next
        End If

        'return
        '
        Return sector("maxpopulation")

    End Function


End Module
