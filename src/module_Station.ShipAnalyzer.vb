' Builds analyzer summaries for station and ship nodes and caches them on the node passed in:
' docked ships, build tasks, radar range, plus the set of wares a station produces. Docked and
' build-task results are stored under an "analyzer" child of that node, so repeat calls return the
' stored node rather than recomputing. Both of those resolve ids through the complex's
' "universe.analyzer.targets" collection. Docked-ship analysis recurses into each docked ship, so
' nested docks get their own cached lists.
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Module module_Station

    ' ************************************************************************************* Analyzer
    Public Function Analyzer_Docked_Ships(component As xml_node, complex As xml_node) As xml_node
        If component Is Nothing OrElse component("dock") Is Nothing Then Return Nothing
        ' Only nodes whose class is exactly "station" or contains "ship_" go on. And does not
        ' short-circuit, so both tests are always evaluated.
        If Not component("class") = "station" And Not component("class").Contains("ship_") Then Return Nothing
        ' The docked list is built once. After that the stored node is returned unchanged, even if
        ' the dock's links change later.
        If component("analyzer.docked") Is Nothing Then
            If component("analyzer") Is Nothing Then component.Nodes.Add(New xml_node("analyzer"))
            If component("analyzer.docked") Is Nothing Then component("analyzer").Nodes.Add(New xml_node("docked"))
            ' The node exists before the loop runs. A recursive call that reaches this component
            ' again therefore finds "analyzer.docked" and returns it instead of looping.
            Dim docked As xml_node = component("analyzer.docked")

            Dim ships_amount As Integer = 0
            Dim targets As Collection = Nothing
            ' Without targets the loop is skipped, but an empty list with amount 0 is still stored
            ' and cached.
            If complex IsNot Nothing AndAlso complex("universe.analyzer.targets") IsNot Nothing Then targets = complex("universe.analyzer.targets").Nodes
            If targets IsNot Nothing Then
                For Each dock_link As xml_node In component("dock").Nodes
                    Dim id As String = dock_link("id")
                    Dim ship As xml_node = Nothing
                    If targets.Contains(id) Then ship = targets(id)
                    ' Two kinds of dock link are skipped: ids not present in targets, and ships
                    ' whose state is "construction".
                    If ship IsNot Nothing AndAlso ship("state") <> "construction" Then
                        ' The returned value is ignored here. The call is made for its side effect
                        ' of caching the ship's own docked list, which stays reachable through
                        ' item("ship").
                        Analyzer_Docked_Ships(ship, complex)
                        ' Index 0 of the result is used as the display name and index 2 as its
                        ' colour.
                        Dim name() As Object = GetShipNameParams(ship, True)
                        Dim item As New xml_node("docked")
                        item("class") = ship("class")
                        item("name") = name(0)
                        item("nameColor") = name(2)
                        item("code") = ship("code")
                        item("id") = ship("id")
                        item("ship") = ship
                        ' Entries are keyed by the dock link id. A repeated id in the dock would
                        ' make Collection.Add throw.
                        docked.Nodes.Add(item, id)
                        ships_amount += 1
                    End If
                Next
            End If
            docked("amount") = ships_amount
        End If
        Return component("analyzer.docked")
    End Function

    Public Function Analyzer_Buildtasks(station As xml_node, complex As xml_node, Optional uiColors As Boolean = True) As xml_node
        If station Is Nothing OrElse station("buildtasks") Is Nothing Then Return Nothing
        If complex Is Nothing OrElse complex("universe.analyzer.targets") Is Nothing Then Return Nothing
        ' The cache is rebuilt when it is missing or when its stored uiColors differs from the
        ' requested flag. Switching colour mode therefore refreshes names and colours.
        If station("analyzer.buildtasks") Is Nothing OrElse Not station("analyzer.buildtasks.uiColors") = uiColors Then
            Dim targets As Collection = complex("universe.analyzer.targets").Nodes
            Dim tasks As New xml_node("buildtasks")
            tasks("uiColors") = uiColors
            Dim task_nodes As New SortedList(Of String, xml_node)
            For Each condition As xml_node In station("buildtasks").Nodes
                For Each task As xml_node In condition.Nodes
                    ' A task with no component entry is described by its macro from
                    ' module_ship.Ships and coloured by its owner's faction. A task with a
                    ' component entry is looked up among the existing targets.
                    If task("component") Is Nothing Then
                        Dim ware As xml_node = Nothing
                        If module_ship.Ships.Contains(task("macro")) Then ware = module_ship.Ships(task("macro"))
                        If ware IsNot Nothing Then
                            Dim item As xml_node = New xml_node("build")
                            item("class") = ware("class")
                            item("name") = ware("properties.identification.name")
                            item("nameColor") = uiGetFactionColor(task("owner"), uiColors)
                            item("icon") = ware("properties.identification.icon")
                            item("owner") = task("owner")
                            item("id") = task("id")
                            tasks.Nodes.Add(item)
                        End If
                    Else
                        If targets.Contains(task("component")) Then
                            Dim component As xml_node = targets(task("component"))
                            Dim name As Object = GetShipNameParams(component, uiColors)
                            ' Index 4 of the name result supplies the icon. Tasks whose name
                            ' lookup returns Nothing are left out.
                            If name IsNot Nothing Then
                                Dim item As xml_node = New xml_node("build")
                                item("class") = component("class")
                                item("name") = name(0)
                                item("nameColor") = name(2)
                                item("code") = component("code")
                                item("icon") = name(4)
                                item("owner") = component("owner")
                                item("id") = component("id")
                                item("ship") = component
                                tasks.Nodes.Add(item)
                            End If
                        End If
                    End If
                Next
            Next
            ' An empty result is returned as Nothing and not cached, so every later call rescans
            ' the build tasks.
            If tasks.Nodes.Count = 0 Then
                Return Nothing
            End If
            If station("analyzer") Is Nothing Then station.Nodes.Add(New xml_node("analyzer"))
            If station("analyzer.buildtasks") Is Nothing Then station("analyzer").Nodes.Add(New xml_node("buildtasks"))
            ' The placeholder added just above is replaced by the freshly built node.
            station("analyzer.buildtasks") = tasks
            Return tasks
        End If
        Return station("analyzer.buildtasks")
    End Function

    Public Function Analyzer_Station_Radar(station As xml_node) As Integer
        ' Returning Nothing from an Integer function yields 0.
        If station Is Nothing OrElse Not station("class") = "station" OrElse station("connections") Is Nothing Then Return Nothing
        If station("analyzer.radar_range") Is Nothing Then
            ' Computed from the station's connection nodes only on the first call, then read back
            ' from the node.
            station("analyzer.radar_range") = GetStationRadarInfo(Nothing, station("connections").Nodes, False)
        End If
        Return station("analyzer.radar_range")
    End Function

    Public Function GetStationProducts(station As xml_node) As Collection
        If station Is Nothing Then Return Nothing
        Dim products As New Collection
        If station("connections") IsNot Nothing Then
            For Each module_ As xml_node In station("connections").Nodes
                If module_("class") = "production" Then
                    Dim pls As Collection = GetFabricWares(module_)
                    If pls IsNot Nothing Then
                        For Each pl As xml_node In pls
                            Dim ware_id As String = pl("id")
                            ' Each ware id is added once, keyed by its id, so several production
                            ' modules making the same ware still yield a single entry.
                            If Not products.Contains(ware_id) Then products.Add(module_ware.Wares(ware_id), ware_id)
                        Next
                    End If
                End If
            Next
        End If
        ' A station with no products gives Nothing rather than an empty collection.
        If products.Count = 0 Then Return Nothing
        Return products
    End Function

End Module
