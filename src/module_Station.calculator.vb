Partial Module module_Station

#Region "Station calculator"

    ''' <summary>
    ''' Recomputes a station after it changed. calculation rebuilds station("calculator.*"): module
    ''' groups, workforce, storage, docks, defences, build cost and the hourly ware balance.
    ''' analyzer drops the cached analyzer results (exclamations, storages, logistics, docked and
    ''' subordinated ships, map parameters), so they are built again from the changed station on
    ''' their next read; the loadout is kept. loadout builds the military loadout of the station and
    ''' of its modules again. The complex that holds the station is updated by the caller; only its
    ''' cached balance is dropped here.
    ''' </summary>
    Public Sub StationUpdate(station As xml_node, calculation As Boolean, analyzer As Boolean, loadout As Boolean)
        If station Is Nothing Then Exit Sub

        If calculation Then
            SetStationCalculation(station)
            ' The balance of the station's complex sums those of its stations, so it is summed
            ' again on its next read (module_complex.ComplexBalance).
            Dim complexKey As Object = If(TypeOf station("parent") Is String, station("parent"), station("complex"))
            If complexKey IsNot Nothing AndAlso module_complex.Complexes.Contains(complexKey) Then module_complex.Complexes(complexKey)("calculator.balance.time") = Nothing
        End If

        If analyzer Then
            If station("analyzer") IsNot Nothing Then
                Dim cached As xml_node = station("analyzer")
                Dim loadoutNode As Object = cached("loadout")
                cached.Attributes.Clear()
                cached.Nodes.Clear()
                If loadoutNode IsNot Nothing Then cached.Nodes.Add(loadoutNode)
            End If
            If station("map") IsNot Nothing Then
                Dim map As xml_node = station("map")
                map.RemoveAttributes({"params", "localExclamationType", "localExclamation"})
            End If
        End If

        If loadout Then
            If station("analyzer.loadout") IsNot Nothing Then station("analyzer").RemoveSubNodes({"loadout"})
            If station("connections") IsNot Nothing Then
                For Each connection As xml_node In station("connections").Nodes
                    If connection("analyzer.loadout") IsNot Nothing Then connection("analyzer").RemoveSubNodes({"loadout"})
                Next
            End If
            GetStationLoadoutInfo(station)
        End If
    End Sub

    ''' <summary>
    ''' Replaces station("calculator") with empty nodes for the groups, storages, docks, defences,
    ''' workforces, equipments, build balance and balance, and zero counters. wares is returned
    ''' with the workforce units of the previous calculator keyed by race, so the staffed workers
    ''' ("value") of each race carry over into the new calculation.
    ''' </summary>
    Public Sub StationResetCalculator(station As xml_node, ByRef wares As Collection)
        wares = New Collection
        If station Is Nothing Then Exit Sub

        If station("calculator.workforces") IsNot Nothing Then
            For Each workunit As xml_node In station("calculator.workforces").Nodes
                If workunit("race") IsNot Nothing AndAlso Not wares.Contains(workunit("race")) Then wares.Add(workunit, workunit("race"))
            Next
        End If
        If station("calculator") IsNot Nothing Then station.RemoveSubNodes({"calculator"})

        Dim calculator As New xml_node("calculator")
        For Each name As String In {"groups", "storages", "docks", "defences", "workforces", "equipments", "buildbalance", "balance"}
            calculator.Nodes.Add(New xml_node(name))
        Next
        calculator("production") = 0
        calculator("habitation") = 0
        calculator("storage") = 0
        calculator("drones_max") = 0
        calculator("workforces.need") = 0
        calculator("workforces.max") = 0
        calculator("workforces.effect") = 0
        station.Nodes.Add(calculator)
    End Sub

#End Region

End Module
