Imports System.Drawing

Partial Module module_map

    'finds cluster by name
    Public Function GetClusterByName(galaxy As xml_node, clusterName As String) As xml_node
        ' Matching lowercases both names, so "Cluster_01" finds a cluster named "cluster_01"; the
        ' first match in the order of connections.clusters wins, and Nothing is returned when no
        ' cluster matches.
        GetClusterByName = Nothing

        For Each c As xml_node In galaxy("connections.clusters").Nodes
            If c("name").toLower = clusterName.ToLower Then
                Return c
            End If
        Next
    End Function

    Public Function CreateNewZone(Optional name As String = Nothing, Optional id As String = Nothing) As xml_node

        ' At least one of name or id is needed; when both are missing the caller gets Nothing
        ' instead of a zone.
        If (name Is Nothing) And (id Is Nothing) Then Return Nothing

        ' The zone gets class zone, the given name and/or id, an empty stations list under
        ' connections, a localised identification name and an offset position.
        Dim xmlNode As xml_node = New xml_node("zone")
        xmlNode("class") = "zone"
        If (Not (name Is Nothing)) Then xmlNode("name") = name
        If (Not (id Is Nothing)) Then xmlNode("id") = id

        ' The tree is built parent-first: connections gets a stations child, properties an
        ' identification child and offset a position child, before the dotted paths into them are
        ' assigned.
        xmlNode.Nodes.add(New xml_node("connections"))
        xmlNode("connections").Nodes.add(New xml_node("stations"))
        xmlNode.Nodes.add(New xml_node("properties"))
        xmlNode("properties").Nodes.add(New xml_node("identification"))
        xmlNode("properties.identification.name") = "{20006,601}" 'Zone
        xmlNode.Nodes.add(New xml_node("offset"))
        xmlNode("offset").Nodes.add(New xml_node("position"))
        ' A new zone starts at 0, 0, 0 within its parent.
        xmlNode("offset.position.x") = 0
        xmlNode("offset.position.y") = 0
        xmlNode("offset.position.z") = 0

        Return xmlNode

    End Function

    'update parent and destination references of a node and its children
    Public Sub UpdateUniverseNodesParent(universe As xml_node, node As xml_node, Optional objects As Microsoft.VisualBasic.Collection = Nothing)

        ' Parent and destination values written as "class:name" text are replaced by the node they
        ' name, and every child is then handled the same way, so one call on the root rewrites the
        ' whole subtree.
        If (universe Is Nothing) Or (node Is Nothing) Then Exit Sub

        Dim parent As String = node("parent")

        If (Not (parent Is Nothing)) Then
            ' Only text containing a colon, such as "cluster:Cluster_01", is looked up.
            If parent.contains(":") Then
                Dim p As xml_node = Nothing
                ' Without an objects collection the reference is searched in the universe tree;
                ' with one, it is read from the collection keyed by the full reference text, and a
                ' missing key leaves p as Nothing.
                If objects Is Nothing Then
                    p = GetUniverseParent(universe, parent)
                ElseIf objects.contains(parent) Then
                    p = objects(parent)
                End If
                If p Is Nothing Then
                    Stop
                End If
                ' The node itself is stored in place of the text, so later code such as
                ' GetObjectGalaxy can follow the parent link directly.
                node("parent") = p
            End If
        End If

        Dim destination As String = node("destination")

        If (Not (destination Is Nothing)) Then
            If destination.contains(":") Then
                Dim d As xml_node
                ' The tree lookup runs before the collection check, so when objects is given but
                ' lacks the key, d keeps the node found in the universe.
                d = GetUniverseParent(universe, destination)
                If objects Is Nothing Then
                    d = GetUniverseParent(universe, destination)
                ElseIf objects.contains(destination) Then
                    d = objects(destination)
                End If
                If d Is Nothing Then
                    Stop
                End If
                node("destination") = d
            End If
        End If

        ' Each child is visited with the same objects collection, so the recursion goes as deep as
        ' the tree.
        For Each n As xml_node In node.Nodes
            UpdateUniverseNodesParent(universe, n, objects)
        Next

    End Sub

    'get var of kind of (cluster:name) from current map item
    Public Function GetUniverseParent(universe As xml_node, parent As String) As xml_node
        GetUniverseParent = Nothing
        If (universe Is Nothing) Or (parent Is Nothing) Then Exit Function
        ' Text without a colon yields Nothing.
        If Not (parent.Contains(":")) Then Exit Function

        ' "sector:Sector_01" splits into class "sector" and name "Sector_01"; any text after a
        ' second colon is ignored.
        Dim oa As String() = parent.Split(":"c)
        Return (GetUniverseObject(universe, oa(0), oa(1)))

    End Function

    'get a universe var based on its class and name
    Public Function GetUniverseObject(universe As xml_node,
                                      objectClass As String,
                                      objectName As String) As xml_node
        ' The root itself is checked first, then each direct child through FindUniverseNodeObject,
        ' and the first hit in child order is returned.
        GetUniverseObject = Nothing
        If (universe Is Nothing) Or (objectClass Is Nothing) Or (objectName Is Nothing) Then Exit Function

        If universe("class") = objectClass AndAlso universe("name") = objectName Then
            Return universe
        End If

        For Each node As xml_node In universe.Nodes
            Dim unode As xml_node = FindUniverseNodeObject(node, objectClass, objectName)
            If Not (unode Is Nothing) Then Return unode
        Next

    End Function

    'search in a node and all children for a object type and name
    Public Function FindUniverseNodeObject(universeNode As xml_node,
                                           objectClass As String,
                                           objectName As String) As xml_node
        ' The search is depth-first but does not go into nodes of the searched class that have
        ' another name: looking for cluster X skips every other cluster with its whole subtree,
        ' while nodes of other classes are searched through.
        FindUniverseNodeObject = Nothing
        If (universeNode Is Nothing) Or (objectClass Is Nothing) Or (objectName Is Nothing) Then Exit Function

        If universeNode("class") = objectClass AndAlso universeNode("name") = objectName Then
            Return universeNode
        ElseIf Not (universeNode("class") = objectClass) Then
            For Each on2 As Object In universeNode.Nodes
                ' Only xml_node entries of Nodes are searched; any other entries are passed over.
                If TypeOf on2 Is xml_node Then
                    Dim un As xml_node = FindUniverseNodeObject(on2, objectClass, objectName)
                    If Not (un Is Nothing) Then Return un
                End If
            Next
        End If

    End Function

    Public Function GetClusterSectorByName(cluster As xml_node, sectorName As String) As xml_node
        GetClusterSectorByName = Nothing
        Dim sector As xml_node = Nothing
        ' Nothing is returned when the cluster or name is missing or the cluster has no
        ' connections.sectors.
        If (cluster Is Nothing) Or (sectorName Is Nothing) Then Exit Function

        If cluster("connections.sectors") Is Nothing Then Exit Function

        For Each sector In cluster("connections.sectors").Nodes
            ' The comparison lowercases both sides, and the first matching sector in order wins.
            If sector("name").ToLower = sectorName.ToLower Then
                Return sector
            End If
        Next

        Return Nothing
    End Function

    Public Function GetClusterZoneByName(cluster As xml_node, zoneName As String) As xml_node
        GetClusterZoneByName = Nothing
        Dim sector As xml_node = Nothing
        Dim zone As xml_node = Nothing
        If (cluster Is Nothing) Or (zoneName Is Nothing) Then Exit Function

        ' A cluster without connections.sectors holds no zones, so Nothing is returned.
        If cluster("connections.sectors") Is Nothing Then Exit Function

        For Each sector In cluster("connections.sectors").Nodes
            ' Zones hang under each sector's connections.zones; sectors without that node are
            ' skipped, and the first matching zone across all sectors is returned, compared in
            ' lowercase.
            If sector("connections.zones") IsNot Nothing Then
                For Each zone In sector("connections.zones").Nodes
                    If zone("name").ToLower = zoneName.ToLower Then
                        Return zone
                    End If
                Next
            End If
        Next

        Return Nothing
    End Function

    'get galaxy node obj is located
    Public Function GetObjectGalaxy(obj As xml_node) As xml_node
        GetObjectGalaxy = Nothing
        If (obj Is Nothing) Then Exit Function

        Dim galaxy As xml_node = Nothing

        ' The walk up the parent links ends at the first node of class galaxy.
        If obj("class") = "galaxy" Then
            Return obj
        End If

        Dim p As Object = obj("parent")

        If Not (p Is Nothing) Then
            ' A parent still held as "class:name" text is not a node, so the walk stops there and
            ' Nothing is returned; UpdateUniverseNodesParent must have turned the references into
            ' nodes first.
            If TypeOf p Is xml_node Then
                galaxy = GetObjectGalaxy(p)
            End If
        End If

        Return galaxy

    End Function

    'convert caption and value to exclamation mark entries
    Public Function getMapObjectExclamations(caption As String,
                                             Optional value As String = Nothing,
                                             Optional valueColor As Color = Nothing,
                                             Optional code As String = Nothing) As Microsoft.VisualBasic.Collection

        getMapObjectExclamations = Nothing

        ' Nothing is returned only when caption is missing; otherwise the collection holds the
        ' caption entry and, if value is given, a value entry.
        If caption Is Nothing Then Exit Function

        Dim ttis As New ToolTipInfoString
        getMapObjectExclamations = New Microsoft.VisualBasic.Collection

        ' The default of a Color parameter is the empty colour, so it is turned into black here.
        If valueColor.IsEmpty Then valueColor = Color.Black

        If Not (value Is Nothing) Then
            ttis = New ToolTipInfoString
            ttis.IsGroupCaption = True
            ttis.Caption = Languages.GetText(value)
            ttis.SignState = uiSTYLES_STATE_ICON.NONE
            ttis.CaptionColor = valueColor
            getMapObjectExclamations.Add(ttis)
        End If

        ttis = New ToolTipInfoString
        ttis.IsGroupCaption = True
        ttis.Caption = Languages.GetText(caption)
        ttis.SignState = 19
        ' Adding before index 1 puts the caption entry ahead of the value entry added above.
        If getMapObjectExclamations.Count = 0 Then getMapObjectExclamations.Add(ttis) Else getMapObjectExclamations.Add(ttis, , 1)

    End Function

    Public Function GetObjectParams(obj As xml_node) As String()
        Dim objectClass As String = "unknown"
        ' These defaults are returned unchanged when obj has no macro or GetMacro finds none.
        Dim objectName As String = "{10002,201}"

        'find main node parameters
        If Not (obj("macro") Is Nothing) Then
            Dim [macro] As xml_node = GetMacro(obj("macro"))
            If Not ([macro] Is Nothing) Then
                If Not ([macro]("properties.identification.name") Is Nothing) Then
                    objectName = Languages.GetText([macro]("properties.identification.name"))
                End If
                objectClass = [macro]("class")
                ' A macro with datavault set to 1 reports class "datavault" in place of its own
                ' class, while its name is still used.
                If [macro]("properties.identification.datavault") = 1 Then
                    objectClass = "datavault"
                End If
            End If
        End If

        Return {objectClass, objectName}

    End Function

    Public Function GetGalaxyExclamations(galaxy As xml_node,
                                          checkRelation As Boolean,
                                          relations As Microsoft.VisualBasic.Collection,
                                          Optional minings As Boolean = True) As Microsoft.VisualBasic.Collection

        ' Entries are built in this order: sector count, station total, player stations, other
        ' station types and mining yields; the galaxy name heading is built last but inserted at
        ' the front.
        GetGalaxyExclamations = Nothing
        If galaxy Is Nothing Then Exit Function

        Dim ttis As New ToolTipInfoString
        Dim ex As New Microsoft.VisualBasic.Collection

        ' Relation checks are turned off when no relations collection is given, so the station
        ' analyzer never gets checkRelation True together with relations Nothing.
        If checkRelation And relations Is Nothing Then
            checkRelation = False
        End If

        ' Both analyzers run before any entry is built; mining is computed even when minings is
        ' False.
        Dim miningAL As Microsoft.VisualBasic.Collection = GetGalaxyAnalyzerMining(galaxy)
        Dim stationAL As xml_node = GetGalaxyAnalyzerStations(galaxy, checkRelation, relations)

        ttis = New ToolTipInfoString
        ttis.IsGroupCaption = True
        ttis.Caption = Languages.GetText("{20001,203}:") '{20001,203} Sectors
        ttis.SignState = uiSTYLES_STATE_ICON.NONE
        ' The literal spaces group the digits and Trim drops the unused leading ones, so 1234567
        ' shows as "1 234 567" and 12 as "12".
        ttis.Status = Format(galaxy("analyzer.sectors"), "### ### ### ##0").Trim
        ttis.StatusColor = Color.Black
        ex.Add(ttis)

        'We'll add the stations to the exclamations first
        If stationAL.Nodes.Count > 0 Then
            ttis = New ToolTipInfoString
            ttis.IsGroupCaption = True
            ttis.Caption = Languages.GetText("{1001,4}:") '{1001,4} Station
            ttis.SignState = uiSTYLES_STATE_ICON.NONE
            ttis.Status = Format(stationAL("count"), "### ### ##0").Trim
            ttis.StatusColor = Color.Black
            ex.Add(ttis)

            'Player Stations first
            If stationAL.Nodes.Contains("player") Then
                Dim stationTypeL As xml_node = stationAL.Nodes("player")
                ttis = New ToolTipInfoString
                ttis.IsGroupCaption = True
                ttis.Caption = Space(4) & Languages.GetText(stationTypeL("name"))
                ttis.CaptionColor = stationTypeL("color")
                ttis.SignState = uiSTYLES_STATE_ICON.NONE
                ttis.Status = Format(stationTypeL("amount"), "### ### ##0").Trim
                ttis.StatusColor = Color.Black
                ex.Add(ttis)
            End If

            'Other stations than players
            For Each stationTypeL As Object In stationAL.Nodes
                If stationTypeL("id") <> "player" Then
                    ttis = New ToolTipInfoString
                    ttis.IsGroupCaption = False
                    ttis.Caption = Space(4) & Languages.GetText(stationTypeL("name"))
                    ttis.CaptionColor = stationTypeL("color")
                    ttis.SignState = uiSTYLES_STATE_ICON.NONE
                    ttis.Status = Format(stationTypeL("amount"), "### ### ##0").Trim
                    ttis.StatusColor = Color.Black
                    ex.Add(ttis)
                End If
            Next
        End If


        ' The mining heading has no status; each ware row takes its caption colour from the
        ' transport type of the ware found by its id, and its status fields are passed to
        ' SetRegionYieldValueParams with the yield converted by CInt.
        If minings And miningAL.Count > 0 Then
            'add minings
            ttis = New ToolTipInfoString
            ttis.IsGroupCaption = True
            ttis.Caption = Languages.GetText("{1001,8616}:") '{1001,8616} Mining
            ttis.SignState = uiSTYLES_STATE_ICON.NONE
            ex.Add(ttis)


            For Each amn As xml_node In miningAL
                ttis = New ToolTipInfoString
                ttis.IsGroupCaption = False
                ttis.Caption = Space(4) & Languages.GetText(amn("name"))
                ttis.CaptionColor = ui_WareTransportColor(Wares(amn("id"))("transport"))
                ttis.SignState = uiSTYLES_STATE_ICON.NONE
                SetRegionYieldValueParams(CInt(amn("yield")), ttis.Status, ttis.StatusColor)
                ex.Add(ttis)
            Next

        End If

        Dim gname As String = Languages.GetText(galaxy("properties.identification.name"))
        ' When the galaxy's complex is known, its translated name and index are appended in
        ' brackets, so a complex named Alpha with index 2 turns "Sector X" into "Sector X (Alpha
        ' 2)".
        If Not (galaxy("complex") Is Nothing) Then
            If Complexes.Contains(galaxy("complex")) Then
                Dim complex As xml_node = Complexes(galaxy("complex"))
                Dim name As String = Languages.GetText(complex("name")).Trim & " " & complex("nameindex")
                gname &= " (" & name & ")"
            End If
        End If
        ttis = New ToolTipInfoString
        ttis.IsGroupCaption = True
        ttis.Caption = gname
        ttis.SignState = 19
        ' Inserting before index 1 makes the galaxy name head the list even though it is built
        ' last.
        ex.Add(ttis, , 1)

        Return ex

    End Function

End Module
