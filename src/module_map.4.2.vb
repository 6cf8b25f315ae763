' Builds the in-memory galaxy map from the default galaxy data. Each listed object and station is
' resolved to a zone, turned into a component node and hung under that zone's connections, and
' sector owners are set from the stations placed in them. Stations are built either from a
' construction plan, chosen by faction and tag through the station defaults and groups, or from a
' station macro's own connections. A copy routine duplicates a galaxy tree with map subnodes
' removed and station lists optionally emptied. Everything reads the shared GalaxyDefaults tree
' and the Macros, mZones and mSectors lookups, and entries those lookups lack are skipped.
Imports X4Builder.module_xml

Partial Module module_map

    Private Sub SetGalaxyObjects(galaxy As xml_node)
        If galaxy Is Nothing Or GalaxyDefaults Is Nothing Then Exit Sub
        If GalaxyDefaults.Item("stations") Is Nothing Then Exit Sub
        ' One counter runs across both passes, so progress is measured against objects plus
        ' stations; with 30 objects and 70 stations, the 45th item processed shows 45%.
        Dim stationsCount As Integer = GalaxyDefaults.Item("objects").Nodes.Count + GalaxyDefaults.Item("stations").Nodes.Count
        Dim count As Integer = 0

        ' First pass: plain objects, each resolved through its macro to decide whether it becomes
        ' a station or a generic object.
        For Each obj_node As xml_node In GalaxyDefaults.Item("objects").Nodes
            Dim macro As xml_node = Nothing
            count += 1
            Form_SplashNew.SetSplashStatus("Initailizing universe: " & CInt(count * 100 / stationsCount) & "%")
            If obj_node.Item("object.macro") IsNot Nothing Then
                If Macros.Contains(obj_node.Item("object.macro")) Then
                    Dim mData As xml_node = Macros(obj_node.Item("object.macro"))
                    ' The macro entry starts holding only the file reference in "value"; the file
                    ' is parsed the first time it is needed and the result is stored in the
                    ' entry's Nodes, so later objects sharing the macro reuse it.
                    If mData.Nodes.Count = 0 Then
                        Dim rules As xml_rules
                        rules = New xml_rules("macro")
                        With rules
                            ' Skipped paths keep the parsed macro small, and collector paths are
                            ' gathered as lists rather than single values.
                            .SkipNodes = {"properties.effects", "properties.relation", "properties.modification", "properties.explosioneffect", "properties.explosiondamage", "properties.effects", "properties.internalsound", "source", "layers"}
                            .Collector = {"connections", "properties.software", "properties.statistics"}
                        End With
                        Dim x As String = data_GetData(data_Files(mData.Item("value")))
                        mData.Nodes.Add(parse_xml_data(x, rules)(1))
                    End If
                    ' The parsed macro root sits at index 1 of the cached entry's Nodes, whether
                    ' it was just parsed or cached earlier.
                    macro = mData.Nodes(1)
                End If
            End If
            ' Objects whose macro could not be found or parsed, or that have no location, are left
            ' off the map.
            If macro Is Nothing Or obj_node.Item("location") Is Nothing Then Continue For
            Dim zone As xml_node = Nothing
            Dim sector As xml_node = Nothing

            ' A zone location is looked up directly and its sector is the zone's parent; a sector
            ' location uses the zone at index 1 of the sector's zones. Any other location class
            ' leaves zone empty and is skipped below.
            Select Case obj_node.Item("location.class")
                Case "zone"
                    If mZones.Contains(obj_node.Item("location.macro")) Then zone = mZones(obj_node.Item("location.macro"))
                    If zone Is Nothing Then Continue For
                    sector = zone.Item("parent")
                Case "sector"
                    If mSectors.Contains(obj_node.Item("location.macro")) Then sector = mSectors(obj_node.Item("location.macro"))
                    If sector Is Nothing Then Continue For
                    zone = sector.Item("connections.zones").Nodes(1)
            End Select

            If zone Is Nothing Then Continue For
            Dim newObject As New xml_node("component")
            newObject("id") = obj_node.Item("id")
            newObject("class") = macro.Item("class")
            If obj_node.Item("owner") IsNot Nothing Then newObject("owner") = obj_node.Item("owner")
            If obj_node.Item("position") IsNot Nothing Then
                newObject.Nodes.Add(New xml_node("offset"))
                newObject.Item("offset").Nodes.Add(obj_node.Item("position"))
            End If

            ' The zone may have no connections container yet; it is created so the stations or
            ' objects list can be added under it.
            If zone.Item("connections") Is Nothing Then zone.Nodes.Add(New xml_node("connections"))

            ' Stations only take their name from the macro, while other objects carry the macro's
            ' whole properties node; both are keyed by id in their list.
            If newObject.Item("class") = "station" Then
                newObject("name") = macro.Item("properties.identification.name")

                If zone.Item("connections.stations") Is Nothing Then zone.Item("connections").Nodes.Add(New xml_node("stations"))
                zone.Item("connections.stations").Nodes.Add(newObject, newObject.Item("id"))

            Else
                If macro.Item("properties") IsNot Nothing Then newObject.Nodes.Add(macro.Item("properties"))
                If zone.Item("connections.objects") Is Nothing Then zone.Item("connections").Nodes.Add(New xml_node("objects"))
                zone.Item("connections.objects").Nodes.Add(newObject, newObject.Item("id"))
            End If
        Next

        ' Second pass: station entries, which are built into full station components with modules
        ' and may also decide the owner of their sector.
        For Each station_node As xml_node In GalaxyDefaults.Item("stations").Nodes
            count += 1
            Form_SplashNew.SetSplashStatus("Initailizing universe: " & CInt(count * 100 / stationsCount) & "%")
            ' Only children named "station" that have a location are placed; other children still
            ' advance the progress counter.
            If station_node.Name = "station" AndAlso station_node.Item("location") IsNot Nothing Then
                Dim zone As xml_node = Nothing
                Dim sector As xml_node = Nothing
                Select Case station_node.Item("location.class")
                    Case "zone"
                        If mZones.Contains(station_node.Item("location.macro")) Then zone = mZones(station_node.Item("location.macro"))
                        If zone Is Nothing Then Continue For
                        sector = zone.Item("parent")
                    Case "sector"
                        If mSectors.Contains(station_node.Item("location.macro")) Then sector = mSectors(station_node.Item("location.macro"))
                        If sector Is Nothing Then Continue For
                        zone = sector.Item("connections.zones").Nodes(1)
                End Select
                If zone Is Nothing Then Continue For
                ' The selected faction takes precedence over the owner attribute; the same rule is
                ' repeated inside GetMapStation.
                Dim faction As String = station_node.Item("station.select.faction")
                If faction Is Nothing Then faction = station_node.Item("owner")
                Dim tag As String = Nothing
                If station_node.Item("station.select.tags") IsNot Nothing Then tag = station_node.Item("station.select.tags")(0)
                ' A trading station with no tag is treated as a trade station, so it still gets a
                ' construction plan and can claim an unowned sector.
                If tag Is Nothing And station_node.Item("type") = "tradingstation" Then tag = "tradestation"

                ' The tag is passed by reference: for macro-built stations GetMapStation may
                ' replace it with "piratebase" or "defence" from the macro icon, which then drives
                ' the owner logic below.
                Dim newStation As xml_node = GetMapStation(station_node, tag)
                If newStation IsNot Nothing Then
                    newStation("id") = station_node.Item("id")
                    newStation("tag") = tag
                    ' The player faction is stored under the short name "player" in the map.
                    If faction = "faction.player" Then faction = "player"
                    newStation("owner") = faction
                    If zone.Item("connections") Is Nothing Then zone.Nodes.Add(New xml_node("connections"))
                    If zone.Item("connections.stations") Is Nothing Then zone.Item("connections").Nodes.Add(New xml_node("stations"))
                    ' The id set here overrides the plan id that GetMapStation gave the station,
                    ' and the parent link lets the station reach its zone.
                    newStation("parent") = zone
                    zone.Item("connections.stations").Nodes.Add(newStation, station_node.Item("id"))

                    ' A defence station always takes the sector, even from an earlier owner;
                    ' shipyards, wharfs, equipment docks and trade stations claim it only while it
                    ' is unowned, so the first one processed wins. Pirate stations never change
                    ' ownership.
                    Select Case tag
                        Case "defence"
                            sector.Item("owner") = faction
                        Case "shipyard"
                            If sector.Item("owner") Is Nothing Then sector.Item("owner") = faction
                        Case "wharf"
                            If sector.Item("owner") Is Nothing Then sector.Item("owner") = faction
                        Case "equipmentdock"
                            If sector.Item("owner") Is Nothing Then sector.Item("owner") = faction
                        Case "tradestation"
                            If sector.Item("owner") Is Nothing Then sector.Item("owner") = faction
                        Case "piratebase"
                        Case "piratedock"
                    End Select
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no faction or no usable plan or macro. Tagged stations are
    ''' built from a construction plan; untagged ones are built from the station macro.
    ''' </summary>
    Public Function GetMapStation(station As xml_node, ByRef stationTags As String) As xml_node

        If station Is Nothing Then Return Nothing
        Dim faction As String = station.Item("station.select.faction")
        If faction Is Nothing Then faction = station.Item("owner")
        Dim tag As String = Nothing
        If station.Item("station.select.tags") IsNot Nothing Then tag = station.Item("station.select.tags")(0)
        If tag Is Nothing And station.Item("type") = "tradingstation" Then tag = "tradestation"
        If faction Is Nothing Then Return Nothing

        Dim newStation As xml_node = Nothing
        If tag IsNot Nothing Then
            Dim stationGroup As String = SelectStationGroup(faction, tag) 'Select station group
            If stationGroup Is Nothing Then Return Nothing

            Dim stationPlan As String = SelectStationPlan(stationGroup) 'Select station plan by group
            ' An explicit construction plan overrides the one picked by group; quotes are
            ' stripped, so "'plan_a' " becomes "plan_a".
            If station.Item("station.constructionplan") IsNot Nothing Then
                stationPlan = station.Item("station.constructionplan")
                stationPlan = stationPlan.Replace("'", "").Trim
            End If
            If stationPlan Is Nothing Then Return Nothing
            ' The plan name must exist among the known plans, otherwise no station is built.
            If Not GalaxyDefaults.Item("plans").Nodes.Contains(stationPlan) Then Return Nothing
            Dim newStationNode As xml_node = GalaxyDefaults.Item("plans").Nodes(stationPlan)

            newStation = GetNewStation()
            ' Id and name come from the plan node; the owner is the raw owner attribute, not the
            ' resolved faction.
            newStation("id") = newStationNode.Item("id")
            newStation("name") = newStationNode.Item("name")
            newStation("owner") = station.Item("owner")
            newStation("connection") = "space"
            For Each mNode As xml_node In newStationNode.Nodes
                ' Each module macro of the plan is attached in plan order, always with the same
                ' fixed arguments.
                StationAddConnection(newStation, mNode.Item("macro"), -1, False, False, True, 1)
            Next
        Else
            ' Untagged stations need a station macro; a missing macro or one GetMacro cannot
            ' resolve yields Nothing.
            If station.Item("station.macro") IsNot Nothing Then
                Dim m As xml_node = GetMacro(station.Item("station.macro"))
                If m IsNot Nothing Then
                    newStation = GetNewStation()
                    newStation("id") = station.Item("id")
                    newStation("name") = m.Item("properties.identification.name")
                    newStation("owner") = station.Item("owner")
                    newStation("connection") = "space"
                    If m.Item("connections") IsNot Nothing Then
                        For Each node As xml_node In m.Item("connections").Nodes
                            ' Only connections that reference another macro become modules.
                            If node.Item("macro.ref") IsNot Nothing Then
                                StationAddConnection(newStation, node.Item("macro.ref"), -1, False, False, True, 1)
                            End If
                        Next
                    End If
                    tag = GetStationMapParams(station)(0)
                    If m.Item("properties.identification.icon") IsNot Nothing Then
                        ' The map icon is the only source of a tag for macro-built stations; any
                        ' other icon leaves the caller's tag unchanged.
                        Select Case m.Item("properties.identification.icon")
                            Case "mapob_piratestation"
                                stationTags = "piratebase"
                            Case "mapob_defensestation"
                                stationTags = "defence"
                        End Select
                    End If
                End If
            End If
        End If
        If newStation IsNot Nothing Then
            ' The position is copied field by field into a fresh offset node, so x, y and z each
            ' come from the source station.
            If station.Item("position") IsNot Nothing Then
                newStation.Nodes.Add(New xml_node("offset"))
                newStation.Item("offset").Nodes.Add(New xml_node("position"))
                newStation.Item("offset.position.x") = station.Item("position.x")
                newStation.Item("offset.position.y") = station.Item("position.y")
                newStation.Item("offset.position.z") = station.Item("position.z")
            End If
        End If
        Return newStation
    End Function

    ''' <summary>
    ''' Select station group from the list by faction and tag as faction can rent station plans from another race
    ''' </summary>
    ''' <param name="faction">Faction of station owner</param>
    ''' <param name="tag">Station tag, must be: defence, shipyard, wharf, equipmentdock, tradestation</param>
    Private Function SelectStationGroup(faction As String, tag As String) As String
        If faction Is Nothing Or tag Is Nothing Then Return Nothing
        ' Defaults are scanned in order and the first entry whose tag matches and whose faction
        ' list contains the faction wins; this allows one faction's stations to come from another
        ' race's group.
        For Each node As xml_node In GalaxyDefaults.Item("stations_defaults").Nodes
            If node.Item("category.tags") = tag Then
                Dim factionList = node.Item("category.faction")
                ' The faction field is either one name or a list of names, so both shapes are
                ' handled.
                If TypeOf factionList Is String Then
                    If factionList <> faction Then Continue For
                    Return node.Item("group")
                Else
                    For Each item As String In factionList
                        If item = faction Then Return node.Item("group")
                    Next
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the construction plan of the first group with the given name, or Nothing when no
    ''' group matches.
    ''' </summary>
    Private Function SelectStationPlan(stationGroup As String) As String
        For Each node As xml_node In GalaxyDefaults.Item("groups").Nodes
            If node.Item("name") = stationGroup Then Return node.Item("select.constructionplan")
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Works on the copy, removing map subnodes at cluster, sector, zone and station level. Sectors
    ''' are added onto sectorsCount, so a caller passing 5 gets 5 plus the sector count.
    ''' </summary>
    Function CloneGalaxy(galaxy As xml_node, Optional ByRef sectorsCount As Integer = Nothing, Optional withStations As Boolean = True) As xml_node
        CloneGalaxy = galaxy.Copy
        For Each clusterNode As xml_node In CloneGalaxy.Item("connections.clusters").Nodes
            clusterNode.RemoveSubNodes({"map"})
            For Each sectorNode As xml_node In clusterNode.Item("connections.sectors").Nodes
                sectorNode.RemoveSubNodes({"map"})
                sectorsCount += 1
                Dim zonessNode As xml_node = sectorNode.Item("connections.zones")
                If zonessNode IsNot Nothing Then
                    For Each zoneNode As xml_node In zonessNode.Nodes
                        zoneNode.RemoveSubNodes({"map"})
                        Dim stationsNode As xml_node = zoneNode.Item("connections.stations")
                        ' Every zone in the copy ends up with a stations list, even an empty one,
                        ' because a new list is added when none exists.
                        If stationsNode Is Nothing Then
                            zoneNode.Item("connections").Nodes.Add(New xml_node("stations"))
                            stationsNode = zoneNode.Item("connections.stations")
                        End If
                        If withStations Then
                            For Each station_node As xml_node In stationsNode.Nodes
                                station_node.RemoveSubNodes({"map"})
                            Next
                        Else
                            ' With stations excluded, every zone keeps an empty stations list
                            ' instead of losing it.
                            stationsNode.Nodes.Clear()
                        End If
                    Next
                End If
            Next
        Next
    End Function
End Module
