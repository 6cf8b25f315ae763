' Rebuilds the galaxy's connection list into lookup trees. A first pass moves each connection
' whose ref is "clusters" into a clusters container, which holds the matching cluster macro. A
' second pass links the pairs of gates named by "destination" connections to each other. The
' second pass walks connections.clusters, so it needs the first pass to have filled it. Consumed
' connections and the destination container are then removed, and the galaxy gets a new properties
' block and a lowercase name.
Partial Module module_map

#Region "Galaxy"

  Private Sub parse_Galaxy()
    Dim mClusterRefs As New Collection
    Dim RemoveConnections As New Collection
    Dim Nodes As xml_node
    Dim identification As xml_node
    Dim con As xml_node
    Dim subIdx As Integer
    Dim id As String
    Dim conNode As xml_node

    ' Pass 1 handles only ref "clusters" and pass 2 only ref "destination"; any other ref jumps to
    ' NextSub, which moves on to the next connection.
    For subIdx = 1 To 2
      For Each con In Galaxy("connections").Nodes
        Select Case con.Name
          ' The container nodes are skipped because they are added to this same list.
          Case "clusters", "destination"
          Case Else
            id = CType(con("ref"), String)
            Select Case subIdx
              Case 1 : If id <> "clusters" Then GoTo NextSub
              Case 2 : If id <> "destination" Then GoTo NextSub
            End Select
            conNode = Nothing
            If id IsNot Nothing Then
              ' The container named by the ref is created on first use, so every later connection
              ' with that ref adds into the same node.
              If Not Galaxy("connections").Nodes.Contains(id) Then
                Galaxy("connections").nodes.Add(New xml_node(id), id)
              End If
              conNode = CType(Galaxy("connections").Nodes(id), xml_node)
            End If
            If conNode IsNot Nothing Then
              If id = "clusters" Then
                If con("macro.ref") IsNot Nothing Then
                  If mClusters.Contains(CType(con("macro.ref"), String)) Then
                    Dim cluster As xml_node = CType(mClusters.Item(con("macro.ref")), xml_node)
                    ' A connection without an offset gives its cluster a zero offset at position
                    ' 0,0,0.
                    If con("offset") Is Nothing Then
                      Dim offset As New xml_node("offset")
                      Dim position As New xml_node("position")
                      position("x") = 0
                      position("y") = 0
                      position("z") = 0
                      offset.Nodes.Add(position)
                      cluster.Nodes.Add(offset)
                    Else
                      cluster.Nodes.Add(con("offset"))
                    End If
                    cluster("parent") = Galaxy
                    ' The cluster is keyed by the lowercase connection name because destination
                    ' paths are lowercased before lookup and must find it.
                    conNode.Nodes.Add(cluster, CType(con("name").toLower, String))
                    RemoveConnections.Add(con("name"), CType(con("name"), String))
                    If Not mClusterRefs.Contains(id) Then
                      mClusterRefs.Add(id, id)
                    End If
                  End If
                End If
              ElseIf id = "destination" Then
                If con("path") IsNot Nothing Then
                  ' A path such as "../c1/s1/z1/g1" becomes c1, s1, z1, g1, read as the cluster,
                  ' sector, zone and gate names in that order.
                  Dim paths() As String = Replace(CType(con("path").toLower, String), "../", "").Split("/"c)
                  Dim destination As xml_node = CType(Galaxy("connections.clusters").Nodes(paths(0))("connections.sectors").Nodes(paths(1))("connections.zones").Nodes(paths(2))("connections.gates").Nodes(paths(3)), xml_node)
                  ' Unlike path, macro.path is not lowercased before its lookup.
                  paths = Replace(CType(con("macro.path"), String), "../", "").Split("/"c)
                  Dim source As xml_node = CType(Galaxy("connections.clusters").Nodes(paths(0))("connections.sectors").Nodes(paths(1))("connections.zones").Nodes(paths(2))("connections.gates").Nodes(paths(3)), xml_node)

                  'Connect the destination with the source
                  destination("destination") = source
                  source("destination") = destination
                  RemoveConnections.Add(con("name"), CType(con("name"), String))
                End If
              End If
            End If
        End Select
NextSub:
      Next
    Next

    ' The destination container created during pass 2 is dropped too, while the clusters container
    ' stays.
    RemoveConnections.Add("destination", "destination") '<destination name=".."><destination sector="..."/></destination>

    ' Connections are removed by name only after both passes, so each pass still sees the full
    ' list.
    For Each conRef As String In RemoveConnections
      Galaxy("connections").Nodes.Remove(conRef)
    Next

    Galaxy.RemoveSubNodes("properties", "component")
    Galaxy("name") = Galaxy("name").toLower

    Nodes = New xml_node("properties")
    identification = New xml_node("identification")
    identification("name") = "{20002,1}"
    Nodes.Nodes.Add(identification)

    Galaxy.Nodes.Add(Nodes)

    Galaxy("default") = 1
  End Sub

#End Region

End Module
