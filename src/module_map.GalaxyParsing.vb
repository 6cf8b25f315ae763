Partial Module module_map

#Region "Parse & Patch"

    Private Sub parse_Galaxy()
        Dim filledContainers As New Collection
        Dim nms As New Collection

        For i% = 1 To 2
            ' Pass 1 accepts only ref clusters and pass 2 only ref destination, so each entry is
            ' handled at most once; the clusters and destination containers themselves are
            ' skipped.
            For Each n As xml_node In Galaxy("connections").Nodes
                Select Case n.Name
                    Case "clusters", "destination" : Continue For
                End Select
                Dim s$ = n("ref")
                Select Case i
                    Case 1 : If s <> "clusters" Then Continue For
                    Case 2 : If s <> "destination" Then Continue For
                End Select
                Dim nodes As xml_node = Nothing
                ' The container keyed by the ref value is created on first use and shared by later
                ' entries of that kind.
                If s IsNot Nothing Then
                    If Not Galaxy("connections").Nodes.Contains(s) Then
                        Galaxy("connections").nodes.Add(New xml_node(s), s)
                    End If
                    nodes = Galaxy("connections").Nodes(s)
                End If
                If nodes Is Nothing Then Continue For
                If s = "clusters" Then
                    If n("macro.ref") IsNot Nothing AndAlso mClusters.Contains(n("macro.ref")) Then
                        Dim c As xml_node = mClusters(n("macro.ref"))
                        ' A cluster with no offset gets a zero position, so every placed cluster
                        ' has an offset node.
                        If n("offset") Is Nothing Then
                            Dim off As New xml_node("offset")
                            Dim pos As New xml_node("position")
                            pos("x") = 0
                            pos("y") = 0
                            pos("z") = 0
                            off.Nodes.Add(pos)
                            c.Nodes.Add(off)
                        Else
                            c.Nodes.Add(n("offset"))
                        End If
                        c("parent") = Galaxy
                        nodes.Nodes.Add(c, n("name").toLower)
                        nms.Add(n("name"), n("name"))
                        If Not filledContainers.Contains(s) Then
                            filledContainers.Add(s, s)
                        End If
                    End If
                ElseIf s = "destination" Then
                    If n("path") IsNot Nothing Then
                        ' Example: ../c1/s1/z1/g1 becomes c1, s1, z1, g1, the keys for cluster,
                        ' sector, zone and gate.
                        Dim p$() = Replace(n("path").toLower, "../", "").Split("/")
                        Dim gate As xml_node = Galaxy("connections.clusters").Nodes(p(0))("connections.sectors").Nodes(p(1))("connections.zones").Nodes(p(2))("connections.gates").Nodes(p(3))
                        p = Replace(n("macro.path"), "../", "").Split("/")
                        Dim otherGate As xml_node = Galaxy("connections.clusters").Nodes(p(0))("connections.sectors").Nodes(p(1))("connections.zones").Nodes(p(2))("connections.gates").Nodes(p(3))
                        gate("destination") = otherGate
                        otherGate("destination") = gate
                        nms.Add(n("name"), n("name"))
                    End If
                End If
            Next
        Next

        ' The destination container is removed along with the handled entries, while the clusters
        ' container stays.
        nms.Add("destination", "destination")
        For Each i$ In nms : Galaxy("connections").Nodes.Remove(i) : Next

        Galaxy.RemoveSubNodes("properties", "component")
        Galaxy("name") = Galaxy("name").toLower
        Dim pn As New xml_node("properties")
        Dim pn_id As New xml_node("identification")
        pn_id("name") = "{20002,1}"
        pn.Nodes.Add(pn_id)
        Galaxy.Nodes.Add(pn)
        Galaxy("default") = 1
    End Sub

#End Region

End Module
