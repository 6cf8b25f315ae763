' Looks up, builds and links nodes of an xml_node map tree, and turns map objects into tooltip
' rows. Clusters, sectors and zones are found by case-insensitive name under their "connections"
' children, while general objects are found by exact class and name anywhere below a universe
' root. UpdateUniverseNodesParent replaces "class:name" strings in parent and destination
' attributes with the referenced nodes, and GetObjectGalaxy can only climb the parent chain once
' that has happened. The exclamation builders fill a Collection of ToolTipInfoString rows and put
' the caption row at position 1, so it always comes first.
Partial Module module_map

    ''' <summary>
    ''' Scans the galaxy's connections.clusters children in order, comparing lower-cased names, so
    ''' the first case-insensitive match wins and Nothing is returned when none matches.
    ''' </summary>
    Public Function GetClusterByName(galaxy As xml_node, clusterName As String) As xml_node
        Dim node As xml_node = Nothing
        For Each nodeCluster As xml_node In galaxy("connections.clusters").Nodes
            If nodeCluster("name").toLower = clusterName.ToLower Then
                node = nodeCluster
                Exit For
            End If
        Next
        Return node
    End Function

    ''' <summary>
    ''' Builds a zone skeleton with an empty stations list, a fixed identification name text
    ''' reference and an offset at the origin (0, 0, 0).
    ''' </summary>
    Public Function CreateNewZone(Optional ByVal name As String = Nothing, Optional ByVal id As String = Nothing) As xml_node
        ' A zone needs a name or an id, so with neither nothing is built.
        If name Is Nothing And id Is Nothing Then Return Nothing
        Dim xmlZone As New xml_node("zone")
        xmlZone("class") = "zone"
        If name IsNot Nothing Then xmlZone("name") = name
        If id IsNot Nothing Then xmlZone("id") = id

        'add connections
        xmlZone.Nodes.Add(New xml_node("connections"))
        ' Each child is added before the dotted path assignments below that address it.
        xmlZone("connections").Nodes.Add(New xml_node("stations"))

        'add properties
        xmlZone.Nodes.Add(New xml_node("properties"))
        xmlZone("properties").Nodes.Add(New xml_node("identification"))
        xmlZone("properties.identification.name") = "{20006,601}"

        'add offset
        xmlZone.Nodes.Add(New xml_node("offset"))
        xmlZone("offset").Nodes.Add(New xml_node("position"))
        xmlZone("offset.position.x") = 0
        xmlZone("offset.position.y") = 0
        xmlZone("offset.position.z") = 0

        'return node
        Return xmlZone
    End Function

    ''' <summary>
    ''' Walks the subtree depth first and replaces every parent or destination value of the form
    ''' "class:name" with the node it names. With an objects collection, the whole reference string
    ''' is used as the key; without one, the universe tree is searched. Values without a colon are
    ''' left as they are, and a reference that cannot be resolved reaches Stop.
    ''' </summary>
    Public Sub UpdateUniverseNodesParent(universe As xml_node, node As xml_node, Optional objects As Collection = Nothing)
        If universe Is Nothing Or node Is Nothing Then Exit Sub

        'update parent object
        Dim parent As String = node("parent")
        If Not parent Is Nothing AndAlso parent.Contains(":") Then
            Dim xmlParent As xml_node = Nothing
            If objects Is Nothing Then
                xmlParent = GetUniverseParent(universe, parent)
            Else
                If objects.Contains(parent) Then xmlParent = objects(parent)
            End If
            If xmlParent Is Nothing Then Stop
            node("parent") = xmlParent
        End If

        'update destination object
        Dim destination As String = node("destination")
        If Not destination Is Nothing AndAlso destination.Contains(":") Then
            ' The tree search runs here before the branch, so when objects is given but lacks the
            ' key, the destination keeps the searched node instead of staying Nothing as parent
            ' does.
            Dim xmlDestination As xml_node = GetUniverseParent(universe, destination)
            If objects Is Nothing Then
                xmlDestination = GetUniverseParent(universe, destination)
            Else
                If objects.Contains(destination) Then xmlDestination = objects(destination)
            End If
            If xmlDestination Is Nothing Then Stop
            node("destination") = xmlDestination
        End If

        'search for child objects
        For Each childnode As xml_node In node.Nodes
            ' Recursing into every child means one call on a root resolves references in the whole
            ' tree.
            UpdateUniverseNodesParent(universe, childnode, objects)
        Next
    End Sub

    ''' <summary>
    ''' Splits a reference such as "sector:abc" into class "sector" and name "abc". Only the first
    ''' two parts are used, so any text after a second colon is ignored.
    ''' </summary>
    Public Function GetUniverseParent(universe As xml_node, parent As String) As xml_node
        If universe Is Nothing Or parent Is Nothing Then Return Nothing
        If Not parent.Contains(":") Then Return Nothing

        'get universe node
        Dim parentInfos() As String = parent.Split(":")
        Return GetUniverseObject(universe, parentInfos(0), parentInfos(1))
    End Function

    ''' <summary>
    ''' Tests the root itself, then searches each child subtree in document order and returns the
    ''' first match. Both class and name must match exactly, with case.
    ''' </summary>
    Public Function GetUniverseObject(universe As xml_node, objectClass As String, objectName As String) As xml_node
        If universe Is Nothing Or objectClass Is Nothing Or objectName Is Nothing Then Return Nothing


        Dim parentNode As xml_node = Nothing
        If universe("class") = objectClass AndAlso universe("name") = objectName Then Return universe

        For Each childnode As xml_node In universe.Nodes
            parentNode = FindUniverseNodeObject(childnode, objectClass, objectName)
            If parentNode IsNot Nothing Then Return parentNode
        Next

        Return parentNode
    End Function

    Public Function FindUniverseNodeObject(universeNode As xml_node, objectClass As String, objectName As String) As xml_node
        If universeNode Is Nothing Or objectClass Is Nothing Or objectName Is Nothing Then Return Nothing
        ' A match needs both the class and the name to be equal.
        If universeNode("class") = objectClass AndAlso universeNode("name") = objectName Then Return universeNode

        ' Children are searched only under nodes of a different class, so an object nested below a
        ' same-class node with another name is never reached.
        If universeNode("class") <> objectClass Then
            For Each childnode As Object In universeNode.Nodes
                ' Entries of Nodes that are not xml_node are skipped.
                If TypeOf childnode Is xml_node Then
                    Dim parentNode As xml_node = FindUniverseNodeObject(childnode, objectClass, objectName)
                    If parentNode IsNot Nothing Then Return parentNode
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same case-insensitive first-match scan as the cluster lookup, over the cluster's
    ''' connections.sectors children; a cluster without that child gives Nothing.
    ''' </summary>
    Public Function GetClusterSectorByName(cluster As xml_node, sectorName As String) As xml_node
        Dim sector As xml_node = Nothing
        If cluster Is Nothing Or sectorName Is Nothing Then Return Nothing
        If cluster("connections.sectors") Is Nothing Then Return Nothing
        For Each nodeSector As xml_node In cluster("connections.sectors").Nodes
            sector = nodeSector
            If sector("name").ToLower = sectorName.ToLower Then
                Return sector
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches zones across all sectors in sector order and returns the first case-insensitive
    ''' name match. Sectors without connections.zones are skipped.
    ''' </summary>
    Public Function GetClusterZoneByName(cluster As xml_node, zoneName As String) As xml_node
        Dim sector As xml_node = Nothing
        Dim zone As xml_node = Nothing
        If cluster Is Nothing Or zoneName Is Nothing Then Return Nothing
        If cluster("connections.sectors") Is Nothing Then Return Nothing
        For Each nodeSector As xml_node In cluster("connections.sectors").Nodes
            sector = nodeSector
            If sector("connections.zones") Is Nothing Then Continue For
            For Each nodeZone As xml_node In sector("connections.zones").Nodes
                zone = nodeZone
                If zone("name").ToLower = zoneName.ToLower Then
                    Return zone
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Climbs parent links until a node of class "galaxy" is found. A parent that is still a
    ''' reference string, not an xml_node, ends the climb with Nothing, so references must be
    ''' resolved first.
    ''' </summary>
    Public Function GetObjectGalaxy(obj As xml_node) As xml_node
        If obj Is Nothing Then Return Nothing
        Dim galaxy As xml_node = Nothing
        If obj("class") = "galaxy" Then Return obj
        Dim parent As Object = obj("parent")
        If Not parent Is Nothing Then
            If TypeOf parent Is xml_node Then
                galaxy = GetObjectGalaxy(parent)
            End If
        End If
        Return galaxy
    End Function

    ''' <summary>
    ''' Returns the caption row, plus an optional value row below it. A missing caption gives
    ''' Nothing rather than an empty collection.
    ''' </summary>
    Public Function getMapObjectExclamations(caption As String, Optional value As String = Nothing, Optional valueColor As Color = Nothing, Optional code As String = Nothing) As Collection
        If caption Is Nothing Then Return Nothing
        Dim toolTipString As New ToolTipInfoString

        Dim exclamations As New Collection
        ' An omitted Color argument arrives as Color.Empty, which is replaced by black.
        If valueColor.IsEmpty Then valueColor = Color.Black

        '#### add object type
        If value IsNot Nothing Then
            toolTipString = New ToolTipInfoString
            toolTipString.IsGroupCaption = True
            toolTipString.Caption = Languages.GetText(value)
            toolTipString.SignState = -1
            toolTipString.CaptionColor = valueColor
            exclamations.Add(toolTipString)
        End If

        toolTipString = New ToolTipInfoString
        toolTipString.IsGroupCaption = True
        toolTipString.Caption = Languages.GetText(caption)
        toolTipString.SignState = 17
        ' Adding with Before:=1 puts the caption ahead of the value row, but Before needs an
        ' existing item, so an empty collection is appended to instead.
        If exclamations.Count > 0 Then
            exclamations.Add(toolTipString, Nothing, 1)
        Else
            exclamations.Add(toolTipString)
        End If

        'return exclamations
        Return exclamations
    End Function

    ''' <summary>
    ''' Returns a two-element array {class id, caption}. Without a macro, or with an unknown one,
    ''' the defaults "unknown" and the default caption text are kept.
    ''' </summary>
    Public Function GetObjectParams(obj As xml_node) As String()
        Dim objectClassID As String = "unknown"
        Dim objectCaption As String = "{10002,201}"

        If obj("macro") IsNot Nothing Then
            Dim objectMacro As xml_node = main.GetMacro(obj("macro"))
            If objectMacro IsNot Nothing Then
                If objectMacro("properties.identification.name") IsNot Nothing Then
                    objectCaption = Languages.GetText(objectMacro("properties.identification.name"))
                End If
                ' The class comes from the macro even when it has no identification name.
                objectClassID = objectMacro("class")

                ' A datavault flag of 1 overrides the macro's class.
                If objectMacro("properties.identification.datavault") = 1 Then
                    objectClassID = "datavault"
                End If

            End If
        End If

        Return {objectClassID, objectCaption}
    End Function

    ''' <summary>
    ''' Rows come out in this order: galaxy caption, sector count, station total with player and
    ''' then other factions, and mining yields. Faction rows are indented with four spaces.
    ''' </summary>
    Public Function GetGalaxyExclamations(galaxy As xml_node, checkRelation As Boolean, relations As Collection, Optional minings As Boolean = True) As Collection
        If galaxy Is Nothing Then Return Nothing
        Dim exclamations As New Collection
        Dim toolTipString As New ToolTipInfoString

        ' Relation filtering is turned off when no relations are supplied.
        If checkRelation And relations Is Nothing Then checkRelation = False
        Dim miningstations As Collection = GetGalaxyAnalyzerMining(galaxy)
        Dim stations As xml_node = GetGalaxyAnalyzerStations(galaxy, checkRelation, relations)


        ' #### add sectors
        toolTipString = New ToolTipInfoString
        toolTipString.IsGroupCaption = True
        toolTipString.Caption = Languages.GetText("{20001,203}:")
        toolTipString.SignState = -1
        ' The grouped format plus Trim turns 1234567 into "1 234 567" and 42 into "42", dropping
        ' the literal spaces left before short numbers.
        toolTipString.Status = Format(galaxy("analyzer.sectors"), "### ### ### ##0").Trim
        toolTipString.StatusColor = Color.Black
        exclamations.Add(toolTipString)

        'add faction stations with more than 0 stations
        If stations.Nodes.Count > 0 Then

            'add total faction amount
            toolTipString = New ToolTipInfoString
            toolTipString.IsGroupCaption = True
            toolTipString.Caption = Languages.GetText("{1001,4}:")
            toolTipString.SignState = -1
            toolTipString.Status = Format(stations("count"), "### ### ##0").Trim
            toolTipString.StatusColor = Color.Black
            exclamations.Add(toolTipString)

            'add player first
            If stations.Nodes.Contains("player") Then
                Dim station As xml_node = stations.Nodes("player")

                toolTipString = New ToolTipInfoString
                toolTipString.IsGroupCaption = True
                toolTipString.Caption = Space(4) & Languages.GetText(station("name"))
                ' Falls back to an empty Color when the station has no colour.
                toolTipString.CaptionColor = If(station("color"), New Color)
                toolTipString.SignState = -1
                toolTipString.Status = Format(station("amount"), "### ### ##0").Trim
                toolTipString.StatusColor = Color.Black
                exclamations.Add(toolTipString)
            End If

            'add other factions
            For Each station As Object In stations.Nodes
                If station("id") <> "player" Then
                    toolTipString = New ToolTipInfoString
                    ' Other factions are plain rows, not group captions.
                    toolTipString.IsGroupCaption = False
                    toolTipString.Caption = Space(4) & Languages.GetText(station("name"))
                    toolTipString.CaptionColor = If(station("color"), New Color)
                    toolTipString.SignState = -1
                    toolTipString.Status = Format(station("amount"), "### ### ##0").Trim
                    toolTipString.StatusColor = Color.Black
                    exclamations.Add(toolTipString)
                End If
            Next

        End If

        ' Mining rows appear only when requested and when the galaxy has mining entries. Each is
        ' coloured by its ware's transport type.
        If minings And miningstations.Count > 0 Then
            toolTipString = New ToolTipInfoString
            toolTipString.IsGroupCaption = True
            toolTipString.Caption = Languages.GetText("{1001,8616}:")
            toolTipString.SignState = -1
            exclamations.Add(toolTipString)

            For Each mining As xml_node In miningstations
                toolTipString = New ToolTipInfoString
                toolTipString.IsGroupCaption = False
                toolTipString.Caption = Space(4) & Languages.GetText(mining("name"))
                toolTipString.CaptionColor = ui_WareTransportColor(Wares(mining("id"))("transport"))
                toolTipString.SignState = -1
                ' The row's status text and colour are left to SetRegionYieldValueParams, which is
                ' given the yield and both fields.
                SetRegionYieldValueParams(mining("yield"), toolTipString.Status, toolTipString.StatusColor)
                exclamations.Add(toolTipString)
            Next
        End If

        'add galaxy caption
        Dim caption As String = Languages.GetText(galaxy("properties.identification.name"))
        ' A galaxy tied to a known complex gets a suffix, e.g. a name "X" with complex name "C"
        ' and nameindex 2 becomes "X (C 2)".
        If galaxy("complex") IsNot Nothing AndAlso module_complex.Complexes.Contains(galaxy("complex")) Then
            Dim nodeComplex As xml_node = module_complex.Complexes(galaxy("complex"))
            Dim title As String = Languages.GetText(nodeComplex("name")).Trim & " " & nodeComplex("nameindex")
            caption = caption & " (" & title & ")"
        End If
        toolTipString = New ToolTipInfoString
        toolTipString.IsGroupCaption = True
        toolTipString.Caption = caption
        toolTipString.SignState = 17
        ' The sector row is always present by now, so Before:=1 is valid and the caption becomes
        ' the first row.
        exclamations.Add(toolTipString, Nothing, 1)

        'return exclamations
        Return exclamations
    End Function

End Module
