Module module_player
    ''' <summary>
    ''' Returns 0 when the player, the category or a matching ware is absent; otherwise the first
    ''' node whose ware equals wareId decides the result.
    ''' </summary>
    Function CheckPlayerGoods(player As xml_node, category As String, wareId As String) As Integer
        If player Is Nothing Then Return 0

        If player(category) IsNot Nothing Then
            For Each node As xml_node In player(category).Nodes
                If node("ware") = wareId Then
                    ' Inventory entries report their stored amount, or 1 when no amount is set; in
                    ' other categories a match only means ownership, so 1 is returned.
                    If category = "inventory" Then
                        If node("amount") IsNot Nothing Then
                            Return CInt(node("amount"))
                        Else
                            Return 1
                        End If
                    Else
                        Return 1
                    End If
                End If
            Next
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Returns Nothing without a player and an empty collection when the category is missing;
    ''' entries are keyed by ware id, so a repeated ware makes Collection.Add throw.
    ''' </summary>
    Function GetPlayerGoodsCategory(player As xml_node, category As String) As Collection
        If player Is Nothing Then Return Nothing

        Dim colResult As New Collection

        If player(category) IsNot Nothing Then
            For Each node As xml_node In player(category).Nodes
                colResult.Add(node, node("ware"))
            Next
        End If

        Return colResult

    End Function

    ''' <summary>
    ''' The list is built only when analyzer.buildprocessors is absent; later calls return the
    ''' stored nodes unchanged.
    ''' </summary>
    Function Analyzer_Player_Buildprocessors(player As xml_node) As Collection
        If player Is Nothing Then Return Nothing

        If player("analyzer.buildprocessors") Is Nothing Then
            ' Creates any missing path nodes so the lookups below do not return Nothing.
            If player("analyzer") Is Nothing Then
                player.Nodes.Add(New xml_node("analyzer"))
            End If

            If player("analyzer.buildprocessors") Is Nothing Then
                player("analyzer").Nodes.Add(New xml_node("buildprocessors"))
            End If

            player("analyzer.buildprocessors").Nodes.Clear()

            Dim colBuildprocessors As Collection = player("analyzer.buildprocessors").Nodes

            Dim colShipTypes As New Collection
            Dim colPlayerBPs As Collection = GetPlayerGoodsCategory(player, "blueprints")
            If colPlayerBPs IsNot Nothing AndAlso colPlayerBPs.Count Then
                Dim nodeBP As xml_node = Nothing

                ' Groups ships whose ware has a player blueprint under a node named after their
                ' class, e.g. two M3 ships give one M3 node with two children; ships lacking a
                ' ware, class or blueprint are skipped.
                For Each node As xml_node In Ships

                    Dim strShipClass As String = node("class")
                    Dim wareShip As xml_node = GetWareByRef(node("name"))
                    If wareShip IsNot Nothing Then
                        Dim strWareId As String = wareShip("id")
                        If colPlayerBPs.Contains(strWareId) AndAlso strShipClass IsNot Nothing Then
                            If Not colShipTypes.Contains(strShipClass) Then
                                colShipTypes.Add(New xml_node(strShipClass), strShipClass)
                            End If
                            Dim nodeShipType As xml_node = colShipTypes(strShipClass)
                            ' Keying by ware id lists each ware once per class.
                            If Not nodeShipType.Nodes.Contains(strWareId) Then
                                nodeBP = New xml_node("ship")
                                nodeBP("id") = strWareId
                                nodeBP("name") = wareShip("name")
                                nodeBP("class") = node("class")
                                nodeShipType.Nodes.Add(nodeBP, strWareId)
                            End If
                        End If
                    End If
                Next
            End If
            ' Stores the class groups as the cached result; it is empty when the player has no
            ' blueprints.
            player("analyzer.buildprocessors").Nodes = colShipTypes
        End If
        Return player("analyzer.buildprocessors").Nodes

    End Function

End Module
