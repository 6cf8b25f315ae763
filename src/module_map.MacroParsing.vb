Partial Module module_map

    ''' <summary>
    ''' Rebuilds each raw cluster macro into typed containers (sectors, regions, sechighways) under
    ''' its connections node, stores it in mClusters, and adds one to counter per cluster. patchId,
    ''' when given, is stamped on every cluster.
    ''' </summary>
    Private Sub parse_Clusters(data As Collection, ByRef counter As Long, Optional patchId As String = Nothing)
        ' An empty input leaves counter unchanged.
        If data Is Nothing Then Return

        ' Records which container names received an item in this call.
        Dim filledContainers As New Collection
        Dim macro_ref As xml_node = Nothing

        'loop clusters
        For Each cluster As xml_node In data
            ' Names of nodes to strip from this cluster's connections once the containers are
            ' built.
            Dim entries As New Collection
            ' Default macro content with the same name as the cluster is appended before its
            ' connections are read.
            If mDefaults.Contains(cluster("name")) Then
                macro_ref = mDefaults(cluster("name"))
                For Each subnode As xml_node In macro_ref.Nodes
                    cluster.Nodes.Add(subnode)
                Next
            End If

            'loop connection types
            For inc As Integer = 1 To 2
                ' The container nodes are added to this same Nodes collection while it is walked,
                ' which is why the first Case skips them.
                For Each connection As xml_node In cluster("connections").Nodes
                    Select Case connection.Name
                        Case "sectors", "sechighways", "regions"
                            Continue For

                        Case Else
                            ' The ref attribute picks the target container, such as sectors,
                            ' regions or sechighways.
                            Dim ref As String = connection("ref")   'image: sectors, sechighways, regions

                            ' Pass 1 handles every connection except highways, and pass 2 handles
                            ' only highways. Highway entry and exit points are resolved through
                            ' connections.sectors and their zones, so every sector must be placed
                            ' first.
                            Select Case inc
                                Case 1
                                    If ref = "sechighways" Then Continue For

                                Case 2  'references to 'sechighways' are missing until inc = 2 is evalulated, so we evaluated this branch last
                                    If ref <> "sechighways" Then Continue For

                            End Select

                            Dim Item As xml_node = Nothing
                            ' The container is created on first use and keyed by its own name. It
                            ' can stay empty if the macro lookup below finds nothing, and the
                            ' cleanup loop removes it then.
                            If ref IsNot Nothing Then
                                If Not cluster("connections").Nodes.Contains(ref) Then
                                    cluster("connections").nodes.Add(New xml_node(ref), ref)
                                End If

                                Item = cluster("connections").Nodes(ref)
                            End If

                            ' Regions go on by their region ref alone. Other connections need both
                            ' a container and a macro.ref.
                            If ref = "regions" OrElse Not (Item Is Nothing Or connection("macro.ref") Is Nothing) Then
                                Dim core_node As xml_node = Nothing

                                If ref = "regions" Then
                                    ' The clone is given the connection's name and this cluster as
                                    ' parent, so each placement of a shared region stays distinct.
                                    If mRegions.Contains(connection("macro.properties.region.ref")) Then
                                        core_node = mRegions(connection("macro.properties.region.ref")).Clone
                                        core_node("name") = connection("name")
                                        core_node("class") = "region"
                                        core_node("parent") = cluster
                                        core_node.Name = "macro"
                                    End If
                                Else
                                    'only sectors and defaults and stations. Not allowes are regions and zones.
                                    If mSectors.Contains(connection("macro.ref")) Then core_node = mSectors(connection("macro.ref"))
                                    ' A highway is not stored as its macro. It becomes a new
                                    ' key_node named by the macro ref, with one child per
                                    ' referenced zone that holds that zone's offset and its own
                                    ' identification properties.
                                    If mSechighways.Contains(connection("macro.ref")) Then
                                        core_node = mSechighways(connection("macro.ref")).Clone
                                        If core_node Is Nothing Then Continue For

                                        Dim key_node As New xml_node("macro")
                                        key_node("name") = connection("macro.ref")
                                        key_node("class") = "highway"
                                        key_node("parent") = cluster
                                        key_node.Nodes.Add(New xml_node("properties"))

                                        Dim node1 As New xml_node("identification")
                                        node1("name") = "{20001,601}"
                                        key_node("properties").Nodes.add(node1)

                                        For Each zones As xml_node In core_node("connections").Nodes
                                            If zones("ref") IsNot Nothing Then
                                                key_node.Nodes.Add(New xml_node(zones("ref")))
                                                key_node(zones("ref")).Nodes.add(zones("offset"))

                                                Dim zone_properties As New xml_node("properties")
                                                node1 = New xml_node("identification")
                                                node1("name") = "{1001,9810}"
                                                zone_properties.Nodes.Add(node1)
                                                key_node(zones("ref")).Nodes.Add(zone_properties)
                                            End If
                                        Next
                                        ' Boundaries are kept in MapGlobal.Sechighways (below),
                                        ' not on the rebuilt node.
                                        key_node("properties").RemoveSubNodes({"boundaries"})

                                        'saves boundaries for later use
                                        If (core_node("properties.boundaries") IsNot Nothing) AndAlso Not MapGlobal.Sechighways.Contains(key_node("name")) Then MapGlobal.Sechighways.Add(core_node("properties.boundaries"), key_node("name"))

                                        'macro connection
                                        For Each entry As xml_node In CType(connection("macro.connections.connection"), Collection)
                                            ' Lower-cased, so EntryPoint and entrypoint both
                                            ' match.
                                            Dim point_type As String = entry("ref").ToLower
                                            Select Case point_type
                                                Case "entrypoint"
                                                    ' Example: "../../s1/z2" becomes {"s1","z2"}.
                                                    ' path(0) names the sector connection and path(1)
                                                    ' names the zone inside it.
                                                    Dim path() As String = Replace(entry("macro.path"), "../../", "").Split("/"c)

                                                    Dim Val As String = entry("macro.connection")

                                                    'root_node: sector
                                                    'child_node: type ("highway_entry_point") 
                                                    Dim child_node As xml_node = cluster("connections.sectors").Nodes(path(0))("connections.zones").Nodes(path(1))

                                                    ' Links the zone node directly. The key_node child
                                                    ' named after the point type must already exist from
                                                    ' the zone loop above.
                                                    key_node(point_type)("destination") = child_node

                                                    'updates sechighway.
                                                    If MapGlobal.Sechighways.Contains(key_node("name")) Then
                                                        Dim highwayBoundaries As xml_node = MapGlobal.Sechighways(key_node("name"))
                                                        ' The zone's parent is its sector and the sector's
                                                        ' parent is the cluster, so the boundaries entry
                                                        ' learns where this end of the highway lies.
                                                        highwayBoundaries("cluster") = child_node("parent")("parent")("name")
                                                        highwayBoundaries("sector") = child_node("parent")("name")
                                                        highwayBoundaries("zone") = child_node("name")
                                                        highwayBoundaries("name") = key_node("name")
                                                    End If

                                                ' Same resolution as the entry point, applied to the
                                                ' exit end.
                                                Case "exitpoint"
                                                    Dim path() As String = Replace(entry("macro.path"), "../../", "").Split("/"c)

                                                    Dim Val As String = entry("macro.connection")

                                                    'root_node: sector
                                                    'child_node: type ("highway_exit_point")
                                                    Dim child_node As xml_node = cluster("connections.sectors").Nodes(path(0))("connections.zones").Nodes(path(1))

                                                    key_node(point_type)("destination") = child_node

                                                    'updates sechighway.
                                                    If MapGlobal.Sechighways.Contains(key_node("name")) Then
                                                        Dim highwayBoundaries As xml_node = MapGlobal.Sechighways(key_node("name"))
                                                        highwayBoundaries("cluster") = child_node("parent")("parent")("name")
                                                        highwayBoundaries("sector") = child_node("parent")("name")
                                                        highwayBoundaries("zone") = child_node("name")
                                                        highwayBoundaries("name") = key_node("name")
                                                    End If
                                            End Select
                                        Next

                                        ' Stored in the sechighways container under the connection
                                        ' name, and that name is queued for removal from the raw
                                        ' connections.
                                        Item.Nodes.Add(key_node, connection("name"))
                                        entries.Add(connection("name"), connection("name"))

                                        ' Continue skips the generic offset step below, because
                                        ' highway offsets live on each entry and exit child.
                                        If filledContainers.Contains(ref) Then Continue For
                                        filledContainers.Add(ref, ref)
                                        Continue For

                                    End If
                                End If

                                ' Sectors and regions get the connection's offset. If it is
                                ' missing, a zero position is added, so every placed node carries
                                ' an offset.
                                If core_node IsNot Nothing Then
                                    'offset
                                    If connection("offset") Is Nothing Then
                                        Dim node1 As New xml_node("offset")
                                        Dim node2 As New xml_node("position")
                                        node2("x") = 0 : node2("y") = 0 : node2("z") = 0
                                        node1.Nodes.Add(node2)
                                        core_node.Nodes.Add(node1)
                                    Else
                                        core_node.Nodes.Add(connection("offset"))
                                    End If

                                    'selfcorrect sector
                                    If core_node("class") = "sector" Then core_node("parent") = cluster


                                    ' Adding a second connection with the same name throws, both
                                    ' here and in entries.
                                    Item.Nodes.Add(core_node, connection("name"))
                                    entries.Add(connection("name"), connection("name"))
                                    If Not filledContainers.Contains(ref) Then filledContainers.Add(ref, ref)
                                End If

                            End If
                    End Select
                Next
            Next

            'cleanup
            For Each key As xml_node In cluster("connections").Nodes
                ' Any node left without children, including a container whose lookups all failed,
                ' is removed. For example, a sechighways container that received no item gets
                ' removed.
                If key.Nodes.Count = 0 Then entries.Add(key.Name, key.Name)
            Next

            For Each entry As String In entries
                cluster("connections").Nodes.Remove(entry)
            Next

            ' Drops the raw connection entries, so only the typed containers remain.
            cluster("connections").RemoveSubNodes({"connection"})
            cluster.RemoveSubNodes("component")

            ' Lower-casing here makes later lookups in mClusters independent of the case used in
            ' the files.
            cluster("name") = cluster("name").tolower
            If patchId IsNot Nothing Then cluster("patch") = patchId

            mClusters.Add(cluster, cluster("name"))
            counter += 1
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds each raw zone macro into typed containers (gates and the like, named by each
    ''' connection's ref) under its connections node, stores it in mZones, and adds one to counter
    ''' per zone. A gate gets the class "gate", its zone as parent and the properties of its own
    ''' macro; the way it faces on the map goes to MapGlobal.Jumpgates under the gate's name.
    ''' </summary>
    Private Sub parse_Zones(data As Collection, ByRef counter As Integer)
        If data Is Nothing Then Return

        For Each zone As xml_node In data
            If zone("connections") IsNot Nothing Then
                Dim entries As New Collection
                For Each connection As xml_node In zone("connections").Nodes
                    ' Containers added below are walked too; only raw connections are sorted.
                    If connection.Name <> "connection" Then Continue For
                    Dim ref As String = connection("ref")
                    If ref Is Nothing Or connection("name") Is Nothing Then Continue For

                    If Not zone("connections").Nodes.Contains(ref) Then
                        zone("connections").Nodes.Add(New xml_node(ref), ref)
                    End If
                    connection("parent") = zone

                    If ref = "gates" Then
                        connection("class") = "gate"
                        Dim gateMacro As xml_node = GetMacro(connection("macro.ref"))
                        If gateMacro IsNot Nothing AndAlso gateMacro("properties") IsNot Nothing Then connection.Nodes.Add(gateMacro("properties"))

                        ' The jump highway that leaves the gate bends the way the gate faces.
                        Dim direction As Vector3 = New Quaternion(connection("offset.quaternion")).GetMapVector()
                        Dim jumpgate As New xml_node("jumpgate")
                        jumpgate("x") = direction.x
                        jumpgate("z") = direction.z
                        If Not MapGlobal.Jumpgates.Contains(connection("name")) Then MapGlobal.Jumpgates.Add(jumpgate, connection("name"))
                    End If

                    zone("connections").Nodes(ref).Nodes.Add(connection, connection("name"))
                    entries.Add(connection("name"), connection("name"))
                Next

                For Each entry As String In entries
                    zone("connections").Nodes.Remove(entry)
                Next
            End If

            zone("name") = zone("name").tolower
            mZones.Add(zone, zone("name"))
            counter += 1
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds each raw sector macro: default macro content of the same name is appended, every
    ''' zone connection places its zone from mZones (with the connection's offset and the sector as
    ''' parent), and every zone highway becomes a node whose shape and offset go to
    ''' MapGlobal.Zonehighways under the highway's name. The sector is stored in mSectors, and
    ''' counter grows by one per sector.
    ''' </summary>
    Private Sub parse_Sectors(data As Collection, ByRef counter As Integer)
        If data Is Nothing Then Return

        For Each sector As xml_node In data
            If mDefaults.Contains(sector("name")) Then
                For Each subnode As xml_node In CType(mDefaults(sector("name")), xml_node).Nodes
                    sector.Nodes.Add(subnode)
                Next
            End If

            If sector("connections") IsNot Nothing Then
                Dim entries As New Collection
                For Each connection As xml_node In sector("connections").Nodes
                    If connection.Name <> "connection" Then Continue For
                    Dim ref As String = connection("ref")
                    If connection("name") Is Nothing Or connection("macro.ref") Is Nothing Then Continue For

                    Dim item As xml_node = Nothing
                    Select Case ref
                        Case "zones"
                            If Not mZones.Contains(connection("macro.ref")) Then Continue For
                            item = mZones(connection("macro.ref"))
                            If connection("offset") Is Nothing Then
                                Dim node1 As New xml_node("offset")
                                Dim node2 As New xml_node("position")
                                node2("x") = 0 : node2("y") = 0 : node2("z") = 0
                                node1.Nodes.Add(node2)
                                item.Nodes.Add(node1)
                            Else
                                item.Nodes.Add(connection("offset"))
                            End If
                            item("parent") = sector

                        Case "zonehighways"
                            If Not mZonehighways.Contains(connection("macro.ref")) Then Continue For
                            item = New xml_node("macro")
                            item("name") = connection("macro.ref")
                            item("class") = "highway"
                            item("parent") = sector

                            ' The shape is kept together with the place of the highway in the sector.
                            Dim shape As New xml_node("zonehighway")
                            If connection("offset") IsNot Nothing Then shape.Nodes.Add(connection("offset"))
                            Dim boundaries As xml_node = CType(mZonehighways(connection("macro.ref")), xml_node)("properties.boundaries")
                            If boundaries IsNot Nothing Then shape.Nodes.Add(boundaries)
                            If Not MapGlobal.Zonehighways.Contains(item("name")) Then MapGlobal.Zonehighways.Add(shape, item("name"))

                        Case Else
                            Continue For
                    End Select

                    If Not sector("connections").Nodes.Contains(ref) Then
                        sector("connections").Nodes.Add(New xml_node(ref), ref)
                    End If
                    sector("connections").Nodes(ref).Nodes.Add(item, connection("name"))
                    entries.Add(connection("name"), connection("name"))
                Next

                For Each entry As String In entries
                    sector("connections").Nodes.Remove(entry)
                Next
                sector("connections").RemoveSubNodes({"connection"})
            End If
            sector.RemoveSubNodes({"component"})

            sector("name") = sector("name").tolower
            mSectors.Add(sector, sector("name"))
            counter += 1
        Next

    End Sub

    ''' <summary>
    ''' Loads the universe macro, applies extension diffs to its nodes, then calls parse_Galaxy.
    ''' Returns False if the file yields no macro, if the macro has no connections before patching,
    ''' or if the clusters container is empty afterwards.
    ''' </summary>
    Private Function load_Galaxy() As Boolean
        ' Only the first file returned for the universe macro name is read.
        Dim galaxy_file As data_File = data_GetDataFile(data_GetMacroFiles("xu_ep2_universe_macro")(1).path)
        Dim rules As New xml_rules("macro")
        ' The connections element is named as a collector in the parse rules.
        rules.Collector = {"connections"}

        ' The first parsed macro becomes the galaxy root.
        Galaxy = parse_xml_data(data_GetData(galaxy_file, True), rules, Nothing)(1)
        If Galaxy Is Nothing Then Return False

        'diffs
        If Galaxy("connections").Nodes.Count = 0 Then Return False
        ' Diffs are applied to Galaxy.Nodes before parse_Galaxy runs, so parsing sees the patched
        ' connections.
        Extensions_Add_Diffs(Galaxy.Nodes, "/macros/macro[@name='XU_EP2_universe_macro']", "maps\xu_ep2_universe", {"", "connections", "add.connections"}, True, False, "name", "galaxy", 4, Nothing, Nothing)
        parse_Galaxy()

        'diffs might alter clusters
        If Galaxy("connections.clusters").Nodes.Count = 0 Then
            Return False
        Else
            Return True
        End If

    End Function


End Module
