' Builds and checks a station's expansion plan, a tree of xml_node sections for workforce,
' resource production and storage that the user can toggle. StationHasExpanding answers quickly
' whether any section would apply, using its ByRef flags both as the checks to run and as the
' checks that fired. GetStationExpanding builds or refreshes the plan. The workforce section is
' created once; the resources section is then rebuilt from the station balance and the chosen
' workforce production, recursing through input wares; the storages section is rebuilt from each
' transport type met on the way. Enabled flags and methods from the previous plan are carried into
' each rebuild where they still apply.
Partial Module module_Station
    ''' <summary>
    ''' Starts a cargo entry for one ware, with descriptive fields copied from the Wares catalogue
    ''' and all amounts at zero; min starts at -1 rather than 0. The ware id must exist in Wares,
    ''' since its node is read without a null check.
    ''' </summary>
    Private Function NewCargoWare(wareId As String) As xml_node
        Dim cargoWare As New xml_node("ware")
        Dim nodeWare As xml_node = Wares(wareId)
        cargoWare("id") = wareId
        cargoWare("name") = nodeWare("name")
        cargoWare("volume") = nodeWare("volume")
        cargoWare("transport") = nodeWare("transport")
        cargoWare("color") = ui_draw.ui_WareTransportColor(nodeWare("transport"))
        cargoWare("production") = 0.0
        cargoWare("consumption") = 0.0
        cargoWare("min") = -1.0
        cargoWare("exist") = 0.0
        cargoWare("limit_amount") = 0.0
        cargoWare("limit") = 0.0
        Return cargoWare
    End Function
    ''' <summary>
    ''' Starts a cargo entry for one transport type, named from the transports defaults and with
    ''' every capacity and fill figure at zero.
    ''' </summary>
    Private Function NewCargosCargo(transport As String) As xml_node
        Dim cargosCargo As New xml_node("cargo")
        cargosCargo("id") = transport
        cargosCargo("name") = WaresDefaults("transports").Nodes(transport)("name")
        cargosCargo("color") = ui_draw.ui_WareTransportColor(transport)
        cargosCargo("capacity") = 0.0
        cargosCargo("filling") = 0.0
        cargosCargo("limit_volume") = 0.0
        cargosCargo("limit_value") = 0.0
        cargosCargo("reserved") = 0.0
        Return cargosCargo
    End Function
    ''' <summary>
    ''' Shortens a capacity for display by truncating, not rounding: 2,750,000 gives "2M", 1,999
    ''' gives "1K", and 999.9 gives "999". Zero and negative values fall through to "0".
    ''' </summary>
    Private Function GetCapacityString(capacity As Double)
        Dim capacityText As Object = "0"
        If capacity >= 1000000.0 Then
            capacityText = Fix(capacity / 1000000) & "M"
        ElseIf capacity >= 1000 Then
            capacityText = Fix(capacity / 1000) & "K"
        ElseIf capacity > 0 Then
            ' The format groups digits with spaces, and Trim drops the blanks left where group
            ' placeholders had no digit.
            capacityText = Format(Fix(capacity), "### ### ### ##0").Trim
        End If
        Return capacityText
    End Function
    ''' <summary>
    ''' The three ByRef flags are inputs and outputs at once. Passing False skips that check, and on
    ''' return each flag says whether that kind of expansion was found. The result is True if any
    ''' requested check fired. When expandings is given, its resources and storages lists act as
    ''' filters. Non-station nodes return False without touching the flags.
    ''' </summary>
    Public Function StationHasExpanding(station As xml_node, Optional ByRef habitations As Boolean = True, Optional ByRef resources As Boolean = True, Optional ByRef storages As Boolean = True, Optional expandings As xml_node = Nothing) As Boolean
        If station Is Nothing OrElse Not station("class") = "station" Then Return False
        Dim hasExpanding = False
        Dim enabledResources As Collection = Nothing
        Dim enabledStorages As Collection = Nothing
        If expandings IsNot Nothing Then
            ' An empty list counts as no filter, so every ware or transport is then considered.
            If expandings("resources") IsNot Nothing AndAlso expandings("resources").Nodes.Count > 0 Then enabledResources = expandings("resources").Nodes
            If expandings("storages") IsNot Nothing AndAlso expandings("storages").Nodes.Count > 0 Then enabledStorages = expandings("storages").Nodes
        End If
        ' Workforce expansion is needed when existing workers fall short of what the calculator
        ' says the station needs.
        If station("workexist") < station("calculator.workforces.need") And habitations Then
            hasExpanding = True
            habitations = True
        Else
            habitations = False
        End If
        ' The balance is taken per hour (3600) and keyed by ware id; a negative amount marks a
        ' ware the station consumes faster than it makes.
        Dim stationBalance As Collection = GetStationBalance(station, ui_draw.uiSortMethods.None, 3600, "id")
        If stationBalance IsNot Nothing And (resources Or storages) Then
            Dim neededStorages As New Collection
            If resources Then
                resources = False
                ' Each balance ware found in Wares has its transport recorded as a needed storage
                ' before the filter below, so a filtered-out ware still asks for its storage type.
                ' Storage needs come from here only when the resources check was requested.
                For Each stationWare As xml_node In stationBalance
                    Dim nodeWare As xml_node = Wares(stationWare("id"))
                    If nodeWare IsNot Nothing Then
                        Dim transport As String = nodeWare("transport")
                        If Not neededStorages.Contains(transport) Then neededStorages.Add(transport, transport)
                        If enabledResources IsNot Nothing Then
                            ' With a filter, only wares that are listed and enabled are checked;
                            ' unlisted wares and disabled ones are both skipped.
                            If (enabledResources.Contains(stationWare("id")) AndAlso Not enabledResources(stationWare("id"))("enabled")) Then Continue For
                            If Not enabledResources.Contains(stationWare("id")) Then Continue For
                        End If
                        ' Only a deficit ware that has factories, and so can be produced, counts
                        ' as a resource expansion.
                        If stationWare("amount") < 0 AndAlso nodeWare("factories") IsNot Nothing Then
                            hasExpanding = True
                            resources = True
                        End If
                    End If
                Next
            End If
            ' Transports named in the storages filter are needed even if no balance ware uses
            ' them.
            If enabledStorages IsNot Nothing Then
                For Each storageNode As xml_node In enabledStorages
                    If Not neededStorages.Contains(storageNode("id")) Then
                        neededStorages.Add(storageNode("id"), storageNode("id"))
                    End If
                Next
            End If
            If neededStorages.Count > 0 And storages Then
                storages = False
                Dim stationStorages As xml_node = Analyzer_Station_Storages(station, False)
                ' A station with no storage analysis needs storage unless a filter is given and
                ' none of its entries is enabled.
                If stationStorages Is Nothing Then
                    If enabledStorages IsNot Nothing Then
                        For Each storageNode As xml_node In enabledStorages
                            If storageNode("enabled") Then
                                hasExpanding = True
                                storages = True
                                Exit For
                            End If
                        Next
                    Else
                        hasExpanding = True
                        storages = True
                    End If
                Else
                    For Each transport As String In neededStorages
                        ' Condensate transport does not trigger a storage expansion here, and
                        ' transports disabled in the filter are skipped.
                        If transport = "condensate" Then Continue For
                        If enabledStorages IsNot Nothing AndAlso enabledStorages.Contains(transport) AndAlso Not enabledStorages(transport)("enabled") Then Continue For
                        ' A needed transport with no storage on the station triggers expansion at
                        ' once.
                        If Not stationStorages.Nodes.Contains(transport) Then
                            hasExpanding = True
                            storages = True
                            Exit For
                        ElseIf expandings IsNot Nothing AndAlso expandings("resources") IsNot Nothing AndAlso (expandings("resources").Nodes.Count = 0 Or Not expandings("resources.enabled")) AndAlso stationStorages.Nodes(transport)("limit_volume") < 1 Then
                            hasExpanding = True
                            storages = True
                            Exit For
                        End If
                    Next
                End If
            Else
                storages = False
            End If
        Else
            resources = False
            storages = False
        End If
        Return hasExpanding
    End Function
    ''' <summary>
    ''' Builds a new plan when expandings is Nothing, or refreshes the given one in place; ByRef
    ''' lets a new node reach the caller. The workforce section is created only with a new plan, so
    ''' its chosen method survives refreshes, while resources and storages are rebuilt each time.
    ''' Resources must run first because it fills neededStorages and reads the workforce method.
    ''' </summary>
    Public Sub GetStationExpanding(station As xml_node, ByRef expandings As xml_node)
        If station Is Nothing OrElse Not station("class") = "station" Then Return
        If expandings Is Nothing Then
            expandings = New xml_node("expandings")
            ExpandingWorkforce(station, expandings)
        End If
        Dim neededStorages As New Collection
        ExpandingResources(station, expandings, neededStorages)
        ExpandingStorages(expandings, neededStorages)
    End Sub
    Private Sub ExpandingWorkforce(station As xml_node, expandings As xml_node)
        ' An existing workforce section is kept as it is, including the method and flags the user
        ' set.
        If expandings("workforces") IsNot Nothing Then Return
        expandings.Nodes.Add(New xml_node("workforces"), "workforces")
        Dim expandingWorkforce As xml_node = expandings.Nodes("workforces")
        expandingWorkforce("id") = "workforces"
        expandingWorkforce("name") = "{1001,9415}" 'Workforce
        ' The amount is the shortfall, calculator need minus calculator maximum: 120 needed
        ' against 100 max gives 20.
        expandingWorkforce("amount") = station("calculator.workforces.need") - station("calculator.workforces.max")
        expandingWorkforce("enabled") = True
        Dim WareBusy As xml_node = Wares("workunit_busy")
        If WareBusy Is Nothing Then Return
        ' Each production entry of the workunit_busy ware becomes a selectable method keyed by its
        ' method id, listing only those primary inputs that have factories.
        For Each workUnit As xml_node In WareBusy.Nodes
            If workUnit.Name = "production" Then
                If workUnit("method") Is Nothing Or workUnit("primary") Is Nothing Then Stop
                expandingWorkforce.Nodes.Add(New xml_node("production"), workUnit("method"))
                Dim expandingProduction As xml_node = expandingWorkforce.Nodes(workUnit("method"))
                expandingProduction("id") = workUnit("method")
                expandingProduction("name") = workUnit("name")
                For Each ProcessingWare As xml_node In workUnit("primary").Nodes
                    Dim Resource As xml_node = Wares(ProcessingWare("ware"))
                    If Resource IsNot Nothing AndAlso Resource("factories") IsNot Nothing Then
                        Dim wareExpanding As New xml_node("ware")
                        wareExpanding("id") = Resource("id")
                        wareExpanding("name") = Resource("name")
                        wareExpanding("enabled") = True
                        expandingProduction.Nodes.Add(wareExpanding, wareExpanding("id"))
                    End If
                Next
            End If
        Next
        ' The method defaults to the race of the first workforce entry when a production exists
        ' for that race, otherwise to the first production listed. If workunit_busy is missing,
        ' the early return leaves no method, and ExpandingWares then returns without adding
        ' anything.
        Dim race As String = "default"
        If station("calculator.workforces") IsNot Nothing AndAlso station("calculator.workforces").Nodes.Count > 0 Then
            race = station("calculator.workforces").Nodes(1)("race")
        End If
        If expandingWorkforce.Nodes.Contains(race) Then
            expandingWorkforce("method") = race
        Else
            expandingWorkforce("method") = expandingWorkforce.Nodes(1)("id")
        End If
    End Sub
    Private Sub ExpandingResources(station As xml_node, expandings As xml_node, ByRef neededStorages As Collection)
        ' Without a calculated balance the existing resources section is left untouched.
        If station("calculator.balance") Is Nothing Then Return
        Dim race As String = "default"
        If expandings("workforces") IsNot Nothing Then race = expandings("workforces.method")
        Dim oldResources As xml_node = Nothing
        If expandings("resources") IsNot Nothing Then oldResources = expandings("resources")
        Dim newResources As New xml_node("resources")
        newResources("id") = "resources"
        newResources("name") = "{1001,46}" 'Resources
        ' The section's own enabled switch is carried over from the old plan, defaulting to True.
        If (oldResources Is Nothing OrElse oldResources("enabled") Is Nothing) Then
            newResources("enabled") = True
        Else
            newResources("enabled") = oldResources("enabled")
        End If
        ' The old resources section stays in expandings through both passes because ExpandingWares
        ' and ExpandingWareResources read prior choices from it; only afterwards is it swapped for
        ' the new one.
        ExpandingWares(expandings, station("calculator.balance").Nodes, newResources, race, neededStorages)
        ' Workforce wares are added second and tagged with ref "workforces"; wares already added
        ' from the balance are not duplicated.
        If expandings("workforces") IsNot Nothing AndAlso (expandings("workforces.enabled") And expandings("workforces.method") IsNot Nothing) Then
            Dim workforces As xml_node = expandings("workforces").Nodes(expandings("workforces.method"))
            ExpandingWares(expandings, workforces.Nodes, newResources, race, neededStorages, "workforces")
        End If
        expandings.RemoveSubNodes("resources")
        expandings.Nodes.Add(newResources, "resources")
    End Sub
    ''' <summary>
    ''' Adds each producible ware from refResources to resources, then expands its inputs. A ware
    ''' new to the plan gets the race-specific method, else "processing", else "default". A ware
    ''' known in the old plan keeps its enabled flag and method where still valid, and an enabled
    ''' value on the reference node takes precedence.
    ''' </summary>
    Private Sub ExpandingWares(expandings As xml_node, refResources As Collection, resources As xml_node, method As String, ByRef neededStorages As Collection, Optional ref As String = Nothing)
        If method Is Nothing AndAlso expandings("workforces.method") IsNot Nothing Then
            method = expandings("workforces.method")
        ElseIf method Is Nothing Then
            Return
        End If
        Dim oldResources As xml_node = Nothing
        If expandings("resources") IsNot Nothing Then oldResources = expandings("resources")
        For Each resource As xml_node In refResources
            Dim nodeWare As xml_node = Wares(resource("id"))
            If nodeWare Is Nothing Then Continue For
            Dim transport As String = nodeWare("transport")
            If Not neededStorages.Contains(transport) Then neededStorages.Add(transport, transport)
            ' A ware with a debit entry and a positive amount is in surplus and needs no
            ' expansion, though its transport was already recorded as needed.
            If resource("debit") IsNot Nothing AndAlso resource("amount") > 0 Then Continue For
            Dim wareId As String = nodeWare("id")
            If nodeWare("factories") Is Nothing Then Continue For
            Dim wareExpending As xml_node = Nothing
            If Not resources.Nodes.Contains(wareId) Then
                wareExpending = New xml_node("ware")
                wareExpending("id") = wareId
                wareExpending("name") = nodeWare("name")
                If oldResources Is Nothing OrElse Not oldResources.Nodes.Contains(wareId) Then
                    wareExpending("enabled") = True
                    Dim nodeMethod As xml_node = Nothing
                    If nodeWare.Nodes.Contains(method) Then
                        nodeMethod = nodeWare.Nodes(method)
                    Else
                        If nodeWare.Nodes.Contains("default") Then nodeMethod = nodeWare.Nodes("default")
                        If nodeWare.Nodes.Contains("processing") Then nodeMethod = nodeWare.Nodes("processing")
                    End If
                    wareExpending("method") = nodeMethod("method")
                ElseIf refResources.Contains(wareId) Then
                    If refResources(wareId)("enabled") IsNot Nothing Then
                        wareExpending("enabled") = refResources(wareId)("enabled")
                    Else
                        wareExpending("enabled") = oldResources.Nodes(wareId)("enabled")
                    End If
                    Dim productionMethod As String = oldResources.Nodes(wareId)("method")
                    ' The old method is reused only in the balance pass (ref Nothing) and only if
                    ' the ware still offers it; otherwise the race method is used, then "default".
                    If productionMethod IsNot Nothing AndAlso nodeWare.Nodes.Contains(productionMethod) And ref Is Nothing Then
                        wareExpending("method") = productionMethod
                    ElseIf nodeWare.Nodes.Contains(method) Then
                        wareExpending("method") = method
                    Else
                        wareExpending("method") = "default"
                    End If
                Else
                    wareExpending("enabled") = oldResources.Nodes(wareId)("enabled")
                    wareExpending("method") = oldResources.Nodes(wareId)("method")
                End If
                wareExpending("ref") = ref
                resources.Nodes.Add(wareExpending, wareId)
            End If
            ' Inputs are expanded even for a ware added in an earlier pass, so a ware reached from
            ' both the balance and the workforce list has its inputs visited twice; the Contains
            ' checks below keep entries from being duplicated.
            wareExpending = resources.Nodes(wareId)
            If wareExpending("enabled") Then ExpandingWareResources(expandings, resources, wareExpending, method, neededStorages)
        Next
    End Sub
    ''' <summary>
    ''' Walks the primary inputs of the ware's chosen method, or its default method, and adds each
    ''' producible input not yet in resources. It recurses only into newly added enabled inputs.
    ''' Example: if A needs B and B needs C, expanding A adds B, then B's recursion adds C; if C was
    ''' already present, it is neither re-added nor walked again, which also stops cycles.
    ''' </summary>
    Private Sub ExpandingWareResources(expandings As xml_node, resources As xml_node, resource As xml_node, method As String, ByRef neededStorages As Collection, Optional ref As String = Nothing)
        Dim oldResources As xml_node = Nothing
        If expandings("resources") IsNot Nothing Then oldResources = expandings("resources")
        Dim nodeWare As xml_node = Wares(resource("id"))
        Dim nodeMethod As xml_node = Nothing
        If nodeWare.Nodes.Contains(resource("method")) Then
            nodeMethod = nodeWare.Nodes(resource("method"))
        Else
            nodeMethod = nodeWare.Nodes("default")
        End If
        If nodeMethod Is Nothing OrElse nodeMethod("primary") Is Nothing Then Return
        For Each resourceProduition As xml_node In nodeMethod("primary").Nodes
            Dim nodeResource As xml_node = Wares(resourceProduition("ware"))
            Dim tranport As String = nodeResource("transport")
            ' Every input's transport is recorded, including inputs that cannot be produced and so
            ' get no entry.
            If Not neededStorages.Contains(tranport) Then neededStorages.Add(tranport, tranport)
            If nodeResource("factories") IsNot Nothing Then
                Dim wareExpending As xml_node = Nothing
                Dim subWareId As String = resourceProduition("ware")
                Dim isNewWare As Boolean = Not resources.Nodes.Contains(subWareId)
                If Not resources.Nodes.Contains(subWareId) Then
                    wareExpending = New xml_node("ware")
                    wareExpending("id") = subWareId
                    wareExpending("name") = nodeResource("name")
                    If oldResources Is Nothing OrElse Not oldResources.Nodes.Contains(subWareId) Then
                        wareExpending("enabled") = True
                        ' A new input takes the caller's race method when the ware offers it, else
                        ' "default"; an input known in the old plan keeps its old flag and method.
                        If nodeResource.Nodes.Contains(method) Then
                            wareExpending("method") = method
                        Else
                            wareExpending("method") = "default"
                        End If
                    Else
                        wareExpending("enabled") = oldResources.Nodes(subWareId)("enabled")
                        wareExpending("method") = oldResources.Nodes(subWareId)("method")
                    End If
                    wareExpending("ref") = ref
                    resources.Nodes.Add(wareExpending, subWareId)
                End If
                wareExpending = resources.Nodes(subWareId)
                If isNewWare AndAlso wareExpending("enabled") Then ExpandingWareResources(expandings, resources, wareExpending, method, neededStorages, ref)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Creates the storages section once, then replaces its storage list with one entry per needed
    ''' transport. Transports no longer needed disappear, a kept transport retains its enabled flag,
    ''' and new transports start enabled.
    ''' </summary>
    Private Sub ExpandingStorages(expandings As xml_node, neededStorages As Collection)
        If neededStorages Is Nothing OrElse neededStorages.Count = 0 Then Return
        Dim storages As xml_node = Nothing
        If expandings("storages") Is Nothing Then
            storages = New xml_node("storages")
            storages("name") = "{1001,3289}" 'Storages
            If storages("enabled") Is Nothing Then storages("enabled") = True
            ' races becomes the space-separated list of the storages_group build group, so entries
            ' r1 and r2 give "r1 r2", and race starts as the first entry.
            If BuildGroups IsNot Nothing AndAlso BuildGroups.Contains("storages_group") Then
                For Each race As String In BuildGroups("storages_group")
                    storages("races") = (storages("races") & " " & race).Trim()
                Next
                storages("race") = BuildGroups("storages_group")(1)
            End If
            expandings.Nodes.Add(storages, "storages")
        Else
            storages = expandings("storages")
        End If
        Dim expandingStorages As New Collection
        For Each transport As String In neededStorages
            Dim expandingStorage As New xml_node("storage")
            expandingStorage("id") = transport
            expandingStorage("name") = WaresDefaults("transports").Nodes(transport)("name")
            If storages.Nodes.Contains(transport) Then
                expandingStorage("enabled") = storages.Nodes(transport)("enabled")
            Else
                expandingStorage("enabled") = True
            End If
            expandingStorages.Add(expandingStorage, transport)
        Next
        ' Assigning a new collection replaces all previous storage entries at once.
        storages.Nodes = expandingStorages
    End Sub
End Module
