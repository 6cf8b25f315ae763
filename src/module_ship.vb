''' <summary>
''' Holds the ship catalogue read from the game's ship macros, the equipment that fits ships
''' (engines, thrusters, shields) and the ship defaults, and the functions that describe a ship:
''' catalogue ships for the Ships tab and the planner, and the ships of an imported savegame for
''' the complex list, the map and the diplomacy tab. load_Ships must run after the wares and
''' factions are loaded.
''' </summary>
Module module_ship

#Region "Variables"

    ''' <summary>
    ''' Catalogue ships keyed by macro name. Each is the ship macro ("name" = macro name, "class",
    ''' properties) with a "connections" child built from its component (one node per connection
    ''' that has tags, a mounted part as a "macro" child with "ref", a virtual thruster
    ''' connection), an "equipments" child (turrets, weapons, shields, engines: name, tags, group,
    ''' x, y, z of each slot), the "ware" id that sells it and the "licenses" (owner factions of
    ''' that ware, keyed by faction id).
    ''' </summary>
    Public Ships As Collection
    ''' <summary>
    ''' The ship defaults (classes: caption per ship type; groups: caption per ship class) plus
    ''' "engines", "thrusters" and "shields", each with one child per mount size (small, medium,
    ''' large, extralarge, special) holding the part macros keyed by macro name.
    ''' </summary>
    Public ShipResources As xml_node
    ''' <summary>
    ''' Subordinate group assignments of the savegame format keyed by id, each with its caption
    ''' "name".
    ''' </summary>
    Public Assignments As Collection

    Private ReadOnly mMountSizes As String() = {"extralarge", "large", "medium", "small"}

#End Region

#Region "Loading"

    ''' <summary>
    ''' Reads the ship defaults, then every equipment macro (engine_, thruster_, shield_, turret_)
    ''' and every ship macro (ship_, spacesuit_) listed in main.Macros. Shields and turrets also go
    ''' into module_complex.Equipment, where the station loadout looks them up. Each ship's ware
    ''' gets the ship's class, which sets it apart as a ship in the ware list. Returns False when
    ''' the defaults or the macro index are missing.
    ''' </summary>
    Public Function load_Ships() As Boolean

        If Ships Is Nothing Then Ships = New Collection
        Ships.Clear()

        Dim rules As New xml_rules("defaults")
        rules.Collector = {"assignments", "groups"}
        Dim defaults As Collection = parse_xml_data(My.Resources.ships_defaults, rules, Nothing)
        If defaults Is Nothing OrElse defaults.Count = 0 Then Return False
        ShipResources = defaults(1)
        If ShipResources("assignments") IsNot Nothing Then
            Assignments = ShipResources("assignments").Nodes
        Else
            Assignments = New Collection
        End If

        If main.Macros Is Nothing Then Return False

        For Each group As String In {"engines", "thrusters", "shields"}
            Dim resource As New xml_node(group)
            For Each size As String In {"small", "medium", "large", "extralarge", "special"}
                resource.Nodes.Add(New xml_node(size), size)
            Next
            ShipResources.Nodes.Add(resource, group)
        Next
        For Each group As String In {"shields", "turrets"}
            If module_complex.Equipment(group) Is Nothing Then module_complex.Equipment.Nodes.Add(New xml_node(group), group)
            For Each size As String In mMountSizes
                If module_complex.Equipment(group & "." & size) Is Nothing Then module_complex.Equipment(group).Nodes.Add(New xml_node(size), size)
            Next
        Next

        Dim partRules As New xml_rules("macro")
        partRules.SkipNodes = {"properties.effects", "properties.sounds"}
        Dim componentRules As New xml_rules("component")
        componentRules.Collector = {"connections"}

        ' Parts first, so that nothing below depends on their order in the index.
        For Each entry As xml_node In main.Macros
            Dim name As String = entry("name")
            If name Is Nothing Then Continue For
            Dim group As String = Nothing
            If name.StartsWith("engine_") Then group = "engines"
            If name.StartsWith("thruster_") Then group = "thrusters"
            If name.StartsWith("shield_") Then group = "shields"
            If name.StartsWith("turret_") Then group = "turrets"
            If group Is Nothing Then Continue For

            Dim part As xml_node = main.data_Macro_Load(name, partRules)
            If part Is Nothing OrElse part("component.ref") Is Nothing Then Continue For
            Dim component As xml_node = main.data_Component_Load(part("component.ref"), componentRules)
            Dim tags As String = GetComponentTags(component)
            If tags Is Nothing Then Continue For
            part("component.tags") = tags

            Dim size As String = GetMountSize(tags)
            If group = "turrets" Or group = "shields" Then
                ' The station's turret and shield lists look the part's ware up by its component.ref.
                Dim ware As xml_node = module_ware.GetWareByRef(name)
                If ware IsNot Nothing Then part("component.ref") = ware("id")
                If size <> "special" AndAlso Not module_complex.Equipment(group & "." & size).Nodes.Contains(name) Then
                    module_complex.Equipment(group & "." & size).Nodes.Add(part, name)
                End If
                If group = "turrets" Then Continue For
                part = part.Clone(True, True)
            End If
            part("tag") = group
            If Not ShipResources(group & "." & size).Nodes.Contains(name) Then ShipResources(group & "." & size).Nodes.Add(part, name)
        Next

        Dim shipRules As New xml_rules("macro")
        shipRules.SkipNodes = {"properties.explosiondamage", "properties.effects", "properties.sounds"}
        shipRules.Collector = {"connections"}

        For Each entry As xml_node In main.Macros
            Dim name As String = entry("name")
            If name Is Nothing OrElse Not (name.StartsWith("ship_") Or name.StartsWith("spacesuit_")) Then Continue For
            If Ships.Contains(name) Then Continue For

            Dim ship As xml_node = main.data_Macro_Load(name, shipRules)
            If ship Is Nothing Then Continue For
            Dim shipClass As String = ship("class")
            If shipClass Is Nothing OrElse Not (shipClass.StartsWith("ship_") Or shipClass = "spacesuit") Then Continue For

            Dim component As xml_node = Nothing
            If ship("component.ref") IsNot Nothing Then component = main.data_Component_Load(ship("component.ref"), componentRules)
            SetShipConnections(ship, component)

            ' The ware that sells the ship names its owners, who may build it.
            Dim ware As xml_node = module_ware.GetWareByRef(name)
            If ware IsNot Nothing Then
                ship("ware") = ware("id")
                ware("class") = shipClass
                Dim licenses As New xml_node("licenses")
                Dim owners As Object = ware.GetNodes("owner", True)
                If owners IsNot Nothing Then
                    For Each owner As xml_node In owners
                        Dim faction As String = owner("faction")
                        If faction IsNot Nothing AndAlso Not licenses.Nodes.Contains(faction) Then
                            Dim licence As New xml_node("licence")
                            licence("faction") = faction
                            licenses.Nodes.Add(licence, faction)
                        End If
                    Next
                End If
                ship.Nodes.Add(licenses)
            End If

            ' A ship from an extension counts for it, and the extension filter finds it by "patch".
            Dim patch As String = entry("patch")
            If patch IsNot Nothing AndAlso patch.Length <> 0 AndAlso ext.Extensions IsNot Nothing AndAlso ext.Extensions.Contains(patch) Then
                CType(ext.Extensions(patch), ext.Extension).Data("ships") += 1
                ship("patch") = patch
            End If

            SetShipStatisticsMax(ship)
            Ships.Add(ship, name)
        Next

        Return True

    End Function

    ''' <summary>
    ''' Sets properties.statistics.max of a catalogue ship, the best figures it can reach, which
    ''' the ship comparison scales its bars to: engine.forward (speed with the strongest fitting
    ''' engines), acceleration and boost, travel with the engines of the best travel speed;
    ''' engine.yaw, pitch and roll with the strongest fitting thruster, in radians per second (the
    ''' comparison turns them into degrees); capacity.crew (the capacity + 1 that it draws),
    ''' container, solid, liquid, condensate, ship_s and ship_m.
    ''' </summary>
    Private Sub SetShipStatisticsMax(ship As xml_node)
        If ship("properties") Is Nothing Then Exit Sub
        Dim equipment As xml_node = GetShipEquipment(ship)
        Dim engine As New xml_node("engine")
        Dim capacity As New xml_node("capacity")

        If equipment("engines") IsNot Nothing Then
            Dim mount As xml_node = equipment("engines").Nodes(1)
            Dim best As xml_node = GetBestPart("engines", mount.Name, ship, "properties.thrust.forward")
            Dim drag As Single = Val(ship("properties.physics.drag.forward"))
            If best IsNot Nothing AndAlso drag <> 0 Then
                Dim thrust As Single = Val(best("properties.thrust.forward")) * mount("count")
                engine("forward") = CInt(thrust / drag)
                If Val(ship("properties.physics.mass")) <> 0 Then engine("acceleration") = CInt(thrust / Val(ship("properties.physics.mass")))
                engine("boost") = CInt(thrust / drag * Val(best("properties.boost.thrust")))
                Dim fastest As xml_node = GetBestPart("engines", mount.Name, ship, "properties.thrust.forward", "properties.travel.thrust")
                engine("travel") = CInt(Val(fastest("properties.thrust.forward")) * mount("count") / drag * Val(fastest("properties.travel.thrust")))
            End If
        End If
        If equipment("thrusters") IsNot Nothing Then
            Dim best As xml_node = GetBestPart("thrusters", equipment("thrusters").Nodes(1).Name, ship, "properties.thrust.yaw")
            If best IsNot Nothing Then
                For Each axis As String In {"yaw", "pitch", "roll"}
                    Dim drag As Single = Val(ship("properties.physics.drag." & axis))
                    If drag <> 0 Then engine(axis) = Val(best("properties.thrust." & axis)) / drag * Math.PI / 180
                Next
            End If
        End If

        capacity("crew") = CLng(Val(ship("properties.people.capacity"))) + 1
        For Each category As String In {"cargo", "docks"}
            If equipment(category) Is Nothing Then Continue For
            For Each node As xml_node In equipment(category).Nodes
                capacity(node.Name) = node("value")
            Next
        Next

        Dim statistics As New xml_node("statistics")
        Dim max As New xml_node("max")
        max.Nodes.Add(engine)
        max.Nodes.Add(capacity)
        statistics.Nodes.Add(max)
        ship("properties").Nodes.Add(statistics)
    End Sub

    ''' <summary>
    ''' The part of ShipResources(group.size) with the highest value (times factor, when given) that
    ''' fits one of the ship's connections of that group, or Nothing.
    ''' </summary>
    Private Function GetBestPart(group As String, size As String, ship As xml_node, value As String, Optional factor As String = Nothing) As xml_node
        If ShipResources(group & "." & size) Is Nothing Then Return Nothing
        Dim figure = Function(part As xml_node) Val(part(value)) * If(factor Is Nothing, 1, Val(part(factor)))
        Dim kind As String = Left(group, group.Length - 1)
        Dim best As xml_node = Nothing
        For Each part As xml_node In ShipResources(group & "." & size).Nodes
            For Each connection As xml_node In ship("connections").Nodes
                Dim tags As String = connection("tags")
                If Not Split(tags, " ").Contains(kind) Then Continue For
                If Not IsEquipmentCompatible(tags, part("component.tags"), "platformcollision component hittable unhittable venture", True) Then Continue For
                If best Is Nothing OrElse figure(part) > figure(best) Then best = part
                Exit For
            Next
        Next
        Return best
    End Function

    ''' <summary>
    ''' The tags of the component's own connection (the one tagged "component"), trimmed; Nothing
    ''' when the component has none.
    ''' </summary>
    Private Function GetComponentTags(component As xml_node) As String
        If component Is Nothing OrElse component("connections") Is Nothing Then Return Nothing
        For Each connection As xml_node In component("connections").Nodes
            Dim tags As String = connection("tags")
            If tags IsNot Nothing AndAlso Split(tags, " ").Contains("component") Then Return tags.Trim
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The first mount size word found among the tags: extralarge, large, medium or small, else
    ''' "special".
    ''' </summary>
    Private Function GetMountSize(tags As String) As String
        If tags Is Nothing Then Return "special"
        Dim words As String() = Split(tags, " ")
        For Each size As String In mMountSizes
            If words.Contains(size) Then Return size
        Next
        Return "special"
    End Function

    ''' <summary>
    ''' Replaces the macro's connections with the component's tagged connections. A part the macro
    ''' mounts on a connection (macro connection ref = component connection name) becomes its
    ''' "macro" child. The thruster mount named in properties.thruster.tags is added as a virtual
    ''' connection. Weapon, turret, shield and engine slots are also listed under "equipments".
    ''' </summary>
    Private Sub SetShipConnections(ship As xml_node, component As xml_node)

        Dim mounted As New Collection
        If ship("connections") IsNot Nothing Then
            For Each macroConnection As xml_node In ship("connections").Nodes
                Dim ref As String = macroConnection("ref")
                If ref IsNot Nothing AndAlso macroConnection("macro") IsNot Nothing AndAlso Not mounted.Contains(ref) Then mounted.Add(macroConnection("macro"), ref)
            Next
            ship.RemoveSubNodes({"connections"})
        End If

        Dim connections As New xml_node("connections")
        Dim equipments As New xml_node("equipments")
        For Each kind As String In {"turrets", "weapons", "shields", "engines"}
            equipments.Nodes.Add(New xml_node(kind), kind)
        Next

        If component IsNot Nothing AndAlso component("connections") IsNot Nothing Then
            For Each source As xml_node In component("connections").Nodes
                Dim name As String = source("name")
                Dim tags As String = source("tags")
                If name Is Nothing Or tags Is Nothing Then Continue For
                If connections.Nodes.Contains(name) Then Continue For

                Dim connection As New xml_node("connection")
                connection("name") = name
                connection("tags") = tags.Trim
                If mounted.Contains(name) Then
                    Dim part As New xml_node("macro")
                    part("ref") = CType(mounted(name), xml_node)("ref")
                    connection.Nodes.Add(part)
                End If
                connections.Nodes.Add(connection, name)

                Dim words As String() = Split(tags, " ")
                Dim kind As String = Nothing
                If words.Contains("turret") Then
                    kind = "turrets"
                ElseIf words.Contains("weapon") Then
                    kind = "weapons"
                ElseIf words.Contains("shield") Then
                    kind = "shields"
                ElseIf words.Contains("engine") Then
                    kind = "engines"
                End If
                If kind IsNot Nothing Then
                    Dim slot As New xml_node("slot")
                    slot("name") = name
                    slot("tags") = tags.Trim
                    If source("group") IsNot Nothing Then slot("group") = source("group")
                    slot("x") = Val(source("offset.position.x"))
                    slot("y") = Val(source("offset.position.y"))
                    slot("z") = Val(source("offset.position.z"))
                    equipments(kind).Nodes.Add(slot, name)
                End If
            Next
        End If

        If ship("properties.thruster.tags") IsNot Nothing Then
            Dim thruster As New xml_node("connection")
            thruster("name") = "con_thruster"
            thruster("tags") = "thruster " & CStr(ship("properties.thruster.tags")).Trim
            thruster("virtual") = 1
            connections.Nodes.Add(thruster, "con_thruster")
        End If

        ship.Nodes.Add(connections)
        ship.Nodes.Add(equipments)

    End Sub

#End Region

#Region "Catalogue ships"

    ''' <summary>
    ''' The catalogue ship of the macro, or Nothing.
    ''' </summary>
    Public Function GetShip(macro As String) As xml_node
        If macro Is Nothing OrElse Ships Is Nothing OrElse Not Ships.Contains(macro) Then Return Nothing
        Return Ships(macro)
    End Function

    ''' <summary>
    ''' A working copy of a catalogue ship for the ship properties page: "macro" names the
    ''' catalogue ship and "key" makes the copy unique.
    ''' </summary>
    Public Function PrepareShip(ship As xml_node) As xml_node
        If ship Is Nothing Then Return Nothing
        Dim result As xml_node = ship.Clone(True, True)
        result.Name = "ship"
        result("macro") = ship("name")
        result("key") = GetNewKey()
        Return result
    End Function

    ''' <summary>
    ''' Returns the prestige of the ship macro, or Nothing when it has none. withLevel adds the
    ''' level text, using the bands of the diplomacy page (50 and above, 1 to 49, 0 and below).
    ''' </summary>
    Public Function GetShipPrestige(macro As String, Optional withLevel As Boolean = False) As String
        Dim ship As xml_node = GetShip(macro)
        If ship Is Nothing OrElse ship("properties.ship.prestige") Is Nothing Then Return Nothing
        Dim prestige As Integer = CInt(ship("properties.ship.prestige"))
        Dim result As String = prestige.ToString
        If withLevel Then result &= " (" & module_diplomacy.GetPrestigeInfo(prestige) & ")"
        Return result
    End Function

    ''' <summary>
    ''' True when a part with componentTags fits a connection with connectionTags. The words of
    ''' ignoredTags are left out on both sides. With allComponentTags every tag of the part must
    ''' be a tag of the connection (a ship slot takes only parts made for it); without, every tag
    ''' of the connection must be a tag of the part (a station slot or group such as "turret
    ''' medium" takes any part that has those tags).
    ''' </summary>
    Public Function IsEquipmentCompatible(connectionTags As String, componentTags As String, Optional ignoredTags As String = Nothing, Optional allComponentTags As Boolean = True) As Boolean
        If connectionTags Is Nothing Or componentTags Is Nothing Then Return False
        Dim ignored As String() = Split(If(ignoredTags, ""), " ")
        Dim connectionWords As New List(Of String)
        For Each word As String In Split(connectionTags.Trim, " ")
            If word.Length <> 0 AndAlso Not ignored.Contains(word) Then connectionWords.Add(word)
        Next
        Dim componentWords As New List(Of String)
        For Each word As String In Split(componentTags.Trim, " ")
            If word.Length <> 0 AndAlso Not ignored.Contains(word) Then componentWords.Add(word)
        Next
        If allComponentTags Then
            Return componentWords.Count <> 0 AndAlso componentWords.All(Function(word) connectionWords.Contains(word))
        End If
        Return connectionWords.Count <> 0 AndAlso connectionWords.All(Function(word) componentWords.Contains(word))
    End Function

    ''' <summary>
    ''' Groups ships (catalogue ships, or ship wares from the ware list) by class, in the order of
    ''' the "groups" defaults; a class without a default gets its own group at the end. Each group
    ''' is a uiGROUP whose Tag is a node named after the class with the caption "name". Items are
    ''' ordered by ui_draw.uiSORT_METHOD (translated name, or id), filtered with the mask; groups
    ''' the mask leaves empty are left out. A group keeps its collapsed state from groupsState,
    ''' else starts collapsed.
    ''' </summary>
    Public Function GetShipsList(source As Collection, Optional groupsState As Collection = Nothing, Optional mask As String = Nothing) As Collection

        Dim result As New Collection
        If source Is Nothing Then Return result
        If mask IsNot Nothing AndAlso mask.Length = 0 Then mask = Nothing

        Dim groups As New Collection
        If ShipResources IsNot Nothing AndAlso ShipResources("groups") IsNot Nothing Then
            For Each group As xml_node In ShipResources("groups").Nodes
                Dim tag As New xml_node(group("id"))
                tag("id") = group("id")
                tag("name") = group("name")
                groups.Add(New SortedList(Of String, xml_node), group("id"))
                result.Add(New ui_draw.uiGROUP(group("id"), GetGroupCollapsed(groupsState, group("id")), tag), group("id"))
            Next
        End If

        For Each item As xml_node In source
            Dim shipClass As String = item("class")
            If shipClass Is Nothing Then shipClass = "ship"
            Dim name As String = item("properties.identification.name")
            If name Is Nothing Then name = item("name")
            Dim text As String = Languages.GetText(name)
            If mask IsNot Nothing AndAlso Not CheckFilterMask(mask, item, text) Then Continue For

            Dim id As String = item("id")
            If id Is Nothing Then id = item("name")
            Dim sortKey As String = id
            If ui_draw.uiSORT_METHOD = ui_draw.uiSortMethods.Name Then sortKey = text & "_" & id

            If Not groups.Contains(shipClass) Then
                Dim tag As New xml_node(shipClass)
                tag("id") = shipClass
                tag("name") = shipClass
                groups.Add(New SortedList(Of String, xml_node), shipClass)
                result.Add(New ui_draw.uiGROUP(shipClass, GetGroupCollapsed(groupsState, shipClass), tag), shipClass)
            End If
            Dim sorted As SortedList(Of String, xml_node) = groups(shipClass)
            If Not sorted.ContainsKey(sortKey) Then sorted.Add(sortKey, item)
        Next

        For Each group As ui_draw.uiGROUP In result.Cast(Of ui_draw.uiGROUP).ToList
            Dim sorted As SortedList(Of String, xml_node) = groups(group.Id)
            If sorted.Count = 0 Then
                result.Remove(group.Id)
                Continue For
            End If
            For Each pair As KeyValuePair(Of String, xml_node) In sorted
                Dim key As String = pair.Value("id")
                If key Is Nothing Then key = pair.Value("name")
                If Not group.Items.Contains(key) Then group.Items.Add(pair.Value, key)
            Next
        Next

        Return result

    End Function

    Private Function GetGroupCollapsed(groupsState As Collection, id As String) As Boolean
        If groupsState IsNot Nothing AndAlso groupsState.Contains(id) Then Return groupsState(id).State
        Return True
    End Function

    ''' <summary>
    ''' The equipment tree of a catalogue ship for the ship properties page. Each category
    ''' (shields, engines, thrusters, weapons, turrets, cargo, ammunition, docks) has a caption
    ''' "name" and one child per mount size or kind with "name", "value" and "count"; the
    ''' statistics_values and statistics_counts names receive the value or count in the ship's
    ''' statistics. Categories without children are left out.
    ''' </summary>
    Public Function GetShipEquipment(ship As xml_node) As xml_node

        If ship Is Nothing Then Return Nothing
        Dim result As New xml_node("equipment")

        Dim categories As New List(Of String()) From {
            New String() {"shields", "{1001,2}", "shield"},
            New String() {"engines", "{1001,1103}", "engine"},
            New String() {"thrusters", "{1001,8001}", "thruster"},
            New String() {"weapons", "{1001,1318}", "weapon"},
            New String() {"turrets", "{1001,7901}", "turret"}
        }
        For Each category As String() In categories
            Dim node As New xml_node(category(0))
            node("name") = category(1)
            node("column_names") = "{1001,1202}"
            If ship("connections") IsNot Nothing Then
                For Each connection As xml_node In ship("connections").Nodes
                    Dim words As String() = Split(CStr(connection("tags")), " ")
                    If Not words.Contains(category(2)) Then Continue For
                    ' A turret slot is also tagged as weapon mount in some components.
                    If category(2) = "weapon" AndAlso words.Contains("turret") Then Continue For
                    Dim size As String = GetMountSize(connection("tags"))
                    If Not node.Nodes.Contains(size) Then
                        Dim sizeNode As New xml_node(size)
                        sizeNode("name") = GetMountSizeCaption(size)
                        sizeNode("count") = 0
                        node.Nodes.Add(sizeNode, size)
                    End If
                    node.Nodes(size)("count") += 1
                    node.Nodes(size)("value") = node.Nodes(size)("count")
                Next
            End If
            If node.Nodes.Count <> 0 Then result.Nodes.Add(node, category(0))
        Next

        ' Cargo, hangars and docks of the parts the macro mounts.
        Dim cargo As New xml_node("cargo")
        cargo("name") = "{1001,3289}"
        cargo("column_names") = "{1001,1202}"
        Dim docks As New xml_node("docks")
        docks("name") = "{1001,7949}"
        docks("column_names") = "{1001,1202}"
        If ship("connections") IsNot Nothing Then
            For Each connection As xml_node In ship("connections").Nodes
                If connection("macro.ref") Is Nothing Then Continue For
                Dim part As xml_node = main.GetMacro(connection("macro.ref"))
                If part Is Nothing Then Continue For
                If part("properties.cargo.max") IsNot Nothing Then
                    For Each cargoTag As String In Split(CStr(part("properties.cargo.tags")).Trim, " ")
                        If cargoTag.Length = 0 Then Continue For
                        AddEquipmentValue(cargo, cargoTag, GetCargoCaption(cargoTag), CLng(part("properties.cargo.max")))
                    Next
                End If
                If part("properties.docksize.tags") IsNot Nothing Then
                    Dim dockSize As String = CStr(part("properties.docksize.tags")).Trim
                    Dim capacity As Long = 1
                    If part("properties.dock.capacity") IsNot Nothing Then capacity = CLng(part("properties.dock.capacity"))
                    ' Ships stored inside count as hangar space ("ship_s"), external pads as docks.
                    If part("properties.dock.storage") = 1 Then
                        Dim hangar As String = Replace(dockSize, "dock_", "ship_")
                        AddEquipmentValue(docks, hangar, GetCargoCaption(hangar), capacity)
                    Else
                        AddEquipmentValue(docks, dockSize, GetCargoCaption(dockSize), capacity)
                    End If
                End If
            Next
        End If
        If cargo.Nodes.Count <> 0 Then result.Nodes.Add(cargo, "cargo")
        If docks.Nodes.Count <> 0 Then result.Nodes.Add(docks, "docks")

        ' Units, missiles, countermeasures and deployables the ship can carry.
        Dim ammunition As New xml_node("ammunition")
        ammunition("name") = "{1001,1304}"
        ammunition("column_names") = "{1001,1202}"
        For Each storage As String() In {New String() {"unit", "units", "{1001,8061}"},
                                           New String() {"missile", "missiles", "{1001,8062}"},
                                           New String() {"countermeasure", "countermeasures", "{1001,8063}"},
                                           New String() {"deployable", "deployables", "{1001,8064}"}}
            Dim amount As Object = ship("properties.storage." & storage(0))
            If amount Is Nothing OrElse Val(amount) = 0 Then Continue For
            AddEquipmentValue(ammunition, storage(1), storage(2), CLng(Val(amount)))
        Next
        If ammunition.Nodes.Count <> 0 Then result.Nodes.Add(ammunition, "ammunition")

        Return result

    End Function

    ''' <summary>
    ''' Adds value to the child named id of an equipment category, creating it with the caption;
    ''' the child passes its value to statistics.&lt;id&gt;.
    ''' </summary>
    Private Sub AddEquipmentValue(category As xml_node, id As String, caption As String, value As Long)
        If Not category.Nodes.Contains(id) Then
            Dim node As New xml_node(id)
            node("name") = caption
            node("value") = CLng(0)
            node("statistics_values") = id
            category.Nodes.Add(node, id)
        End If
        category.Nodes(id)("value") += value
    End Sub

    Private Function GetMountSizeCaption(size As String) As String
        Select Case size
            Case "extralarge" : Return "{1001,48}"
            Case "large" : Return "{1001,49}"
            Case "medium" : Return "{1001,50}"
            Case "small" : Return "{1001,51}"
        End Select
        Return size
    End Function

    Private Function GetCargoCaption(id As String) As String
        Select Case id
            Case "container" : Return "{1001,8058}"
            Case "solid" : Return "{1001,8059}"
            Case "liquid" : Return "{1001,8060}"
            Case "condensate" : Return "{20109,9801}"
            Case "dock_s" : Return "{1001,8525}"
            Case "dock_m" : Return "{1001,8524}"
            Case "ship_s" : Return "{1001,8527}"
            Case "ship_m" : Return "{1001,8526}"
        End Select
        Return id
    End Function

#End Region

#Region "Savegame ships"

    ''' <summary>
    ''' Name parameters of a ship, or of a station module, for lists and captions: (0) the name
    ''' text (its own name, else the model name), (1) the model name of its macro, (2) the colour
    ''' of its owner (black without owner, grey when uiColors is False), (3) the caption of its
    ''' class, (4) the icon of its macro.
    ''' </summary>
    Public Function GetShipNameParams(ship As xml_node, Optional uiColors As Boolean = True) As Object()
        If ship Is Nothing Then Return {Nothing, Nothing, Color.Black, Nothing, Nothing}

        Dim macro As xml_node = GetShip(ship("macro"))
        If macro Is Nothing AndAlso ship("macro") IsNot Nothing Then macro = main.GetMacro(ship("macro"))

        Dim model As String = Nothing
        Dim icon As String = Nothing
        If macro IsNot Nothing Then
            model = macro("properties.identification.name")
            icon = macro("properties.identification.icon")
        End If
        Dim name As String = ship("name")
        If name Is Nothing Then name = model
        If model Is Nothing Then model = name

        Dim nameColor As Color = Color.Black
        If Not uiColors Then nameColor = Color.Gray
        If ship("owner") IsNot Nothing Then nameColor = uiGetFactionColor(ship("owner"), uiColors)

        Dim classCaption As String = ship("class")
        If ShipResources IsNot Nothing AndAlso ShipResources("groups") IsNot Nothing AndAlso classCaption IsNot Nothing AndAlso ShipResources("groups").Nodes.Contains(classCaption) Then
            classCaption = ShipResources("groups").Nodes(classCaption)("name")
        End If

        Return {name, model, nameColor, classCaption, icon}
    End Function

    ''' <summary>
    ''' The map icon of the ship's macro from module_svg.SVGImages, or Nothing.
    ''' </summary>
    Public Function GetShipIconSVG(ship As xml_node) As svg
        Dim icon As String = GetShipNameParams(ship, True)(4)
        If icon Is Nothing OrElse SVGImages Is Nothing OrElse Not SVGImages.Contains(icon) Then Return Nothing
        Return SVGImages(icon)
    End Function

    ''' <summary>
    ''' The number of ships assigned to the ship over all its subordinate groups.
    ''' </summary>
    Public Function GetShipSubordinatedCount(ship As xml_node) As Integer
        If ship Is Nothing OrElse ship("subordinates") Is Nothing Then Return 0
        Dim count As Integer = 0
        For Each group As xml_node In ship("subordinates").Nodes
            count += group.Nodes.Count
        Next
        Return count
    End Function

    ''' <summary>
    ''' The effects of the ship's modifications (ship, engine and the other installed mods) keyed
    ''' by effect id, each with its multiplier "value" and its "valueColor". Nothing when the ship
    ''' has none.
    ''' </summary>
    Public Function GetShipModification(ship As xml_node) As Collection
        If ship Is Nothing OrElse ship("modification") Is Nothing Then Return Nothing
        Dim result As New Collection
        For Each modification As xml_node In ship("modification").Nodes
            Dim params As xml_node = GetShipModificationParams(modification, Nothing, True)
            If params Is Nothing Then Continue For
            For Each attribute As xml_attribute In modification.Attributes
                If Not params.Nodes.Contains(attribute.Name) OrElse result.Contains(attribute.Name) Then Continue For
                Dim effect As xml_node = params.Nodes(attribute.Name)
                Dim node As New xml_node(attribute.Name)
                node("value") = CSng(Val(attribute.Value))
                node("valueColor") = effect("valueColor")
                result.Add(node, attribute.Name)
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' The modification of the ship's shield group (Nothing: the shields without a group), as
    ''' read from the savegame's ship shields; Nothing when it has none.
    ''' </summary>
    Public Function GetShipShieldGroupModification(ship As xml_node, Optional group As String = Nothing) As xml_node
        If ship Is Nothing OrElse ship("shields") Is Nothing Then Return Nothing
        For Each shield As xml_node In ship("shields").Nodes
            If CStr(shield("group")) = group Then Return shield("modification")
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The problems of one ship as tooltip lines and the worst sign among them: wrecked, no
    ''' pilot, no order, a failed order, crew without a post, ordered ammunition run out. A ship
    ''' without problems gives no lines and the sign NONE. withCaption puts the ship's name first.
    ''' </summary>
    Public Function GetShipExcalamationsParams(ship As xml_node, Optional withCaption As Boolean = False) As Object()
        Dim lines As New Collection
        Dim sign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
        If ship Is Nothing Then Return {lines, sign}

        If ship("state") = "wreck" Then
            AddShipExclamation(lines, sign, uiSTYLES_STATE_ICON.ShipWrecked, "{1001,1}", "0 %")
        Else
            Dim macro As xml_node = GetShip(ship("macro"))
            Dim shipType As String = Nothing
            If macro IsNot Nothing Then shipType = macro("properties.ship.type")
            Dim piloted As Boolean = CStr(ship("class")) <> "ship_xs" AndAlso
                Not {"xsdrone", "smalldrone", "distressdrone", "lasertower", "escapepod", "personalvehicle"}.Contains(shipType)

            If piloted AndAlso (ship("control") Is Nothing OrElse Not (ship("control").Nodes.Contains("aipilot") Or ship("control").Nodes.Contains("playerpilot"))) Then
                AddShipExclamation(lines, sign, uiSTYLES_STATE_ICON.ShipNoPilot, "{1001,4847}", "-")
            End If
            If piloted AndAlso ship("subordinate") Is Nothing AndAlso (ship("orders") Is Nothing OrElse ship("orders").Nodes.Count = 0) Then
                AddShipExclamation(lines, sign, uiSTYLES_STATE_ICON.ShipNoOrder, "{1001,8392}", "-")
            End If
            If ship("orders") IsNot Nothing Then
                For Each order As xml_node In ship("orders").Nodes
                    If order("state") = "failed" Then
                        AddShipExclamation(lines, sign, uiSTYLES_STATE_ICON.ShipFailedOrders, "{1001,8392}", GetOrderName(order))
                    End If
                Next
            End If
            Dim crew As xml_node = GetShipCrew(ship)
            If crew IsNot Nothing AndAlso crew("unassigned") IsNot Nothing Then
                AddShipExclamation(lines, sign, uiSTYLES_STATE_ICON.ShipUnssignedCrew, "{1001,80}", crew("unassigned"))
            End If
            If ship("units") IsNot Nothing Then
                For Each unit As xml_node In ship("units").Nodes
                    If Val(unit("order")) > 0 AndAlso Val(unit("amount")) = 0 Then
                        AddShipExclamation(lines, sign, uiSTYLES_STATE_ICON.ShipAmmunitionOut, GetPartName(unit("macro")), "0/" & unit("order"))
                    End If
                Next
            End If
        End If

        If withCaption AndAlso lines.Count <> 0 Then
            Dim params As Object() = GetShipNameParams(ship, True)
            Dim caption As New ToolTipInfoString
            caption.IsGroupCaption = True
            caption.SignState = sign
            caption.Caption = Languages.GetText(params(0)) & If(ship("code") Is Nothing, "", " (" & ship("code") & ")")
            caption.CaptionColor = params(2)
            caption.StatusColor = Color.Black
            lines.Add(caption, Before:=1)
        End If

        Return {lines, sign}
    End Function

    Private Sub AddShipExclamation(lines As Collection, ByRef sign As uiSTYLES_STATE_ICON, state As uiSTYLES_STATE_ICON, caption As String, status As String)
        Dim line As New ToolTipInfoString
        line.IsGroupCaption = False
        line.SignState = state
        line.Caption = Languages.GetText(caption)
        line.CaptionColor = Color.Black
        line.Status = status
        line.StatusColor = Color.Black
        lines.Add(line)
        ' The worst sign is the highest of the ship states.
        If sign < state Then sign = state
    End Sub

    ''' <summary>
    ''' The problems of a group of ships as one tooltip: the caption with the number of ships that
    ''' have problems, then each such ship with its lines; and the worst sign. ships is a Collection
    ''' (of ships, of uiGROUP whose Tag is a ship, or of nodes whose "ship" is one) or a node whose
    ''' children are such nodes. limit caps the number of ships listed (0: all). With no problems
    ''' the lines are Nothing and the sign NONE.
    ''' </summary>
    Public Function GetShipsGroupExclamations(ships As Object, caption As String, Optional limit As Integer = 0) As Object()
        Dim lines As New Collection
        Dim sign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
        If ships Is Nothing Then Return {Nothing, sign}

        Dim items As IEnumerable = Nothing
        If TypeOf ships Is xml_node Then
            items = CType(ships, xml_node).Nodes
        ElseIf TypeOf ships Is IEnumerable Then
            items = ships
        Else
            Return {Nothing, sign}
        End If

        Dim count As Integer = 0
        For Each item As Object In items
            Dim ship As xml_node = Nothing
            If TypeOf item Is ui_draw.uiGROUP Then
                If TypeOf CType(item, ui_draw.uiGROUP).Tag Is xml_node Then ship = CType(item, ui_draw.uiGROUP).Tag
            ElseIf TypeOf item Is xml_node Then
                ship = item
                If TypeOf ship("ship") Is xml_node Then ship = ship("ship")
            End If
            If ship Is Nothing Then Continue For

            Dim shipParams As Object() = GetShipExcalamationsParams(ship, True)
            Dim shipLines As Collection = shipParams(0)
            If shipLines.Count = 0 Then Continue For
            count += 1
            If sign < shipParams(1) Then sign = shipParams(1)
            If limit = 0 OrElse count <= limit Then
                For Each line As Object In shipLines
                    lines.Add(line)
                Next
            End If
        Next
        If count = 0 Then Return {Nothing, sign}

        Dim title As New ToolTipInfoString
        title.IsGroupCaption = True
        title.SignState = sign
        title.Caption = caption
        title.CaptionColor = Color.Black
        title.Status = count
        title.StatusColor = Color.Black
        lines.Add(title, Before:=1)
        Return {lines, sign}
    End Function

    ''' <summary>
    ''' The map tooltip of a ship: its name in the owner's colour with the model, the owner, the
    ''' current order and its problems.
    ''' </summary>
    Public Function GetShipToolTipExclamation(ship As xml_node, universe As xml_node, Optional playerCoalition As String = Nothing) As Collection
        If ship Is Nothing Then Return Nothing
        Dim lines As New Collection
        Dim params As Object() = GetShipNameParams(ship, True)

        Dim line As New ToolTipInfoString
        line.IsGroupCaption = True
        line.SignState = uiSTYLES_STATE_ICON.NONE
        line.Caption = Languages.GetText(params(0)) & If(ship("code") Is Nothing, "", " (" & ship("code") & ")")
        line.CaptionColor = params(2)
        line.Status = Languages.GetText(params(1))
        line.StatusColor = Color.Black
        lines.Add(line)

        If ship("owner") IsNot Nothing Then
            line = New ToolTipInfoString
            line.SignState = uiSTYLES_STATE_ICON.NONE
            line.Caption = Languages.GetText("{1001,9040}")
            line.CaptionColor = Color.Black
            line.Status = GetFactionName(ship("owner"))
            line.StatusColor = params(2)
            lines.Add(line)
        End If

        Dim order As xml_node = GetShipCurrentOrder(ship)
        If order IsNot Nothing Then
            line = New ToolTipInfoString
            line.SignState = uiSTYLES_STATE_ICON.NONE
            line.Caption = Languages.GetText("{1001,8392}")
            line.CaptionColor = Color.Black
            line.Status = GetOrderName(order)
            line.StatusColor = Color.Black
            lines.Add(line)
        End If

        For Each exclamation As Object In CType(GetShipExcalamationsParams(ship, False)(0), Collection)
            lines.Add(exclamation)
        Next
        Return lines
    End Function

    ''' <summary>
    ''' The order the ship runs: the first order that is not a default one, else the default order.
    ''' </summary>
    Private Function GetShipCurrentOrder(ship As xml_node) As xml_node
        If ship Is Nothing OrElse ship("orders") Is Nothing OrElse ship("orders").Nodes.Count = 0 Then Return Nothing
        For Each order As xml_node In ship("orders").Nodes
            If Not order("default") = 1 Then Return order
        Next
        Return ship("orders").Nodes(1)
    End Function

    ''' <summary>
    ''' The caption of an order: its own "name" when it has one, else its id in the savegame (such
    ''' as "TradeRoutine").
    ''' </summary>
    Private Function GetOrderName(order As xml_node) As String
        If order Is Nothing Then Return Nothing
        If order("name") IsNot Nothing Then Return Languages.GetText(order("name"))
        Return order("order")
    End Function

    ''' <summary>
    ''' The model name of an equipment or unit macro, or the macro name when it is unknown.
    ''' </summary>
    Private Function GetPartName(macroName As String) As String
        If macroName Is Nothing Then Return Nothing
        Dim macro As xml_node = main.GetMacro(macroName)
        If macro IsNot Nothing AndAlso macro("properties.identification.name") IsNot Nothing Then Return Languages.GetText(macro("properties.identification.name"))
        Return macroName
    End Function

    ''' <summary>
    ''' The crew of the ship from its savegame "people": "amount" (people aboard), "size" (the
    ''' capacity of its macro), "boarding_attack" (marines), "boarding_defence" (all crew), and
    ''' "unassigned" when people have no role; one child per role with "name" and "amount".
    ''' </summary>
    Private Function GetShipCrew(ship As xml_node) As xml_node
        If ship Is Nothing Then Return Nothing
        Dim crew As New xml_node("crew")
        Dim macro As xml_node = GetShip(ship("macro"))
        crew("size") = 0
        If macro IsNot Nothing AndAlso macro("properties.people.capacity") IsNot Nothing Then crew("size") = CInt(macro("properties.people.capacity"))
        crew("amount") = 0
        crew("boarding_attack") = 0
        crew("boarding_defence") = 0
        If ship("people") IsNot Nothing Then
            For Each person As xml_node In ship("people").Nodes
                Dim amount As Integer = 1
                If person("amount") IsNot Nothing Then amount = CInt(Val(person("amount")))
                Dim role As String = person("role")
                If role Is Nothing Then role = "unassigned"
                crew("amount") += amount
                crew("boarding_defence") += amount
                If role = "marine" Then crew("boarding_attack") += amount
                If role = "unassigned" Then crew("unassigned") += amount
                If Not crew.Nodes.Contains(role) Then
                    Dim roleNode As New xml_node(role)
                    roleNode("name") = GetRoleCaption(role)
                    roleNode("amount") = 0
                    crew.Nodes.Add(roleNode, role)
                End If
                crew.Nodes(role)("amount") += amount
            Next
        End If
        Return crew
    End Function

    Private Function GetRoleCaption(role As String) As String
        Select Case role
            Case "service" : Return Languages.GetText("{1001,80}")
            Case "marine" : Return Languages.GetText("{1001,1325}")
        End Select
        Return role
    End Function

#End Region

#Region "Ship info"

    ''' <summary>
    ''' Everything the complex properties and the map show about a ship of the savegame, built from
    ''' the ship and its catalogue ship: "macro"; "properties" (name, nameColor, icon, code, id,
    ''' model, ownerName, ownerColor, hull, hullFactor, hullColor, shield, shieldColor, speed,
    ''' travel, pilotName, pilotColor, pilot2Name, pilot2Color); "firepower" (weapons_peak,
    ''' weapons_sustained, turrets_peak and the turret firepower per side: front, back, left,
    ''' right, up, down); with basic only these two. Otherwise also "crew", "orders" (all orders),
    ''' "order" (the current one), "units", "countermeasures", "missiles", "deployable" (amount,
    ''' max, one child per kind), "equipments" (amount, serviceable) with "engines", "truster",
    ''' "shields", "weapons", "groupTurrets", "groupShields" (one child per mounted part: name,
    ''' amount, serviceable), "engines_status", "thruster_status", "shields_status" and
    ''' "military_status" (max, sign, one child per mounted part with its hull and state),
    ''' "software", "modifications" and "storage" (volume, filled, cargo, name, one child per
    ''' ware). uiColors picks the colours for a light list (True) or the dark map (False).
    ''' </summary>
    Public Function GetShipInfo(ship As xml_node, universe As xml_node, foreColor As Color, Optional uiColors As Boolean = True, Optional playerCoalition As String = Nothing, Optional basic As Boolean = False) As xml_node

        If ship Is Nothing Then Return Nothing
        Dim macro As xml_node = GetShip(ship("macro"))
        Dim params As Object() = GetShipNameParams(ship, uiColors)

        Dim info As New xml_node("shipinfo")
        info("macro") = ship("macro")

        ' Parts mounted on the ship: the savegame connections name the catalogue connection and
        ' the macro; the thruster comes as connections.thruster.
        Dim parts As New List(Of xml_node)
        If ship("connections") IsNot Nothing Then
            For Each connection As xml_node In ship("connections").Nodes
                If connection("macro") Is Nothing Then Continue For
                Dim part As New xml_node("part")
                part("macro") = connection("macro")
                part("connection") = connection("connection")
                If connection("hull") IsNot Nothing Then part("hull") = connection("hull")
                If connection("state") IsNot Nothing Then part("state") = connection("state")
                Dim kind As String = Nothing
                If connection.Name = "thruster" Then
                    kind = "thruster"
                ElseIf macro IsNot Nothing AndAlso connection("connection") IsNot Nothing Then
                    ' SetShipConnections filed each turret, weapon, shield and engine slot under "equipments".
                    For Each slotKind As String In {"turret", "weapon", "shield", "engine"}
                        Dim slots As xml_node = macro("equipments." & slotKind & "s")
                        If Not slots.Nodes.Contains(connection("connection")) Then Continue For
                        kind = slotKind
                        part("slot") = slots.Nodes(connection("connection"))
                        Exit For
                    Next
                End If
                If kind Is Nothing Then Continue For
                part("kind") = kind
                parts.Add(part)
            Next
        End If

        '-------------------------PROPERTIES----------------------------------------
        Dim properties As New xml_node("properties")
        properties("name") = Languages.GetText(params(0))
        properties("nameColor") = params(2)
        properties("icon") = params(4)
        properties("code") = ship("code")
        properties("id") = ship("id")
        properties("model") = Languages.GetText(params(1))
        If ship("owner") IsNot Nothing Then
            properties("ownerName") = GetFactionName(ship("owner"))
            properties("ownerColor") = uiGetFactionColor(ship("owner"), uiColors)
        End If

        Dim hullMax As Long = 0
        If macro IsNot Nothing Then hullMax = CLng(Val(macro("properties.hull.max")))
        Dim hull As Long = hullMax
        If ship("hull") IsNot Nothing Then hull = CLng(Val(ship("hull")))
        Dim hullFactor As Single = 1
        If hullMax > 0 AndAlso hull < hullMax Then hullFactor = Math.Round(hull / hullMax, 2)
        properties("hull") = Format(hull, "### ### ### ##0").Trim & "/" & Format(hullMax, "### ### ### ##0").Trim
        properties("hullFactor") = hullFactor
        properties("hullColor") = If(hullFactor = 1, foreColor, Color.DarkOrange)

        Dim shield As Long = 0
        Dim thrust As Single = 0
        Dim travel As Single = 0
        For Each part As xml_node In parts
            Dim partMacro As xml_node = main.GetMacro(part("macro"))
            If partMacro Is Nothing Then Continue For
            Select Case part("kind")
                Case "shield"
                    shield += CLng(Val(partMacro("properties.recharge.max")))
                Case "engine"
                    thrust += Val(partMacro("properties.thrust.forward"))
                    If partMacro("properties.travel.thrust") IsNot Nothing Then travel = Val(partMacro("properties.travel.thrust"))
            End Select
        Next
        If shield > 0 Then
            properties("shield") = Format(shield, "### ### ### ##0").Trim
            properties("shieldColor") = foreColor
        End If
        ' Speed is the engines' forward thrust over the forward drag, as on the ship page.
        If macro IsNot Nothing AndAlso Val(macro("properties.physics.drag.forward")) <> 0 AndAlso thrust > 0 Then
            Dim speed As Single = thrust / Val(macro("properties.physics.drag.forward"))
            properties("speed") = CInt(speed)
            properties("travel") = CInt(speed * travel)
        End If

        If ship("control") IsNot Nothing Then
            For Each post As String() In {New String() {"aipilot", "pilot"}, New String() {"playerpilot", "pilot2"}}
                If Not ship("control").Nodes.Contains(post(0)) Then Continue For
                Dim person As xml_node = ship("control").Nodes(post(0))
                Dim personName As String = person("component")
                If person.Nodes.Contains(personName) Then
                    Dim npc As xml_node = person.Nodes(personName)
                    If npc("name") IsNot Nothing Then personName = Languages.GetText(npc("name"))
                End If
                properties(post(1) & "Name") = personName
                properties(post(1) & "Color") = params(2)
            Next
        End If
        info.Nodes.Add(properties)

        '-------------------------FIREPOWER----------------------------------------
        Dim firepower As New xml_node("firepower")
        For Each part As xml_node In parts
            If part("kind") <> "weapon" And part("kind") <> "turret" Then Continue For
            Dim military As xml_node = GetMilitaryById(part("macro"))
            If military Is Nothing Then Continue For
            Dim peak As Single = Val(military("params.peak"))
            If part("kind") = "weapon" Then
                firepower("weapons_peak") += peak
                firepower("weapons_sustained") += Val(military("params.sustained"))
                firepower("front") += peak
            Else
                firepower("turrets_peak") += peak
                ' A turret covers the side its mount points to (the largest offset).
                Dim slot As xml_node = part("slot")
                Dim side As String = "front"
                If slot IsNot Nothing Then
                    Dim x As Single = Val(slot("x")), y As Single = Val(slot("y")), z As Single = Val(slot("z"))
                    If Math.Abs(x) >= Math.Abs(y) And Math.Abs(x) >= Math.Abs(z) Then
                        side = If(x < 0, "left", "right")
                    ElseIf Math.Abs(y) >= Math.Abs(z) Then
                        side = If(y < 0, "down", "up")
                    Else
                        side = If(z < 0, "back", "front")
                    End If
                End If
                firepower(side) += peak
            End If
        Next
        info.Nodes.Add(firepower)

        If basic Then Return info

        '-------------------------CREW AND ORDERS----------------------------------------
        info.Nodes.Add(GetShipCrew(ship))

        If ship("orders") IsNot Nothing AndAlso ship("orders").Nodes.Count <> 0 Then
            Dim orders As New xml_node("orders")
            orders("name") = Languages.GetText("{1001,8392}")
            orders("value") = ship("orders").Nodes.Count
            orders("sign") = uiSTYLES_STATE_ICON.NONE
            For Each order As xml_node In ship("orders").Nodes
                Dim node As New xml_node("order")
                node("name") = GetOrderName(order)
                node("sign") = uiSTYLES_STATE_ICON.NONE
                If order("state") = "failed" Then
                    node("sign") = uiSTYLES_STATE_ICON.ShipFailedOrders
                    orders("sign") = uiSTYLES_STATE_ICON.ShipFailedOrders
                End If
                orders.Nodes.Add(node)
            Next
            info.Nodes.Add(orders)

            Dim current As xml_node = GetShipCurrentOrder(ship)
            Dim currentNode As New xml_node("order")
            currentNode("name") = GetOrderName(current)
            info.Nodes.Add(currentNode)
        End If

        '-------------------------AMMUNITION----------------------------------------
        For Each storage As String() In {New String() {"units", "unit"}, New String() {"countermeasures", "countermeasure"}, New String() {"missiles", "missile"}, New String() {"deployable", "deployable"}}
            Dim node As New xml_node(storage(0))
            node("amount") = 0
            node("max") = 0
            If macro IsNot Nothing Then node("max") = CLng(Val(macro("properties.storage." & storage(1))))
            If ship("units") IsNot Nothing Then
                For Each unit As xml_node In ship("units").Nodes
                    If GetUnitKind(unit("macro")) <> storage(0) Then Continue For
                    Dim amount As Long = CLng(Val(unit("amount")))
                    node("amount") += amount
                    Dim entry As New xml_node("entry")
                    entry("name") = GetPartName(unit("macro"))
                    entry("amount") = amount
                    node.Nodes.Add(entry)
                Next
            End If
            If node("max") <> 0 Or node.Nodes.Count <> 0 Then info.Nodes.Add(node)
        Next

        '-------------------------EQUIPMENT----------------------------------------
        Dim equipments As New xml_node("equipments")
        equipments("amount") = 0
        equipments("serviceable") = 0
        info.Nodes.Add(equipments)
        For Each group As String() In {New String() {"engines", "engine"}, New String() {"truster", "thruster"}, New String() {"shields", "shield"}, New String() {"weapons", "weapon"}, New String() {"groupTurrets", "turret"}, New String() {"groupShields", "groupshield"}}
            Dim node As New xml_node(group(0))
            For Each part As xml_node In parts
                Dim kind As String = part("kind")
                ' Shields on a turret group of a large ship are listed as group shields.
                If kind = "shield" AndAlso part("slot") IsNot Nothing AndAlso CType(part("slot"), xml_node)("group") IsNot Nothing Then kind = "groupshield"
                If kind <> group(1) Then Continue For
                If Not node.Nodes.Contains(part("macro")) Then
                    Dim entry As New xml_node("entry")
                    entry("name") = GetPartName(part("macro"))
                    entry("amount") = 0
                    entry("serviceable") = 0
                    node.Nodes.Add(entry, part("macro"))
                End If
                Dim serviceable As Boolean = GetPartHullFactor(part) > 0
                node.Nodes(part("macro"))("amount") += 1
                equipments("amount") += 1
                If serviceable Then
                    node.Nodes(part("macro"))("serviceable") += 1
                    equipments("serviceable") += 1
                End If
            Next
            If node.Nodes.Count <> 0 Then info.Nodes.Add(node)
        Next

        info.Nodes.Add(GetPartsStatus(parts, "engines_status", {"engine"}, macro, "engines", foreColor))
        info.Nodes.Add(GetPartsStatus(parts, "thruster_status", {"thruster"}, Nothing, Nothing, foreColor))
        info.Nodes.Add(GetPartsStatus(parts, "shields_status", {"shield"}, macro, "shields", foreColor))
        Dim military_status As New xml_node("military_status")
        military_status("sign") = uiSTYLES_STATE_ICON.NONE
        military_status("amount") = 0
        military_status("max") = 0
        For Each kind As String() In {New String() {"weapons", "weapon"}, New String() {"turrets", "turret"}}
            Dim node As xml_node = GetPartsStatus(parts, kind(0), {kind(1)}, macro, kind(0), foreColor)
            ' The worst part sign: Wrecked above NotWorking above NONE, as GetPartsStatus ranks them.
            If node("sign") > military_status("sign") Then military_status("sign") = node("sign")
            military_status("amount") += node.Nodes.Count
            military_status("max") += node("max")
            If node.Nodes.Count <> 0 Or node("max") <> 0 Then military_status.Nodes.Add(node)
        Next
        info.Nodes.Add(military_status)

        '-------------------------SOFTWARE AND MODIFICATIONS----------------------------------------
        Dim software As New xml_node("software")
        software("sign") = uiSTYLES_STATE_ICON.NONE
        If ship("software.wares") IsNot Nothing Then
            For Each wareId As String In Split(CStr(ship("software.wares")).Trim, " ")
                If wareId.Length = 0 Then Continue For
                Dim entry As New xml_node("entry")
                entry("name") = wareId
                If module_ware.Wares.Contains(wareId) Then entry("name") = Languages.GetText(module_ware.Wares(wareId)("name"))
                software.Nodes.Add(entry)
            Next
        End If
        info.Nodes.Add(software)

        Dim modifications As New xml_node("modifications")
        If ship("modification") IsNot Nothing Then
            For Each modification As xml_node In ship("modification").Nodes
                Dim modParams As xml_node = GetShipModificationParams(modification, Nothing, uiColors)
                If modParams Is Nothing Then Continue For
                Select Case modification.Name
                    Case "ship" : modParams("tag") = "chassis"
                    Case "engine" : modParams("tag") = "engines"
                    Case "weapon" : modParams("tag") = "weapons"
                    Case "turret" : modParams("tag") = "turrets"
                End Select
                modifications.Nodes.Add(modParams)
            Next
        End If
        Dim shieldModification As xml_node = GetShipShieldGroupModification(ship, Nothing)
        If shieldModification IsNot Nothing Then
            Dim modParams As xml_node = GetShipModificationParams(shieldModification, "shield", uiColors)
            If modParams IsNot Nothing Then modifications.Nodes.Add(modParams)
        End If
        info.Nodes.Add(modifications)

        '-------------------------STORAGE----------------------------------------
        Dim storageNode As New xml_node("storage")
        storageNode("volume") = CLng(0)
        storageNode("filled") = CLng(0)
        If macro IsNot Nothing Then
            For Each connection As xml_node In macro("connections").Nodes
                If connection("macro.ref") Is Nothing Then Continue For
                Dim part As xml_node = main.GetMacro(connection("macro.ref"))
                If part Is Nothing OrElse part("properties.cargo.max") Is Nothing Then Continue For
                storageNode("volume") += CLng(Val(part("properties.cargo.max")))
                If storageNode("cargo") Is Nothing Then storageNode("cargo") = Split(CStr(part("properties.cargo.tags")).Trim, " ")(0)
            Next
        End If
        If storageNode("cargo") IsNot Nothing AndAlso WaresDefaults IsNot Nothing AndAlso WaresDefaults("transports") IsNot Nothing AndAlso WaresDefaults("transports").Nodes.Contains(storageNode("cargo")) Then
            storageNode("name") = Languages.GetText(WaresDefaults("transports").Nodes(storageNode("cargo"))("name"))
        Else
            storageNode("name") = storageNode("cargo")
        End If
        If ship("wares") IsNot Nothing Then
            For Each ware As xml_node In ship("wares").Nodes
                If Not module_ware.Wares.Contains(ware("id")) Then Continue For
                Dim source As xml_node = module_ware.Wares(ware("id"))
                Dim entry As New xml_node("ware")
                entry("name") = Languages.GetText(source("name"))
                entry("amount") = CLng(Val(ware("amount")))
                entry("volume") = entry("amount") * CLng(Val(source("volume")))
                storageNode("filled") += entry("volume")
                storageNode.Nodes.Add(entry)
            Next
        End If
        info.Nodes.Add(storageNode)

        Return info

    End Function

    ''' <summary>
    ''' The share of its hull a mounted part has left: 1 when the savegame gives no hull, 0 for a
    ''' destroyed part.
    ''' </summary>
    Private Function GetPartHullFactor(part As xml_node) As Single
        If part("state") = "destroyed" Or part("state") = "wreck" Then Return 0
        If part("hull") Is Nothing Then Return 1
        Dim partMacro As xml_node = main.GetMacro(part("macro"))
        Dim hullMax As Single = 0
        If partMacro IsNot Nothing Then hullMax = Val(partMacro("properties.hull.max"))
        If hullMax <= 0 Then Return 1
        Return Math.Min(1, Math.Round(Val(part("hull")) / hullMax, 2))
    End Function

    ''' <summary>
    ''' The status list of the mounted parts of the given kinds: "max" (the slots of the catalogue
    ''' ship's equipments group, else the parts), "sign" (the worst part) and one child per part
    ''' with name, hullFactor, hullColor, state, stateColor and sign.
    ''' </summary>
    Private Function GetPartsStatus(parts As List(Of xml_node), name As String, kinds As String(), macro As xml_node, slotsGroup As String, foreColor As Color) As xml_node
        Dim status As New xml_node(name)
        status("sign") = uiSTYLES_STATE_ICON.NONE
        For Each part As xml_node In parts
            If Not kinds.Contains(CStr(part("kind"))) Then Continue For
            Dim factor As Single = GetPartHullFactor(part)
            Dim entry As New xml_node("entry")
            entry("name") = GetPartName(part("macro"))
            entry("hullFactor") = factor
            entry("hullColor") = If(factor = 1, foreColor, Color.DarkOrange)
            entry("state") = ""
            entry("stateColor") = foreColor
            entry("sign") = uiSTYLES_STATE_ICON.NONE
            If factor = 0 Then
                entry("hullColor") = Color.Red
                entry("sign") = uiSTYLES_STATE_ICON.Wrecked
                status("sign") = uiSTYLES_STATE_ICON.Wrecked
            ElseIf factor < 1 Then
                entry("sign") = uiSTYLES_STATE_ICON.NotWorking
                If status("sign") = uiSTYLES_STATE_ICON.NONE Then status("sign") = uiSTYLES_STATE_ICON.NotWorking
            End If
            status.Nodes.Add(entry)
        Next
        status("max") = status.Nodes.Count
        If macro IsNot Nothing AndAlso slotsGroup IsNot Nothing AndAlso macro("equipments." & slotsGroup) IsNot Nothing Then
            status("max") = Math.Max(status.Nodes.Count, macro("equipments." & slotsGroup).Nodes.Count)
        End If
        Return status
    End Function

    ''' <summary>
    ''' The ammunition list a unit macro belongs to: missiles, countermeasures, units (drones) or
    ''' deployable (satellites, mines, probes and the like).
    ''' </summary>
    Private Function GetUnitKind(macroName As String) As String
        If macroName Is Nothing Then Return Nothing
        If macroName.StartsWith("missile_") Then Return "missiles"
        If macroName.StartsWith("countermeasure_") Then Return "countermeasures"
        If macroName.StartsWith("ship_") Then Return "units"
        Return "deployable"
    End Function

#End Region

End Module
