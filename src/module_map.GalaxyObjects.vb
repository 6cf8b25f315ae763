Imports System.IO

Partial Module module_map


    ''' <summary>
    ''' Runs two passes over GalaxyDefaults. The first attaches plain objects (and stations built
    ''' directly from a macro) as components. The second builds stations from their definitions
    ''' through GetMapStation and then updates sector ownership.
    ''' </summary>
    Private Sub SetGalaxyObjects(ByVal galaxy As xml_node)
        If galaxy Is Nothing Or GalaxyDefaults Is Nothing Then Exit Sub
        If GalaxyDefaults("stations") Is Nothing Then Exit Sub

        Dim obj As xml_node
        Dim stMacro As xml_node
        Dim parent As xml_node
        Dim sector As xml_node
        Dim s As xml_node
        Dim sn As xml_node
        Dim n As xml_node

        ' Both loops add one to c for every node, skipped ones included, so the splash percentage
        ' ends at 100. For example, 30 objects and 70 stations give tc = 100, and after the 50th
        ' node the splash shows 50%.
        Dim tc As Integer = GalaxyDefaults("objects").Nodes.Count + GalaxyDefaults("stations").Nodes.Count
        Dim c As Integer = 0

        For Each obj In GalaxyDefaults("objects").Nodes
            ' Get constructor root object node for map display
            stMacro = Nothing
            c += 1
            Form_SplashNew.SetSplashStatus("Initailizing universe: " & CInt((c * 100) / tc) & "%")
            If obj("object.macro") IsNot Nothing Then
                If Macros.Contains(obj("object.macro")) Then
                    stMacro = CType(Macros(obj("object.macro")), xml_node)
                    ' A cached macro with no children has not been parsed yet. It is parsed once
                    ' here and kept in Macros, so later objects that use the same macro reuse the
                    ' parsed tree.
                    If stMacro.Nodes.Count = 0 Then
                        ' macro is not parsed -> parse
                        ' get & parse xml data  
                        Dim rules As New xml_rules("macro")
                        With rules ' get xml chunks relevant to constructor
                            ' Only the connections, software and statistics parts are collected.
                            ' The listed property branches, source and layers are skipped, which
                            ' keeps the parsed macro small.
                            .SkipNodes = {"properties.effects", "properties.relation", "properties.modification", "properties.explosioneffect", "properties.explosiondamage", "properties.effects", "properties.internalsound", "source", "layers"}
                            .Collector = {"connections", "properties.software", "properties.statistics"}
                        End With
                        Dim dataStr As String = data_GetData(data_GetDataFile(stMacro("value")), True)
                        ' Only the item at index 1 of the parse result is stored under the cached
                        ' macro node.
                        stMacro.Nodes.Add(parse_xml_data(dataStr, rules, Nothing)(1))
                    End If
                    ' Steps down from the cache entry to the parsed macro root, so that "class"
                    ' and "properties" are read from the macro's own content. If the macro is not
                    ' in Macros, stMacro stays Nothing and the object is skipped below.
                    stMacro = CType(stMacro.Nodes.Item(1), xml_node)

                End If
            End If
            If stMacro Is Nothing Or obj("location") Is Nothing Then
                Continue For
            End If

            ' table for macro location
            s = Nothing
            parent = Nothing
            ' Only "zone" and "sector" locations are handled. Any other class leaves s as Nothing,
            ' so nothing is added for that object.
            Select Case CStr(obj("location.class")) ' not supporting locations in clusters or lower
                Case "zone"
                    If mZones.Contains(obj("location.macro")) Then
                        s = CType(mZones(obj("location.macro")), xml_node)
                    End If
                    If s Is Nothing Then
                        Continue For
                    End If
                    parent = CType(s("parent"), xml_node)
                Case "sector"
                    If mSectors.Contains(obj("location.macro")) Then
                        parent = CType(mSectors(obj("location.macro")), xml_node)
                    End If
                    If parent Is Nothing Then
                        Continue For
                    End If
                    ' An object located in a sector is attached to the node at index 1 of that
                    ' sector's zones.
                    s = CType(parent("connections.zones").Nodes(1), xml_node)
            End Select

            If s IsNot Nothing Then
                ' add object/station to the universe
                sn = New xml_node("component") ' can not alter obj content, will result in inconsistent scenario file
                sn("id") = obj("id")
                sn("class") = stMacro("class")
                If obj("owner") IsNot Nothing Then sn("owner") = obj("owner")
                If obj("position") IsNot Nothing Then
                    sn.Nodes.Add(New xml_node("offset"))
                    sn("offset").Nodes.Add(obj("position"))
                End If

                If s("connections") Is Nothing Then s.Nodes.Add(New xml_node("connections")) ' E3 fix
                ' Stations take their display name from the macro's identification and go under
                ' "stations". Other objects carry the macro's "properties" and go under "objects".
                ' Both are keyed by id.
                If CStr(sn("class")) = "station" Then
                    sn("name") = stMacro("properties.identification.name")

                    If s("connections.stations") Is Nothing Then
                        s("connections").Nodes.Add(New xml_node("stations"))
                    End If
                    s("connections.stations").Nodes.Add(sn, sn("id"))
                Else
                    If stMacro("properties") IsNot Nothing Then sn.Nodes.Add(stMacro("properties"))
                    If s("connections.objects") Is Nothing Then
                        s("connections").Nodes.Add(New xml_node("objects"))
                    End If
                    s("connections.objects").Nodes.Add(sn, sn("id"))
                End If
            End If
        Next

        ' Second pass: each station definition is turned into a full station layout by
        ' GetMapStation. The station is then placed in a zone, and it may claim its sector.
        For Each stStat As xml_node In GalaxyDefaults("stations").Nodes
            ' Entries that are not stations, or that have no location, still advance the progress
            ' counter before being skipped.
            If stStat.Name <> "station" Or stStat("location") Is Nothing Then
                c += 1
                Form_SplashNew.SetSplashStatus("Initailizing universe: " & CInt((c * 100) / tc) & "%")
                Continue For
            End If

            c += 1
            Form_SplashNew.SetSplashStatus("Initailizing universe: " & CInt((c * 100) / tc) & "%")

            Dim zone As xml_node = Nothing
            sector = Nothing
            Dim tag As String

            ' zone receives the zone that will hold the station, and sector receives that zone's
            ' sector. For a sector location, the zone at index 1 of that sector is used.
            Select Case CStr(stStat("location.class")) ' world locations not supported
                Case "zone"
                    If mZones.Contains(stStat("location.macro")) Then
                        zone = CType(mZones(stStat("location.macro")), xml_node)
                    End If
                    If zone Is Nothing Then
                        Continue For
                    End If
                    sector = CType(zone("parent"), xml_node)
                Case "sector"
                    If mSectors.Contains(stStat("location.macro")) Then
                        sector = CType(mSectors(stStat("location.macro")), xml_node)
                    End If
                    If sector Is Nothing Then
                        Continue For
                    End If
                    zone = CType(sector("connections.zones").Nodes(1), xml_node)
                Case Else
                    Continue For
            End Select

            ' check station preset or corp/tag selector
            Dim faction As String = stStat("station.select.faction")
            ' A faction set by the station selector wins. Otherwise the definition's owner is
            ' used.
            If faction Is Nothing Then faction = stStat("owner")

            ' check tag
            tag = Nothing
            If stStat("station.select.tags") IsNot Nothing Then
                ' Only the element at index 0 of the tags value is used as the tag.
                tag = stStat("station.select.tags")(0)
            End If
            ' A trading station without a tag is given "tradestation", so both the group lookup
            ' and the ownership rules below treat it as a trade station.
            If tag Is Nothing And stStat("type") = "tradingstation" Then tag = "tradestation"

            ' place station
            n = GetMapStation(stStat, tag)
            If n IsNot Nothing Then
                ' The definition's id replaces the plan id that GetMapStation copied in, so the
                ' station can be found by its definition id.
                n("id") = stStat("id")
                n("tag") = tag
                ' The faction value "faction.player" is stored as the owner "player".
                If faction = "faction.player" Then faction = "player"
                n("owner") = faction
                If zone("connections") Is Nothing Then zone.Nodes.Add(New xml_node("connections")) ' E3 fix
                If zone("connections.stations") Is Nothing Then zone("connections").Nodes.Add(New xml_node("stations"))
                ' The station gets a back link to its zone, following the same "parent" convention
                ' as the mZones entries.
                n("parent") = zone
                zone("connections.stations").Nodes.Add(n, stStat("id"))

                ' try change sector/zone owner
                Select Case tag
                    Case "defence"
                        sector("owner") = faction
                    Case "shipyard"
                        If sector("owner") Is Nothing Then sector("owner") = faction
                    Case "wharf"
                        If sector("owner") Is Nothing Then sector("owner") = faction
                    Case "equipmentdock"
                        If sector("owner") Is Nothing Then sector("owner") = faction
                    Case "tradestation"  ' E3 fix
                        If sector("owner") Is Nothing Then sector("owner") = faction
                    Case "piratebase"
                    Case "piratedock"
                End Select

            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds a station node in one of two ways. With a tag, the faction and tag choose a group,
    ''' the group chooses a construction plan, and each node in that plan becomes a module
    ''' connection. Without a tag, the station is built from the connections of its own macro.
    ''' </summary>
    Public Function GetMapStation(ByVal station As xml_node, ByRef stationTags As String) As xml_node
        If station Is Nothing Then Return Nothing
        Dim faction As String = station("station.select.faction")
        If faction Is Nothing Then faction = station("owner")
        Dim tagId As String = Nothing
        If station("station.select.tags") IsNot Nothing Then
            tagId = station("station.select.tags")(0)
        End If
        If tagId Is Nothing And station("type") = "tradingstation" Then tagId = "tradestation"
        ' With no faction from either the selector or the owner, no station is built, even on the
        ' macro path.
        If faction Is Nothing Then Return Nothing

        Dim mapNode As xml_node = Nothing
        Dim stationPlanId As String
        If tagId IsNot Nothing Then
            Dim stationGroup As String = SelectStationGroup(faction, tagId) ' find required station group by faction and tag
            If stationGroup Is Nothing Then Return Nothing

            stationPlanId = SelectStationPlan(stationGroup)

            ' rewrite planId for specific macro
            '---------------------------------------------------------------------
            If station("station.constructionplan") IsNot Nothing Then
                stationPlanId = CStr(station("station.constructionplan"))
                stationPlanId = stationPlanId.Replace("'", "").Trim
            End If
            '-------------------------------------------------------------------------------------

            If stationPlanId Is Nothing Then Return Nothing
            ' The plan must exist in GalaxyDefaults("plans") under that id. Otherwise no station
            ' is returned.
            If Not GalaxyDefaults("plans").Nodes.Contains(stationPlanId) Then Return Nothing

            Dim rNode As xml_node = CType(GalaxyDefaults("plans").Nodes(stationPlanId), xml_node) ' chosen preset node

            mapNode = GetNewStation()

            mapNode("id") = rNode("id")
            mapNode("name") = rNode("name")
            mapNode("owner") = station("owner")
            mapNode("connection") = "space"

            ' add connections 
            For Each n As xml_node In rNode.Nodes
                ' Each child of the chosen plan adds one connection, using that child's "macro"
                ' value.
                StationAddConnection(mapNode, n("macro"), -1, False, False, True, 1)
            Next
        Else
            If station("station.macro") IsNot Nothing Then
                Dim stMacro As xml_node = GetMacro(CStr(station("station.macro")))
                If stMacro IsNot Nothing Then
                    mapNode = GetNewStation()

                    mapNode("id") = station("id")
                    mapNode("name") = stMacro("properties.identification.name")
                    mapNode("owner") = station("owner")
                    mapNode("connection") = "space"

                    ' add connections 
                    If stMacro("connections") IsNot Nothing Then
                        For Each cn As xml_node In stMacro("connections").Nodes
                            If cn("macro.ref") IsNot Nothing Then StationAddConnection(mapNode, cn("macro.ref"), -1, False, False, True, 1)
                        Next
                    End If

                    tagId = GetStationMapParams(station)(0)
                    ' stationTags is set only on the macro path, and only for the pirate and
                    ' defence icons. Any other icon leaves the caller's tag unchanged.
                    If stMacro("properties.identification.icon") IsNot Nothing Then
                        Select Case stMacro("properties.identification.icon")
                            Case "mapob_piratestation"
                                stationTags = "piratebase"
                            Case "mapob_defensestation"
                                stationTags = "defence"
                        End Select
                    End If

                End If
            Else
                Return Nothing
            End If
        End If

        ' set station position
        If mapNode IsNot Nothing AndAlso station("position") IsNot Nothing Then
            mapNode.Nodes.Add(New xml_node("offset"))
            mapNode("offset").Nodes.Add(New xml_node("position")) ' E3
            mapNode("offset.position.x") = station("position.x")
            mapNode("offset.position.y") = station("position.y")
            mapNode("offset.position.z") = station("position.z")
        End If

        Return mapNode
    End Function

    ''' <summary>
    ''' Returns the group of the first rule in stations_defaults whose tag matches and whose faction
    ''' equals, or lists, the given faction. If several rules match, the order of the rules decides
    ''' which one wins.
    ''' </summary>
    Private Function SelectStationGroup(ByVal faction As String, ByVal tag As String) As String
        If faction Is Nothing Or tag Is Nothing Then Return Nothing
        For Each rule As xml_node In GalaxyDefaults("stations_defaults").Nodes
            If rule("category.tags") = tag Then
                Dim factions As Object = rule("category.faction")
                ' The faction entry of a rule can be a single string, or it can be something
                ' enumerated as a list of faction strings.
                If TypeOf factions Is String Then
                    If factions = faction Then Return CStr(rule("group"))
                Else
                    For Each f As String In factions
                        If f = faction Then Return CStr(rule("group"))
                    Next
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the construction plan selected by the first group with a matching name, or Nothing
    ''' when no group has that name.
    ''' </summary>
    Private Function SelectStationPlan(ByVal stationGroup As String) As String
        For Each rule As xml_node In GalaxyDefaults("groups").Nodes
            If rule("name") = stationGroup Then Return CStr(rule("select.constructionplan"))
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Works on galaxy.Copy and removes "map" children at the cluster, sector, zone and station
    ''' levels. Every zone ends up with a "stations" node, which is emptied when withStations is
    ''' False.
    ''' </summary>
    Public Function CloneGalaxy(ByVal galaxy As xml_node, Optional ByRef sectorsCount As Integer = 0, Optional ByVal withStations As Boolean = True) As xml_node
        Dim nGalaxy As xml_node = galaxy.Copy
        ' remove map data from galaxy
        For Each n As xml_node In nGalaxy("connections.clusters").Nodes ' all clusters
            n.RemoveSubNodes({"map"})
            For Each cs As xml_node In n("connections.sectors").Nodes ' all sectors in cluster
                cs.RemoveSubNodes({"map"})
                ' sectorsCount is added to and never reset. A caller that passes 5 for a galaxy
                ' with 3 sectors gets back 8.
                sectorsCount += 1
                Dim zn As xml_node = CType(cs("connections.zones"), xml_node)
                If zn IsNot Nothing Then
                    For Each zs As xml_node In zn.Nodes
                        zs.RemoveSubNodes({"map"})
                        Dim ps As xml_node = CType(zs("connections.stations"), xml_node)
                        If ps Is Nothing Then
                            ' A zone that has no "stations" node gets an empty one, so every zone
                            ' in the copy has the same structure.
                            If zs("connections") Is Nothing Then zs.Nodes.Add(New xml_node("connections"))
                            zs("connections").Nodes.Add(New xml_node("stations"))
                            ps = CType(zs("connections.stations"), xml_node)
                        End If
                        If withStations Then
                            For Each s As xml_node In ps.Nodes ' all stations in zone
                                s.RemoveSubNodes({"map"})
                            Next
                        Else
                            ps.Nodes.Clear()
                        End If
                    Next
                End If
            Next
        Next
        Return nGalaxy
    End Function

End Module
