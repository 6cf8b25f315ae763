' Rebuilds a station's calculator summary from its connection list, changing the station node in
' place. It walks each connected module and tallies it into a group by kind: production or build
' by macro, and habitation, welfare, storage, dock, defence and radar by class. Along the way it
' gathers workforce need and capacity per race, storage capacity per cargo type, and merged dock
' and defence parts. It then fills equipment, build balance, build time and drone figures from a
' copy of the connections. Next it reconciles the existing workforce against capacity and derives
' a workforce effect ratio. The station balance is recalculated last, after all of these values
' are in place.
Partial Module module_Station
    ''' <summary>
    ''' Returns without touching the station when the station or its connections node is missing.
    ''' </summary>
    Public Sub SetStationCalculation(ByRef station As xml_node)
        'set station attributes for calculator
        If station Is Nothing Then Exit Sub
        If station("connections") Is Nothing Then Exit Sub

        'create blueprint of used wares
        Dim wares As Collection = Nothing

        ' The calculator nodes are only read after this reset. wares starts as Nothing and is
        ' later queried with Contains, so it must hold a collection by the time the workforce loop
        ' runs.
        StationResetCalculator(station, wares)

        ' fw and the later w both point at calculator.workforces. need and max accumulate here
        ' during the module loop.
        Dim fw As xml_node = station("calculator.workforces")
        Dim cons As xml_node = station("connections")

        ' groups is keyed by macro for production and build modules, but by class name for every
        ' other kind, so both key styles share one collection.
        Dim groups As Collection = station("calculator.groups").Nodes
        Dim storages As Collection = station("calculator.storages").Nodes
        Dim docks As Collection = station("calculator.docks").Nodes
        Dim defences As Collection = station("calculator.defences").Nodes

        'collect data
        For Each no As xml_node In cons.Nodes

            'set attribures of module
            Dim stype As String = no("class")
            Dim macro As String = no("macro")
            ' Docking bays and connection modules are skipped entirely and never appear in any
            ' group.
            If stype = "dockingbay" Or stype = "connectionmodule" Then Continue For
            ' Dock areas and piers are folded into "dock" and written back to the connection, so
            ' the Select and later readers see the same class.
            If stype = "dockarea" Or stype = "pier" Then stype = "dock" : no("class") = stype
            ' The HQ research landmark adds a flat 200 to workforce need. This happens before the
            ' macro lookup and regardless of enabled state, so it counts even if GetMacro returns
            ' Nothing.
            If no("macro") = "landmarks_player_hq_01_research_macro" Then fw("need") += 200

            'get macro data
            Dim m As xml_node = Nothing
            m = GetMacro(macro)

            ' Modules whose macro cannot be resolved contribute nothing beyond the class rewrite
            ' and HQ bump above.
            If m Is Nothing Then Continue For

            Select Case stype
                Case "production", "buildmodule"

                    Dim g As xml_node = Nothing
                    ' The first module of a macro creates its group, and later modules with the
                    ' same macro reuse it and only raise the counters.
                    If Not groups.Contains(macro) Then
                        g = New xml_node("group")
                        groups.Add(g, macro)

                        g("id") = macro
                        g("name") = m("properties.identification.name")

                        ' For non-build modules, info becomes a comma-joined list of the fabric
                        ' ware names. For example, wares named A and B give "A, B". Build module
                        ' groups get no info at all.
                        If Not no("class") = "buildmodule" Then 'create info for faction determino

                            Dim cols As Collection = module_modules.GetFabricWares(m)
                            If cols IsNot Nothing Then

                                g("info") = ""
                                For Each r As xml_node In cols
                                    If g("info").Length = 0 Then

                                        g("info") = r("name")
                                    Else
                                        g("info") &= ", " & r("name")
                                    End If
                                Next
                            Else

                                'search from laboratori
                                g("info") = ""
                                ' When no fabric wares are found, only the HQ research macro gets
                                ' info. That is the name of its research ware when it is known, or
                                ' a single space otherwise; other macros keep an empty string.
                                If no("macro") = "landmarks_player_hq_01_research_macro" Then

                                    If no("research") IsNot Nothing AndAlso module_ware.Wares.Contains(no("research")) Then
                                        Dim r As xml_node = module_ware.Wares(no("research"))
                                        g("info") = r("name")
                                    Else
                                        g("info") = " "
                                    End If

                                End If
                            End If

                        End If

                        g("amount") = 0
                        g("enabled") = 0

                        ' Each group kind carries a fixed index string, "0" for production up to
                        ' "6" for radar.
                        g("index") = "0"
                    Else
                        g = groups(macro)
                    End If

                    ' amount counts every module of the group, while enabled only counts modules
                    ' that pass the check below.
                    g("amount") += 1
                    ' Only enabled modules not under construction add their workforce_max to need
                    ' and count toward the production total. A non-numeric workforce_max is
                    ' ignored.
                    If no("enabled") And Not no("state") = "building" Then
                        If IsNumeric(no("workforce_max")) Then fw("need") += no("workforce_max")

                        station("calculator.production") += 1
                        g("enabled") += 1

                        ' list_group links the connection back to the key of the group it was
                        ' counted in.
                        no("list_group") = macro
                    End If

                Case "habitation"

                    Dim g As xml_node = Nothing
                    If Not groups.Contains(stype) Then
                        g = New xml_node("group")
                        groups.Add(g, stype)

                        g("id") = stype
                        g("name") = "{1001, 2451}" 'habitation module
                        g("info") = 0 'capacity
                        g("amount") = 0
                        g("enabled") = 0
                        g("index") = "1"
                    Else
                        g = groups(stype)
                    End If

                    g("amount") += 1
                    'count enable production and if capacity exist
                    If no("enabled") AndAlso (no("capacity") IsNot Nothing And no("race") IsNot Nothing) Then

                        ' Capacity needs both a capacity and a race. It is added to the workforce
                        ' maximum, the race's workunit amount and the group info. For example, two
                        ' enabled 500 habitats of one race give max 1000, workunit 1000 and info
                        ' 1000.
                        fw("max") += no("capacity") 'icrese maximum workforce

                        'create workunits sector
                        Dim race As String = no("race")
                        ' Workunits are keyed by race, so habitats of the same race pool into one
                        ' entry.
                        If Not fw.Nodes.Contains(race) Then fw.Nodes.Add(New xml_node("workunits"), race)
                        Dim workunit As xml_node = fw.Nodes(race)
                        workunit("race") = race
                        workunit("amount") += no("capacity")

                        g("info") += no("capacity") 'increase habitation capacity
                        station("calculator.habitation") += 1
                        g("enabled") += 1

                        no("list_group") = g("id")
                    End If

                Case "welfaremodule"

                    Dim g As xml_node = Nothing
                    If Not groups.Contains(stype) Then
                        g = New xml_node("group")
                        groups.Add(g, stype)

                        g("id") = stype
                        g("name") = "{1001, 9620}" 'welfare module
                        g("info") = 0 'capacity
                        g("amount") = 0
                        g("enabled") = 0
                        g("index") = "2"
                    Else
                        g = groups(stype)
                    End If

                    ' Welfare modules are only counted in amount; their enabled count stays 0.
                    g("amount") += 1

                Case "storage"
                    Dim g As xml_node = Nothing
                    If Not groups.Contains(stype) Then
                        g = New xml_node("group")
                        groups.Add(g, stype)

                        g("id") = stype
                        g("name") = "{1001, 2422}" 'storage module
                        g("info") = 0 'capacity
                        g("amount") = 0
                        g("enabled") = 0
                        g("index") = "3"
                    Else
                        g = groups(stype)
                    End If

                    g("amount") += 1
                    ' Enabled storage needs both cargo and capacity. Capacity is summed per cargo
                    ' type, so two 1000 modules of one type give 2000.
                    If no("enabled") AndAlso (no("cargo") IsNot Nothing And no("capacity") IsNot Nothing) Then
                        station("calculator.storage") += 1

                        'increase storage modules capacity
                        Dim ware As String = no("cargo")
                        Dim capacity As String = no("capacity")
                        If Not storages.Contains(ware) Then storages.Add(New xml_node("storage"), ware)
                        Dim un As xml_node = storages(ware)
                        If un("id") Is Nothing Then un("id") = ware
                        ' Name and colour are filled only once per cargo type, from the transport
                        ' defaults and the transport colour.
                        If un("name") Is Nothing Then un("name") = WaresDefaults("transports").Nodes(ware)("name")
                        If un("capacity") Is Nothing Then un("capacity") = 0
                        un("capacity") += capacity

                        g("info") += no("capacity") 'increase store capacity
                        g("enabled") += 1

                        no("list_group") = g("id")

                        If un("color") Is Nothing Then un("color") = ui_WareTransportColor(ware).Name

                    End If

                Case "dock"
                    Dim g As xml_node = Nothing
                    If Not groups.Contains(stype) Then
                        g = New xml_node("group")
                        groups.Add(g, stype)

                        g("id") = stype
                        g("name") = "{1001, 7949}" 'docks module
                        g("info") = 0 'capacity
                        g("amount") = 0
                        g("enabled") = 0
                        g("index") = "4"
                    Else
                        g = groups(stype)
                    End If

                    g("amount") += 1
                    ' Dock parts are merged by id. The first occurrence is cloned, and later ones
                    ' add their amount and volume to that stored clone rather than to sub_d. The
                    ' group only counts as enabled when parts are returned.
                    If no("enabled") Then

                        'collect docks parts
                        Dim docks_xs As Collection = module_modules.GetDockParts(m, uiSortMethods.None)
                        If docks_xs IsNot Nothing Then

                            For Each sub_d As xml_node In docks_xs

                                Dim id As String = sub_d("id")
                                If Not docks.Contains(id) Then
                                    docks.Add(sub_d.Clone(True, True), id)
                                    Dim sd As xml_node = docks(id)
                                Else
                                    Dim sd As xml_node = docks(id)
                                    sd("amount") += sub_d("amount")
                                    sd("volume") += sub_d("volume")
                                End If
                            Next

                            g("info") += no("capacity") 'increase hangar capacity
                            g("enabled") += 1

                            no("list_group") = g("id")
                        End If

                    End If

                Case "defencemodule"
                    Dim g As xml_node = Nothing
                    If Not groups.Contains(stype) Then
                        g = New xml_node("group")
                        groups.Add(g, stype)

                        g("id") = stype
                        g("name") = "{1001, 2424}" 'defence module
                        g("info") = 0 'capacity
                        g("amount") = 0
                        g("enabled") = 0
                        g("index") = "5"
                    Else
                        g = groups(stype)
                    End If

                    g("amount") += 1
                    If no("enabled") Then

                        'collect defences parts
                        Dim defence_xs As Collection = module_modules.GetDefenceParts(m, uiSortMethods.None)
                        If defence_xs IsNot Nothing Then

                            For Each sub_d As xml_node In defence_xs

                                ' Defence parts are keyed by id plus volume, so the same id with
                                ' different volumes stays separate. dock_xs is kept as a single
                                ' entry.
                                Dim id As String = sub_d("id") & " " & sub_d("volume")
                                If sub_d("id") = "dock_xs" Then id = "dock_xs"
                                If Not defences.Contains(id) Then
                                    defences.Add(sub_d.Clone(True, True), id)
                                    Dim sd As xml_node = defences(id)
                                    If id = "dock_xs" Then
                                        ' The dock_xs volume is zeroed on the first add, because
                                        ' the step below adds every occurrence's volume, the first
                                        ' included. For example, volumes 2 and 3 give 0+2+3=5
                                        ' instead of 7.
                                        sd("volume") = 0 'reset docks width
                                    End If
                                Else
                                    Dim sd As xml_node = defences(id)
                                    sd("amount") += sub_d("amount")
                                End If
                                If id = "dock_xs" Then
                                    Dim sd As xml_node = defences(id)
                                    sd("volume") += sub_d("volume")
                                End If

                            Next

                            ' info here counts enabled defence modules that returned parts, not a
                            ' capacity.
                            g("info") += 1 'increase defence 
                            g("enabled") += 1

                            no("list_group") = g("id")
                        End If
                    End If

                Case "radar"
                    Dim g As xml_node = Nothing
                    If Not groups.Contains(stype) Then
                        g = New xml_node("group")
                        groups.Add(g, stype)

                        g("id") = stype
                        g("name") = "{1001, 1706}" 'radar
                        g("info") = 0 'capacity
                        g("amount") = 0
                        g("enabled") = 0
                        g("index") = "6"
                    Else
                        g = groups(stype)
                    End If

                    ' Radar modules are only counted in amount.
                    g("amount") += 1

            End Select

        Next

        Dim equipments As Collection = Nothing
        Dim buildbalance As Collection = Nothing
        Dim buildtime As Integer = 0
        Dim drones As Integer = 0

        ' These figures are computed from a copy of the connections, and equipments must be a
        ' collection once the call returns.
        GetStation_Equipments_BuildBalance_Units(cons.Copy, equipments, buildbalance, buildtime, drones)
        ' The equipment dock_xs volume is overwritten with the drone count from the same call.
        If equipments.Contains("dock_xs") Then equipments("dock_xs")("volume") = drones

        station("calculator.drones_max") = drones
        station("calculator.equipments").Nodes = equipments
        station("calculator.buildbalance").Nodes = buildbalance
        station("calculator.buildbalance.time") = buildtime

        '=========
        'Workforces
        '========

        Dim workforce As Integer = 0
        Dim w As xml_node = station("calculator.workforces")
        ' Each race's value defaults to the wares entry for that race. It is then overridden by
        ' the first saved workforces entry with the same race, and all values are summed into
        ' workforce.
        For Each r As xml_node In w.Nodes
            If wares.Contains(r("race")) Then r("value") = wares(r("race"))("value")
            If station("workforces") IsNot Nothing Then
                For Each w_xs As xml_node In station("workforces").Nodes
                    If w_xs("race") = r("race") Then r("value") = w_xs("amount") : Exit For
                Next
            End If

            workforce += r("value")
        Next

        ' The saved workforces node is removed once its amounts have been copied into the
        ' calculator.
        If station("workforces") IsNot Nothing Then station.RemoveSubNodes("workforces")

        'correct workforces

        Dim exist_max As Integer = station("workexist")
        Dim need As Long = w("need")
        Dim capacity_max As Long = w("max")
        ' The existing workforce is clamped to the range 0 to max. For example, workexist 1500
        ' with max 1000 becomes 1000. When that differs from the summed race values,
        ' SetStationWorkforces is called with the clamped figure.
        If exist_max > capacity_max Then exist_max = capacity_max
        If exist_max < 0 Then exist_max = 0
        If workforce <> exist_max Then SetStationWorkforces(station, exist_max)
        station("workexist") = exist_max

        'handle effect of workforce
        Dim eff As Single = 0
        ' The effect is existing divided by need, rounded to six decimals and capped at 1. For
        ' example, 300 of 400 gives 0.75 and 500 of 400 gives 1. It stays 0 when need is 0.
        If need <> 0 Then eff = Math.Round(exist_max / need, 6)
        If eff > 1 Then eff = 1
        fw("effect") = eff

        ' The balance is recalculated only after effect, groups and equipment are all set, since
        ' it runs last.
        SetStationBalance(station, 3600)

    End Sub

End Module
