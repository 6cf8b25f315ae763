' Builds station loadout and build cost data from an xml_node tree. A station's "connections"
' children are build modules, resolved through GetMacro by their "macro" id, and each module's own
' "connections" children hold its installed turrets, missile turrets and shield generators.
' SetStationLoadoutItem matches an item's tags against every military slot of the matching type.
' It writes or removes the slot entries in a second pass, drops the "analyzer" node of each
' changed module and calls StationUpdate once. The cost functions build on each other:
' GetBuildmoduleBuildcost copies a module's buildcost, AddBuildmoduleMilitaryItems counts
' installed items by macro, and GetMilitaryItemBuildresources sums a ware's production resources.
' GetConnectionBuildcost and GetStationBuildcost merge these into one "buildcost" node keyed by
' resource id, with amounts multiplied by counts.
Partial Module module_Station
#Region "Station Loadout"

    ''' <summary>
    ''' Gets the missile tags of the station units and optionally collects the ammunition.
    ''' </summary>
    ''' <param name="station">The station.</param>
    ''' <param name="ammunition">The list to use as target for all ammunition items. If Nothing, no items are collected.</param>
    ''' <returns>The ammunition tags.</returns>
    Function GetStationAmmunitionTags(station As xml_node, Optional ammunition As Collection = Nothing) As String
        Dim ammunitionTags As String = ""
        ' A virtual connection puts "virtual" first, and each tag set is appended after a space,
        ' so a station with units tagged "a" and "b" gives "virtual a b" once the final Trim
        ' removes any leading space.
        If station("connection") = "virtual" Then ammunitionTags = "virtual"
        If station("units") IsNot Nothing Then
            For Each unit As xml_node In station("units").Nodes
                Dim unitMacro As xml_node = GetMacro(unit("macro"))
                If unitMacro IsNot Nothing Then
                    Dim amount As Integer = 0
                    ' A unit with no amount counts as zero, so it adds no tags but can still be
                    ' collected as ammunition below.
                    If unit("amount") IsNot Nothing Then amount = unit("amount")
                    If unitMacro("properties.missile.tags") IsNot Nothing Then
                        ' Tags are appended once per unit with a positive amount, and repeated tag
                        ' sets are not merged.
                        If amount > 0 Then ammunitionTags &= " " & unitMacro("properties.missile.tags")
                        If ammunition IsNot Nothing Then
                            Dim ammo As New xml_node(CStr(unitMacro("class")))
                            ammo("macro") = unit("macro")
                            ammo("name") = Languages.GetText(unitMacro("properties.identification.name"))
                            ' The reported "amount" is the larger of the ordered count and the
                            ' current count, while "properly" keeps the current count; for
                            ' example, order 5 and amount 8 give amount 8 and properly 8.
                            ammo("amount") = unit("order")
                            ammo("properly") = amount
                            If ammo("amount") < amount Then ammo("amount") = amount
                            ammunition.Add(ammo)
                        End If
                    End If
                End If
            Next
        End If
        Return ammunitionTags.Trim()
    End Function
    ''' <summary>
    ''' Sets an item to all matching slots of the station build modules.
    ''' </summary>
    ''' <param name="station">The station.</param>
    ''' <param name="item">The item to set. If Nothing, the matching slots are emptied.</param>
    ''' <param name="refTag">The slot reference, e.g. group.type.</param>
    Sub SetStationLoadoutItem(station As xml_node, item As xml_node, refTag As String)
        ' Nothing happens unless station and refTag are set and the station has at least one build
        ' module connection.
        If Not (station Is Nothing Or refTag Is Nothing) AndAlso station("connections") IsNot Nothing AndAlso station("connections").Nodes.Count <> 0 Then
            Dim loadoutstopwatch As New Stopwatch : loadoutstopwatch.Start()
            Dim changes As New Collection
            ' The ammunition tags are computed once and passed to GetBuildmoduleLoadoutInfo for
            ' every distinct module.
            Dim ammunitionTags As String = GetStationAmmunitionTags(station)
            ' refTag must contain a dot, and the part after the first dot selects military groups
            ' by their "type"; for "x.y" the type is "y".
            Dim slotType As String = refTag.Split("."c)(1)
            Dim slotGroup As String = refTag.Split("."c)(0)
            ' With no item, entries named "empty" are queued, and the apply pass below treats that
            ' name as removing the slot's current entry.
            Dim itemName As String = "empty"
            Dim itemMacro As String = "empty"
            If item IsNot Nothing Then
                itemName = item.Name
                itemMacro = item("macro")
            End If
            For Each buildmodule As xml_node In station("connections").Nodes
                ' Changes are keyed by module macro, so modules that share a macro are computed
                ' once and all receive the same change set in the second pass.
                If Not changes.Contains(buildmodule("macro")) Then
                    GetBuildmoduleLoadoutInfo(buildmodule, Nothing, ammunitionTags)
                    Dim buildmacro As xml_node = GetMacro(buildmodule("macro"))
                    If buildmacro IsNot Nothing Then
                        Dim military As xml_node = GetComponentMilitary(buildmacro("component.ref"))
                        If military IsNot Nothing AndAlso military.Nodes.Count <> 0 Then
                            Dim moduleChanges As New Collection
                            For Each militaryGroup As xml_node In military.Nodes
                                ' The "statistics" child is not a slot group, and only groups
                                ' whose type equals the type part of refTag are considered.
                                If militaryGroup.Name <> "statistics" AndAlso militaryGroup("type") = slotType Then
                                    For Each slot As xml_node In militaryGroup.Nodes
                                        Dim slotTags As String = ""
                                        ' The slot's tags are joined with single spaces so they
                                        ' can be compared against the item's tag string.
                                        For Each tag As String In slot("tags")
                                            If slotTags.Length = 0 Then
                                                slotTags = tag
                                            Else
                                                slotTags = slotTags & " " & tag
                                            End If
                                        Next
                                        If item IsNot Nothing Then
                                            Dim equipmentGroup As xml_node = Nothing
                                            ' Only turrets, missile turrets and shield generators
                                            ' have an equipment group; for any other item name
                                            ' every slot is skipped, and nothing changes.
                                            If item.Name = "turret" Or item.Name = "missileturret" Then
                                                equipmentGroup = Equipment("turrets")
                                            ElseIf item.Name = "shieldgenerator" Then
                                                equipmentGroup = Equipment("shields")
                                            End If
                                            If equipmentGroup Is Nothing Then Continue For
                                            Dim equipmentItem As xml_node = Nothing
                                            ' Each category of the group is searched for the
                                            ' item's macro, and the first category that holds it
                                            ' supplies the equipment entry.
                                            For Each equipmentCategory As xml_node In equipmentGroup.Nodes
                                                If equipmentCategory.Nodes.Contains(item("macro")) Then
                                                    equipmentItem = equipmentCategory.Nodes(item("macro"))
                                                    Exit For
                                                End If
                                            Next
                                            Dim equipmentTags As String = equipmentItem("component.tags")
                                            ' A slot is kept only if the item's component tags are
                                            ' compatible with the slot's tags, using the same
                                            ' extra tag string and flag as the clearing branch.
                                            If Not IsEquipmentCompatible(slotTags, equipmentTags, "platformcollision component combat", False) Then Continue For
                                        Else
                                            ' When clearing, the dots of refTag become spaces so
                                            ' the group and type act as the tags to match, e.g.
                                            ' "x.y" becomes "x y".
                                            Dim refTags As String = Replace(refTag, ".", " ")
                                            If Not IsEquipmentCompatible(slotTags, refTags, "platformcollision component combat", False) Then Continue For
                                        End If
                                        Dim connectionName As String = slot("connection")
                                        Dim newItem As New xml_node(itemName)
                                        newItem("connection") = connectionName
                                        newItem("macro") = itemMacro
                                        ' Entries are keyed by connection name so the apply pass
                                        ' can find and replace the module's existing entry for the
                                        ' same slot.
                                        moduleChanges.Add(newItem, connectionName)
                                    Next
                                End If
                            Next
                            ' Modules with no matching slot get no entry and are left untouched by
                            ' the apply pass.
                            If moduleChanges.Count <> 0 Then changes.Add(moduleChanges, buildmodule("macro"))
                        End If
                    End If
                End If
            Next
            ' The second pass applies the collected changes only after every module has been
            ' examined.
            If changes.Count > 0 Then
                Dim changed As Boolean = False
                For Each buildmodule As xml_node In station("connections").Nodes
                    If changes.Contains(buildmodule("macro")) Then
                        ' A module that had no installed items gets an empty "connections" node
                        ' before any entry is added.
                        If buildmodule("connections") Is Nothing Then buildmodule.Nodes.Add(New xml_node("connections"))
                        Dim moduleChanged As Boolean = False
                        Dim connections As Collection = buildmodule("connections").Nodes
                        Dim moduleChanges As Collection = changes(buildmodule("macro"))
                        For Each change As xml_node In moduleChanges
                            Dim connectionName As String = change("connection")
                            ' Any existing entry for the slot is removed first, so the slot holds
                            ' at most one item and the keyed Add below cannot clash.
                            If connections.Contains(connectionName) Then
                                connections.Remove(connectionName)
                                moduleChanged = True
                            End If
                            ' "empty" changes end after the removal, while real items are added
                            ' under the slot's connection name, and both count as a change.
                            If change.Name <> "empty" Then
                                connections.Add(change, connectionName)
                                moduleChanged = True
                            End If
                        Next
                        ' A module whose last entry was removed loses its empty "connections"
                        ' node, so it looks the same as a module that never had items.
                        If connections.Count = 0 Then buildmodule.RemoveSubNodes(New String() {"connections"})
                        If moduleChanged Then
                            ' Only modified modules lose their "analyzer" node, and StationUpdate
                            ' is called once after all modules, not once per module.
                            buildmodule.RemoveSubNodes(New String() {"analyzer"})
                            changed = True
                        End If
                    End If
                Next
                If changed Then StationUpdate(station, True, True, True)
            End If
            loadoutstopwatch.Stop()
        End If
    End Sub
    ''' <summary>
    ''' Gets the build module buildcosts.
    ''' </summary>
    ''' <param name="connectionId">The id of the connection.</param>
    ''' <returns>The build costs.</returns>
    Function GetBuildmoduleBuildcost(connectionId As String) As xml_node
        ' Returns Nothing for a missing id, an unknown macro or a macro without a "buildcost"
        ' node.
        If connectionId Is Nothing Then Return Nothing
        Dim buildmacro = GetMacro(connectionId)
        If buildmacro Is Nothing Then Return Nothing
        Dim buildcost As xml_node = Nothing
        If buildmacro("buildcost") IsNot Nothing Then
            buildcost = New xml_node("buildcost")
            For Each n As xml_node In buildmacro("buildcost").Nodes
                Dim n2 = n.Clone(True, True)
                ' Each resource entry is cloned and keyed by its "id", so callers can look up and
                ' add to amounts per resource.
                buildcost.Nodes.Add(n2, n2("id"))
            Next
            ' The build time is copied onto the new node, where GetStationBuildcost reads it as
            ' the module's time.
            buildcost("time") = buildmacro("buildcost.time")
        End If
        Return buildcost
    End Function
    ''' <summary>
    ''' Adds the military items from a station connection to a list.
    ''' </summary>
    ''' <param name="connection">The connection.</param>
    ''' <param name="militaryItems">The list to use as target for all military items. If Nothing, then a new list is created.</param>
    Sub AddBuildmoduleMilitaryItems(ByVal connection As xml_node, ByRef militaryItems As Collection)
        ' The list is ByRef so a newly created collection reaches the caller, and repeated calls
        ' with the same list build up counts across modules.
        If militaryItems Is Nothing Then militaryItems = New Collection
        If connection("connections") IsNot Nothing Then
            For Each car As xml_node In connection("connections").nodes
                If car("macro") IsNot Nothing Then
                    ' Only string macro values are counted, and only turret, missile turret and
                    ' shield generator entries.
                    If TypeOf (car("macro")) Is String Then
                        Select Case car.name
                            Case "turret", "missileturret", "shieldgenerator"
                                Dim dupl As xml_node = Nothing
                                ' Items are keyed by macro, so three slots holding the same turret
                                ' macro collapse into one node whose amount reaches 3.
                                If militaryItems.Contains(CStr(car("macro"))) Then
                                    dupl = militaryItems.Item(car("macro"))
                                Else
                                    dupl = New xml_node(car.name)
                                    dupl("macro") = car("macro")
                                    militaryItems.Add(dupl, car("macro"))
                                End If
                                dupl("amount") += 1
                        End Select
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Gets the build resources of a military item.
    ''' </summary>
    ''' <param name="macroId">The macro id of the military item.</param>
    ''' <returns>The build resources.</returns>
    Function GetMilitaryItemBuildresources(macroId As String) As xml_node
        ' The ware is looked up by the item's macro, and Nothing is returned when there is none or
        ' when it has no "default" child.
        Dim componentWare = GetWareByRef(macroId)
        If componentWare Is Nothing Then Return Nothing
        Dim buildcost As xml_node = Nothing
        Dim buildcostcomponent As xml_node = CType(componentWare.Nodes("default"), xml_node)
        If buildcostcomponent IsNot Nothing Then
            buildcost = New xml_node("buildcost")
            For Each buildcomponentEntry As xml_node In buildcostcomponent.Nodes
                ' Each entry under "default" lists wares, and the same ware id across entries is
                ' merged into one node.
                For Each buildcomponentEntry_ware As xml_node In buildcomponentEntry.Nodes
                    Dim foundWare As xml_node = Nothing
                    Dim foundId As String = buildcomponentEntry_ware("ware")
                    If buildcost.Nodes.Contains(foundId) Then
                        foundWare = CType(buildcost.Nodes(foundId), xml_node)
                    Else
                        ' On the first sight of a ware id, its translated name and every price
                        ' attribute are copied, with an attribute "x" stored as "price_x".
                        Dim dupl = CType(Wares(foundId), xml_node)
                        foundWare = New xml_node("ware")
                        foundWare("id") = foundId
                        foundWare("name") = Languages.GetText(dupl("name"))
                        For Each a As xml_attribute In dupl("price").attributes
                            foundWare("price_" + a.Name) = a.Value
                        Next
                        buildcost.Nodes.Add(foundWare, foundId)
                    End If
                    ' Amounts add up across all entries; for example, 2 of a ware in one entry and
                    ' 3 in another give 5.
                    foundWare("amount") += buildcomponentEntry_ware("amount")
                Next
            Next
        End If
        Return buildcost
    End Function
    ''' <summary>
    ''' Gets the build resources using a connection ware.
    ''' </summary>
    ''' <param name="buildmodule">The build module.</param>
    ''' <returns>The build resources.</returns>
    Function GetConnectionBuildcost(ByVal buildmodule As xml_node) As xml_node
        ' Returns Nothing for a missing module or one whose macro has no buildcost, so military
        ' items are only ever added on top of a module's own cost.
        If buildmodule Is Nothing Then Return Nothing
        Dim buildcost As xml_node = GetBuildmoduleBuildcost(buildmodule("macro"))
        If buildcost Is Nothing Then Return Nothing
        Dim militaryItems As New Collection
        AddBuildmoduleMilitaryItems(buildmodule, militaryItems)
        For Each militaryItem As xml_node In militaryItems
            Dim buildcostMilitaryItem = GetMilitaryItemBuildresources(militaryItem("macro"))
            If buildcostMilitaryItem IsNot Nothing Then
                For Each buildresource As xml_node In buildcostMilitaryItem.Nodes
                    Dim buildresourceid As String = buildresource("id")
                    If Not buildcost.Nodes.Contains(buildresourceid) Then
                        Dim m = buildresource.Clone(True, True)
                        ' Per-item resources are multiplied by the installed count; a turret
                        ' needing 4 of a ware and installed twice adds 8.
                        m("amount") = buildresource("amount") * militaryItem("amount")
                        buildcost.Nodes.Add(m, buildresourceid)
                    Else
                        Dim m As xml_node = buildcost.Nodes(buildresourceid)
                        ' A resource that the module or an earlier item already needs is increased
                        ' in place instead of getting a second entry.
                        m("amount") += buildresource("amount") * militaryItem("amount")
                    End If
                Next
            End If
        Next
        Return buildcost
    End Function
    ''' <summary>
    ''' Gets the build resources using the installed build modules.
    ''' </summary>
    ''' <param name="station">The station.</param>
    ''' <returns>The build resources.</returns>
    Function GetStationBuildcost(ByVal station As xml_node) As xml_node
        If station Is Nothing Then Return Nothing
        Dim buildstopwatch As New Stopwatch : buildstopwatch.Start()
        Dim buildmodules As New Collection
        Dim buildresources As New Collection
        Dim buildcost As xml_node = Nothing
        If station("connections") IsNot Nothing Then
            For Each connection As xml_node In station("connections").Nodes
                ' Connections whose "enabled" value converts to False are skipped for both module
                ' cost and military items.
                If Not CBool(Not connection("enabled")) Then
                    Dim buildmodulerefrence As String = connection("macro")
                    ' Module costs are grouped by macro: the first occurrence starts at amount 1
                    ' and each repeat adds 1, so two identical modules are priced once with amount
                    ' 2.
                    If Not buildmodules.Contains(buildmodulerefrence) Then
                        Dim buildmoduleResource = GetBuildmoduleBuildcost(buildmodulerefrence)
                        If buildmoduleResource IsNot Nothing Then
                            buildmoduleResource("amount") = 1
                            buildmodules.Add(buildmoduleResource, buildmodulerefrence)
                        End If
                    Else
                        Dim m = buildmodules.Item(buildmodulerefrence)
                        m("amount") += 1
                    End If
                    ' Military items are collected even from modules whose macro has no buildcost,
                    ' and the counts gather in one list across all modules.
                    AddBuildmoduleMilitaryItems(connection, buildresources)
                End If
            Next
        End If
        ' If no enabled module has a buildcost, Nothing is returned even when military items are
        ' installed.
        If buildmodules.Count > 0 Then
            For Each militaryItem As xml_node In buildresources
                Dim buildcostMilitaryItem = GetMilitaryItemBuildresources(militaryItem("macro"))
                If buildcostMilitaryItem IsNot Nothing Then
                    For Each buildresource As xml_node In buildcostMilitaryItem.Nodes
                        ' Item resources are multiplied by the installed count and the item's
                        ' amount is set to 1, so the merge loop below treats it like a module used
                        ' once; for example, 3 turrets needing 2 of a ware become 6 at amount 1.
                        buildresource("amount") = buildresource("amount") * militaryItem("amount")
                    Next
                    buildcostMilitaryItem("amount") = 1
                    buildmodules.Add(buildcostMilitaryItem, militaryItem("macro"))
                End If
            Next
            buildcost = New xml_node("buildcost")
            For Each buildmodule As xml_node In buildmodules
                ' Total time adds each module's time times its count, e.g. two modules with time
                ' 30 add 60.
                buildcost("time") += buildmodule("time") * buildmodule("amount")
                For Each buildmodulecomponent As xml_node In buildmodule.Nodes
                    Dim buildcomponentId As String = buildmodulecomponent("id")
                    If Not buildcost.Nodes.Contains(buildcomponentId) Then
                        Dim m = buildmodulecomponent.Clone(True, True)
                        ' Each resource amount is scaled by the module's count and merged by id,
                        ' so a ware needed by several modules and items appears once with the
                        ' summed amount.
                        m("amount") = buildmodulecomponent("amount") * buildmodule("amount")
                        buildcost.Nodes.Add(m, buildcomponentId)
                    Else
                        Dim m As xml_node = buildcost.Nodes(buildcomponentId)
                        m("amount") += buildmodulecomponent("amount") * buildmodule("amount")
                    End If
                Next
            Next
        End If
        buildstopwatch.Stop()
        Dim buildtime = buildstopwatch.ElapsedMilliseconds
        Return buildcost
    End Function
#End Region

End Module
