' Turns parsed cluster macro nodes into the cluster map, and loads the galaxy macro that starts
' that process. parse_Clusters takes each cluster node and merges in any matching entry from
' mDefaults. It then regroups the cluster's raw connections under one group node per "ref", filled
' with sector and region macros from mSectors and mRegions and with highway nodes built from
' mSechighways. Highway boundaries and endpoints are recorded in MapGlobal.Sechighways, and the
' cluster is stored in mClusters under its lowercased name. load_Galaxy parses the universe macro,
' applies extension diffs, then calls parse_Galaxy and reports success only if clusters resulted.
Partial Module module_map


    ''' <summary>
    ''' Walks every cluster node in data and adds each one to mClusters, raising counter once per
    ''' cluster. When patchId is given it is stored on each cluster as "patch". A Nothing collection
    ''' does nothing.
    ''' </summary>
    Private Sub parse_Clusters(data As Collection, ByRef counter As Long, Optional patchId As String = Nothing)

        If data IsNot Nothing Then

            ' a_Hubs collects the distinct group names that received at least one node; it spans
            ' all clusters in this call.
            Dim a_Hubs As New Collection, add_Defaults As xml_node = Nothing

            For Each cluster As xml_node In data

                ' Names of the raw connection nodes already moved into a group, plus empty group
                ' nodes, all to be removed from "connections" once both passes finish.
                ' Collection.Add with an existing key throws, so a name is added at most once per
                ' cluster.
                Dim unique_Id As New Collection

                If mDefaults.Contains(cluster("name")) Then

                    ' Default child nodes are appended to the cluster itself, so they can bring
                    ' extra connections that the loop below processes too.
                    add_Defaults = mDefaults(cluster("name"))

                    For Each node As xml_node In add_Defaults.Nodes
                        cluster.Nodes.Add(node)
                    Next

                End If

                ' Pass 1 handles everything except sechighways, and pass 2 handles only
                ' sechighways. Highway entry and exit points look up sector zones that only exist
                ' after pass 1 has placed the sectors.
                For j As Integer = 1 To 2

                    For Each connection As xml_node In cluster("connections").Nodes

                        Select Case connection.Name
                            Case "sectors", "sechighways", "regions"
                                ' Skips the group nodes this loop adds to the same "connections"
                                ' collection, so they are not treated as raw connections.
                                Continue For
                            Case Else

                                Dim hub_ref As String = connection("ref")

                                'Pass through sechighways last and prioritize regions and sectors
                                Select Case j
                                    Case 1
                                        If hub_ref = "sechighways" Then Continue For
                                    Case 2
                                        If hub_ref <> "sechighways" Then Continue For
                                End Select

                                Dim connecting_Node As xml_node = Nothing
                                If hub_ref IsNot Nothing Then
                                    ' Creates the group node on first use and keys it by the ref,
                                    ' e.g. ref "sectors" gives cluster("connections.sectors").
                                    If Not cluster("connections").Nodes.Contains(hub_ref) Then
                                        cluster("connections").nodes.Add(New xml_node(hub_ref), hub_ref)
                                    End If
                                    connecting_Node = cluster("connections").Nodes(hub_ref)
                                End If

                                ' Regions are handled even without "macro.ref", because they are
                                ' looked up by "macro.properties.region.ref" instead. Every other
                                ' ref needs both a group node and a "macro.ref".
                                If hub_ref = "regions" OrElse Not (connecting_Node Is Nothing Or connection("macro.ref") Is Nothing) Then

                                    Dim add_Hub As xml_node = Nothing

                                    If hub_ref = "regions" Then

                                        'vanilla and X4 format
                                        If mRegions.Contains(connection("macro.properties.region.ref")) Then

                                            ' Cloned so that renaming and reparenting it under
                                            ' this connection does not change the shared mRegions
                                            ' entry.
                                            add_Hub = mRegions(connection("macro.properties.region.ref")).Clone
                                            add_Hub("name") = connection("name")
                                            add_Hub("class") = "region"
                                            add_Hub("parent") = cluster
                                            add_Hub.Name = "macro"

                                        End If

                                    Else

                                        If mSectors.Contains(connection("macro.ref")) Then

                                            ' Taken without Clone, unlike regions and sechighways,
                                            ' so the offset and parent set below apply to the
                                            ' object held in mSectors.
                                            add_Hub = mSectors(connection("macro.ref"))

                                        End If
                                        If mSechighways.Contains(connection("macro.ref")) Then

                                            ' Cloned before its "connections" are read to rebuild
                                            ' it into highway_Hub.
                                            add_Hub = mSechighways(connection("macro.ref")).Clone

                                            If add_Hub Is Nothing Then
                                                Continue For
                                            End If

                                            'handle complex sechighways node
                                            Dim highway_Hub As New xml_node("macro")
                                            highway_Hub("name") = connection("macro.ref")
                                            highway_Hub("class") = "highway"
                                            highway_Hub("parent") = cluster

                                            highway_Hub.Nodes.Add(New xml_node("properties"))

                                            Dim ident_Hub As New xml_node("identification")
                                            ' Fixed identification names are written as they
                                            ' stand, both here and for each endpoint below.
                                            ident_Hub("name") = "{20001,601}"
                                            highway_Hub("properties").Nodes.add(ident_Hub)

                                            ' Each highway sub-connection that has a ref, such as
                                            ' entrypoint or exitpoint, becomes a child of
                                            ' highway_Hub named by that ref. The child holds the
                                            ' sub-connection's offset and its own
                                            ' properties/identification node.
                                            For Each sechighway_connection As xml_node In add_Hub("connections").Nodes
                                                If sechighway_connection("ref") IsNot Nothing Then
                                                    highway_Hub.Nodes.Add(New xml_node(sechighway_connection("ref")))
                                                    highway_Hub(sechighway_connection("ref")).Nodes.add(sechighway_connection("offset"))
                                                    Dim add_Properties As New xml_node("properties")
                                                    ident_Hub = New xml_node("identification")
                                                    ident_Hub("name") = "{1001,9810}"
                                                    add_Properties.Nodes.Add(ident_Hub)
                                                    highway_Hub(sechighway_connection("ref")).Nodes.Add(add_Properties)
                                                End If
                                            Next

                                            highway_Hub("properties").RemoveSubNodes("boundaries")

                                            'assign path values
                                            If add_Hub("properties.boundaries") IsNot Nothing AndAlso Not MapGlobal.Sechighways.Contains(highway_Hub("name")) Then
                                                'register sechighway access for cluster links and pings
                                                MapGlobal.Sechighways.Add(add_Hub("properties.boundaries"), highway_Hub("name"))
                                            End If

                                            'implement path at connection.sectors.zone level
                                            For Each hub_connection As xml_node In CType(connection("macro.connections.connection"), Collection)

                                                ' Lowercased so that only exact "entrypoint" and
                                                ' "exitpoint" refs match; any other ref is ignored.
                                                Dim connection_Type As String = hub_connection("ref").tolower

                                                Select Case connection_Type

                                                    Case "entrypoint"

                                                        ' The relative path is reduced to sector and zone
                                                        ' names, e.g. "../../sector001/zone002" becomes
                                                        ' {"sector001", "zone002"}. This lookup fails if
                                                        ' pass 1 did not put that sector, with that zone,
                                                        ' into this cluster's sectors group.
                                                        Dim path() As String = Replace(hub_connection("macro.path"), "../../", "").Split("/")
                                                        Dim connection_ref As String = hub_connection("macro.connection")
                                                        Dim sector_Hub As xml_node = cluster("connections.sectors").Nodes(path(0))("connections.zones").Nodes(path(1))
                                                        highway_Hub(connection_Type)("destination") = sector_Hub
                                                        If MapGlobal.Sechighways.Contains(highway_Hub("name")) Then
                                                            Dim sechighway_hub_ref As xml_node = MapGlobal.Sechighways(highway_Hub("name"))
                                                            ' Walks up zone → sector → cluster through the
                                                            ' "parent" links to fill in the registered highway
                                                            ' record.
                                                            sechighway_hub_ref("cluster") = sector_Hub("parent")("parent")("name")
                                                            sechighway_hub_ref("sector") = sector_Hub("parent")("name")
                                                            sechighway_hub_ref("zone") = sector_Hub("name")
                                                            sechighway_hub_ref("name") = highway_Hub("name")
                                                        End If

                                                    Case "exitpoint"

                                                        'basegame
                                                        Dim path() As String = Replace(hub_connection("macro.path"), "../../", "").Split("/")
                                                        Dim connection_ref As String = hub_connection("macro.connection")
                                                        Dim sector_Hub As xml_node = cluster("connections.sectors").Nodes(path(0))("connections.zones").Nodes(path(1))
                                                        highway_Hub(connection_Type)("destination") = sector_Hub
                                                        If MapGlobal.Sechighways.Contains(highway_Hub("name")) Then
                                                            Dim sechighway_hub_ref As xml_node = MapGlobal.Sechighways(highway_Hub("name"))
                                                            sechighway_hub_ref("cluster") = sector_Hub("parent")("parent")("name")
                                                            sechighway_hub_ref("sector") = sector_Hub("parent")("name")
                                                            sechighway_hub_ref("zone") = sector_Hub("name")
                                                            sechighway_hub_ref("name") = highway_Hub("name")
                                                        End If

                                                End Select

                                            Next

                                            ' The finished highway is stored under the
                                            ' connection's name, and Continue For skips the
                                            ' generic macro add below.
                                            connecting_Node.Nodes.Add(highway_Hub, connection("name"))
                                            unique_Id.Add(connection("name"), connection("name"))

                                            If Not a_Hubs.Contains(hub_ref) Then a_Hubs.Add(hub_ref, hub_ref)

                                            Continue For

                                        End If

                                    End If


                                    If add_Hub IsNot Nothing Then 'macro

                                        ' A connection without an offset gets a zero position, so
                                        ' every placed macro carries an offset node.
                                        If connection("offset") Is Nothing Then
                                            Dim add_Offset As New xml_node("offset")
                                            Dim add_Position As New xml_node("position")
                                            add_Position("x") = 0
                                            add_Position("y") = 0
                                            add_Position("z") = 0
                                            add_Offset.Nodes.Add(add_Position)
                                            add_Hub.Nodes.Add(add_Offset)
                                        Else
                                            add_Hub.Nodes.Add(connection("offset"))
                                        End If

                                        'fix game v2.2 change
                                        If add_Hub("class") = "sector" Then
                                            ' Points sector macros at the cluster being built; the
                                            ' entrypoint and exitpoint lookups rely on this link
                                            ' to find the cluster name.
                                            add_Hub("parent") = cluster
                                        End If

                                        ' Stored under the connection name, which is also the key
                                        ' that the cleanup below uses to remove the original raw
                                        ' connection.
                                        connecting_Node.Nodes.Add(add_Hub, connection("name"))

                                        unique_Id.Add(connection("name"), connection("name"))
                                        If Not a_Hubs.Contains(hub_ref) Then a_Hubs.Add(hub_ref, hub_ref)

                                    End If

                                End If

                        End Select

                    Next

                Next

                'add simple and complex connections that has not been added yet
                For Each hubs As xml_node In cluster("connections").Nodes
                    ' Group nodes that never received a child are queued for removal along with
                    ' the moved raw connections.
                    If hubs.Nodes.Count = 0 Then
                        unique_Id.Add(hubs.Name, hubs.Name)
                    End If
                Next

                'remove all duplicates
                For Each id As String In unique_Id
                    cluster("connections").Nodes.Remove(id)
                Next

                ' Any remaining raw "connection" entries and "component" nodes are discarded,
                ' leaving only the group nodes.
                cluster("connections").RemoveSubNodes("connection")

                cluster.RemoveSubNodes("component")

                cluster("name") = cluster("name").tolower
                If patchId IsNot Nothing Then cluster("patch") = patchId

                ' Keyed by the lowercased name; a second cluster with the same name makes
                ' Collection.Add throw.
                mClusters.Add(cluster, cluster("name"))

                counter += 1

            Next


        End If

    End Sub

    ''' <summary>
    ''' Returns True when the galaxy was loaded and yielded clusters, and False (from Nothing) in
    ''' every failure case.
    ''' </summary>
    Private Function load_Galaxy() As Boolean

        load_Galaxy = Nothing

        ' Takes the first match of the universe macro files; the collection is 1-based, as with
        ' the parse result below.
        Dim getFile As Object = main.data_GetMacroFiles("xu_ep2_universe_macro")(1)
        Dim curFile As data_File = data_Files(getFile.path)

        Dim xRules As New xml_rules("macro")
        ' The rules collect the "connections" child of the macro, whose node count is checked
        ' right after.
        xRules.Collector = {"connections"}

        Galaxy = parse_xml_data(data_GetData(curFile), xRules, Nothing)(1)

        ' OrElse ensures "connections" is only read when parsing returned a node.
        If Galaxy Is Nothing OrElse Galaxy("connections").Nodes.Count = 0 Then
            Return Nothing
        End If

        Dim addFirst As String() = {"", "connections", "add.connections"}

        ' Extension diffs for the universe macro are applied to Galaxy's nodes before parse_Galaxy
        ' reads them, so extension connections are included.
        Galaxy.Nodes.Extensions_Add_Diffs("/macros/macro[@name='XU_EP2_universe_macro']", "maps\xu_ep2_universe", addFirst, True, False, "name", "galaxy", 4, Nothing, Nothing)

        parse_Galaxy()

        ' Succeeds only if parse_Galaxy produced at least one cluster under
        ' "connections.clusters".
        If Galaxy("connections.clusters").Nodes.Count = 0 Then
            Return Nothing
        End If

        Return True

    End Function

End Module
