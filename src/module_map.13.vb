' Builds the in-memory universe map from game data files. map_Load first streams the base
' mapdefaults file, then each extension's mapdefaults file, into map_Default objects. It then
' calls load_Map, which runs a fixed chain of loaders that fill module-level collections, builds
' the GalaxyDefaults tree, computes sector population and passes Galaxy to SetGalaxyObjects. The
' working collections are shared between the loaders and are set to Nothing after a successful
' load. The first loader that returns False stops the chain, and map_Load then returns False.
Imports System.IO
Imports System.Xml

Partial Module module_map

    ''' <summary>
    ''' Root of the galaxy defaults tree, filled by load_GalaxyDefaults with children keyed "plans",
    ''' "groups", "stations_defaults", "objects", "stations", "hiddenStations" and "products".
    ''' </summary>
    Public GalaxyDefaults As New xml_node("defaults")

    Public MapGlobal As New MapGlobalParams

    ''' <summary>
    ''' Set to Nothing at the end of a successful load_Map.
    ''' </summary>
    Private mRefs As New Collection

    ''' <summary>
    ''' Returns True only when both phases succeed; the ElseIf chain means load_Map is never run if
    ''' the map defaults failed to parse.
    ''' </summary>
    Public Function map_Load() As Boolean
        Dim result As Boolean = False
        If map_Defaults Is Nothing Then
            map_Defaults = New Collection
        End If
        ' Clearing an existing collection makes a repeated load start empty instead of mixing with
        ' entries from an earlier run.
        map_Defaults.Clear()
        If Not map_LoadDefaults() Then
            result = False
        ElseIf Not load_Map() Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function

    Private Function map_LoadDefaults() As Boolean
        ' The base file is mandatory; extension files alone cannot supply map defaults.
        If Not data.data_Files.Contains("libraries\mapdefaults") Then Return False
        If Not parse_MapDefaults(data.data_GetData(data.data_Files("libraries\mapdefaults"))) Then Return False

        ' Extensions are parsed after the base file and in collection order, so a dataset with the
        ' same Id in a later file replaces the earlier one.
        For Each extension As ext.Extension In ext.Extensions
            Dim path As String = "extensions\" & extension.Id & "\libraries\mapdefaults"
            If data.data_Files.Contains(path) Then
                If Not parse_MapDefaults(data.data_GetData(data.data_Files(path))) Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Streams one mapdefaults XML document and turns each top-level dataset element into a
    ''' map_Default stored in map_Defaults. Any element other than dataset is skipped whole. Only
    ''' identification and area inside properties are read.
    ''' </summary>
    Private Function parse_MapDefaults(data As String) As Boolean
        If data Is Nothing Then Return False
        Try
            Dim settings As New XmlReaderSettings
            settings.ConformanceLevel = ConformanceLevel.Document
            Dim reader As XmlReader = XmlReader.Create(New StringReader(data), settings)
            reader.MoveToContent()
            While Not reader.EOF
                With reader
                    .Read()
                    If .IsStartElement() Then
                        Select Case .Name
                            Case "dataset"
                                Dim macroName As String = .GetAttribute("macro")
                                Dim description As String = Nothing
                                Dim name As String = Nothing
                                Dim sunlight As Single = 0
                                Dim economy As Single = 0
                                Dim security As Single = 0
                                Dim systemId As Integer = -1
                                Dim node As xml_node = Nothing
                                ' An empty dataset still produces a map_Default, with name and
                                ' description Nothing, zero sunlight, economy and security, and
                                ' systemId -1.
                                If Not .IsEmptyElement Then
                                    Do
                                        .Read()
                                        If .IsStartElement() Then
                                            Select Case .Name
                                                Case "properties"
                                                    If Not .IsEmptyElement Then
                                                        ' Reads descendants of properties until the reader
                                                        ' reaches a node named properties again, which is
                                                        ' its end tag.
                                                        Do
                                                            .Read()
                                                            If .IsStartElement() Then
                                                                Select Case .Name
                                                                    Case "identification"
                                                                        name = .GetAttribute("name")
                                                                        description = .GetAttribute("description")
                                                                        Dim systemValue As String = .GetAttribute("system")
                                                                        ' systemId keeps -1 when the attribute is absent or
                                                                        ' blank. A non-numeric value makes CInt throw, and
                                                                        ' the Catch below turns that into a False result.
                                                                        If systemValue IsNot Nothing AndAlso systemValue.Trim().Length <> 0 Then
                                                                            systemId = CInt(systemValue)
                                                                        End If
                                                                    Case "area"
                                                                        ' Val yields 0 for a missing or non-numeric
                                                                        ' attribute, so sunlight="0.75" becomes 0.75 while
                                                                        ' sunlight="" or "abc" becomes 0 without an error.
                                                                        sunlight = CSng(Val(.GetAttribute("sunlight")))
                                                                        economy = CSng(Val(.GetAttribute("economy")))
                                                                        security = CSng(Val(.GetAttribute("security")))
                                                                End Select
                                                            End If
                                                        Loop While .Name <> "properties"
                                                    End If
                                                Case Else
                                                    ' sources is deliberately not skipped, so its
                                                    ' children are visited by this same loop and fall
                                                    ' into this Case Else themselves.
                                                    If Not .IsEmptyElement And .Name <> "sources" Then
                                                        .Skip()
                                                    End If
                                            End Select
                                        End If
                                    Loop While .Name <> "dataset"
                                End If
                                ' The last argument is always Nothing here, since node is never
                                ' assigned.
                                Dim mapDefault As New map_Default(macroName, name, description, sunlight, economy, security, systemId, node)
                                ' Remove-then-add makes the last dataset seen for an Id win, both
                                ' within one file and across base and extension files.
                                If map_Defaults.Contains(mapDefault.Id) Then
                                    map_Defaults.Remove(mapDefault.Id)
                                End If
                                map_Defaults.Add(mapDefault, mapDefault.Id)
                            Case Else
                                If Not .IsEmptyElement Then
                                    .Skip()
                                End If
                        End Select
                    End If
                End With
            End While
            reader.Close()
        Catch ex As Exception
            ' Datasets added before the failure stay in map_Defaults; only the return value
            ' reports the error.
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Assembles GalaxyDefaults from construction plans, station groups, station definitions and
    ''' the god file, each merged with extension data. Returns False when a required section comes
    ''' back empty.
    ''' </summary>
    Private Function load_GalaxyDefaults() As Boolean
        Dim rules As New xml_rules("plans")
        Dim plans, groups As xml_node
        Dim addNodes As IList(Of String)
        Dim stations As xml_node
        Dim godNodes As Collection
        Dim objects, gamestart, products As xml_node

        With rules
            .SkipNodes = New String() {"plan.entry.predecessor", "plan.entry.offset"}
            .Collector = New String() {"", "plan"}
        End With
        ' parse_xml_data returns a 1-based Collection; item 1 is the single collected root node.
        plans = parse_xml_data(data.data_GetData(data.data_Files("libraries\constructionplans")), rules, Nothing)(1)
        ' This return happens before GalaxyDefaults is cleared, so a failed reload leaves the
        ' previous tree in place.
        If plans.Nodes.Count = 0 Then Return False

        ' EntryNode is set only after the base parse, so it applies to the extension merge call.
        rules.EntryNode = "plan"
        ext.Extensions_Add_Data(plans.Nodes, "libraries\constructionplans", rules, True, Nothing, Nothing, "id", 4, Nothing)
        GalaxyDefaults.Nodes.Clear()
        GalaxyDefaults.Nodes.Add(plans, "plans")

        rules = New xml_rules("groups")
        rules.Collector = New String() {""}
        groups = parse_xml_data(data.data_GetData(data.data_Files("libraries\stationgroups")), rules, Nothing)(1)
        If groups.Nodes.Count = 0 Then Return False

        addNodes = New String() {"", "add"}
        ' Extension diffs are applied under the "/groups" root, matching existing entries by their
        ' name attribute.
        ext.Extensions_Add_Diffs(groups.Nodes, "/groups", "libraries\stationgroups", addNodes, True, False, "name", Nothing, 4, Nothing, Nothing)
        ' Pirate extension groups are appended without a key and without checking for duplicates.
        If ext.Extensions IsNot Nothing AndAlso ext.Extensions.Contains("ego_dlc_pirate") Then
            Dim pirateGroups As xml_node = parse_xml_data(data.data_GetData(data.data_Files("extensions\ego_dlc_pirate\libraries\stationgroups")), rules, Nothing)(1)
            If pirateGroups IsNot Nothing Then
                For Each group As xml_node In pirateGroups.Nodes
                    groups.Nodes.Add(group)
                Next
            End If
        End If
        GalaxyDefaults.Nodes.Add(groups, "groups")

        rules = New xml_rules("stations")
        rules.Collector = New String() {""}
        stations = parse_xml_data(data.data_GetData(data.data_Files("libraries\stations")), rules, Nothing)(1)
        If stations.Nodes.Count = 0 Then Return False

        addNodes = New String() {"", "add"}
        ext.Extensions_Add_Diffs(stations.Nodes, "/stations", "libraries\stations", addNodes, True, False, "id", Nothing, 4, Nothing, Nothing)
        If ext.Extensions IsNot Nothing AndAlso ext.Extensions.Contains("ego_dlc_pirate") Then
            Dim pirateStations As xml_node = parse_xml_data(data.data_GetData(data.data_Files("extensions\ego_dlc_pirate\libraries\stations")), rules, Nothing)(1)
            If pirateStations IsNot Nothing Then
                For Each station As xml_node In pirateStations.Nodes
                    ' A pirate station is added only when its id is not already a key, so base and
                    ' diff-patched stations take precedence.
                    If Not stations.Nodes.Contains(CStr(station("id"))) Then
                        stations.Nodes.Add(station, CStr(station("id")))
                    End If
                Next
            End If
        End If
        ' Renamed and stored under "stations_defaults" because the "stations" key is used below
        ' for the god file's stations.
        stations.Name = "stations_defaults"
        GalaxyDefaults.Nodes.Add(stations, "stations_defaults")

        rules = New xml_rules("god")
        rules.Collector = New String() {"objects", "stations", "products"}
        godNodes = parse_xml_data(data.data_GetData(data.data_Files("libraries\god")), rules, Nothing)(1).Nodes
        ' Fewer than three collected sections cannot fill objects, stations and products.
        If godNodes Is Nothing OrElse godNodes.Count < 3 Then Return False

        addNodes = New String() {"", "add"}
        ext.Extensions_Add_Diffs(godNodes, "/god", "libraries\god", addNodes, True, False, "id", Nothing, 4, Nothing, Nothing)
        ' The god sections are taken by position: 1 is objects, 2 is stations, 3 is products, as
        ' ordered in the Collector.
        objects = godNodes(1)
        Dim separated As xml_node = SeparateGodGamestartStation(godNodes(2))
        stations = separated("stations")
        gamestart = separated("gamestart")
        products = godNodes(3)
        ' Or evaluates all three operands, so each of stations, objects and products must be
        ' non-Nothing here.
        If objects.Nodes.Count = 0 Or stations.Nodes.Count = 0 Or products.Nodes.Count = 0 Then Return False

        GalaxyDefaults.Nodes.Add(objects, "objects")
        GalaxyDefaults.Nodes.Add(stations, "stations")
        ' Stations that carry a gamestart quota are stored under the key "hiddenStations".
        GalaxyDefaults.Nodes.Add(gamestart, "hiddenStations")
        GalaxyDefaults.Nodes.Add(products, "products")
        Return True
    End Function

    ''' <summary>
    ''' Splits god stations into two child lists, "stations" and "gamestart", adding
    ''' station.Clone(True, True) rather than the station itself. The gamestart list receives
    ''' stations with a gamestart quota path. Returns Nothing for a Nothing input.
    ''' </summary>
    Private Function SeparateGodGamestartStation(stations As xml_node) As xml_node
        If stations Is Nothing Then Return Nothing

        Dim separated As New xml_node("separated_stations")
        separated.Nodes.Add(New xml_node("stations"))
        separated.Nodes.Add(New xml_node("gamestart"))
        For Each station As xml_node In stations.Nodes
            ' The dotted path looks up the gamestart value of a quota under quotas; any
            ' non-Nothing value sends the station to the gamestart list.
            If station("quotas.quota.gamestart") IsNot Nothing Then
                separated("gamestart").Nodes.add(station.Clone(True, True))
            Else
                separated("stations").Nodes.add(station.Clone(True, True))
            End If
        Next
        Return separated
    End Function

    ''' <summary>
    ''' Runs every map loader in a fixed order and then initialises the galaxy objects. A failure
    ''' returns False immediately, leaving the collections partly filled.
    ''' </summary>
    Private Function load_Map() As Boolean
        ' The Is Nothing checks recreate collections that a previous successful load set to
        ' Nothing.
        If mDefaults Is Nothing Then mDefaults = New Collection
        If mRegions Is Nothing Then mRegions = New Collection
        If RegionYields Is Nothing Then RegionYields = New Collection
        If mZonehighways Is Nothing Then mZonehighways = New Collection
        If mSechighways Is Nothing Then mSechighways = New Collection
        If mZones Is Nothing Then mZones = New Collection
        If mSectors Is Nothing Then mSectors = New Collection
        If mClusters Is Nothing Then mClusters = New Collection

        mDefaults.Clear()
        mRegions.Clear()
        RegionYields.Clear()
        mZonehighways.Clear()
        mSechighways.Clear()
        mZones.Clear()
        mSectors.Clear()
        mClusters.Clear()

        Dim watch As New Stopwatch
        watch.Start()

        ' Each step must succeed before the next runs; galaxy defaults come last, after clusters
        ' and the galaxy.
        If Not load_MapDefaults() Then Return False
        If Not load_Regions() Then Return False
        If Not load_RegionYields() Then Return False
        If Not load_Zonehighways() Then Return False
        If Not load_Sechighways() Then Return False
        If Not load_Zones() Then Return False
        If Not load_Sectors() Then Return False
        If Not load_Clusters() Then Return False
        If Not load_Galaxy() Then Return False
        If Not load_GalaxyDefaults() Then Return False

        ' Population is computed only after every loader has finished filling the collections.
        For Each sector As xml_node In mSectors
            GetSectorPopulation(sector)
        Next
        watch.Stop()

        My.Forms.Form_SplashNew.SetSplashStatus("Initailizing universe")
        SetGalaxyObjects(Galaxy)

        ' RegionYields is not released here, so it stays available after loading, unlike the other
        ' working collections.
        mDefaults = Nothing
        mRegions = Nothing
        mZonehighways = Nothing
        mSechighways = Nothing
        mZones = Nothing
        mSectors = Nothing
        mClusters = Nothing
        mRefs = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Loads base map defaults as xml_node trees keyed by their macro attribute. Collector lists
    ''' the paths whose repeated children are gathered as lists. Extension data is merged afterwards
    ''' by macro.
    ''' </summary>
    Private Function load_MapDefaults() As Boolean
        Dim file As data_File = data.data_Files("libraries\mapdefaults")
        Dim rules As New xml_rules("dataset")
        Dim collector As IList(Of String) = New String() {"", "properties.system", "properties.worlds", "properties.system.suns", "properties.system.planets", "properties.system.planets.moons"}
        Dim content As String
        Dim count As Integer

        With rules
            .SkipNodes = New String() {"properties.sounds"}
            .Collector = collector
        End With
        count = 0
        content = data.data_GetData(file)
        For Each node As xml_node In parse_xml_data(content, rules, Nothing)
            ' Collection.Add raises an error on a duplicate key, so two base datasets with the
            ' same macro abort the load.
            mDefaults.Add(node, CStr(node("macro")))
            count += 1
        Next
        ' An empty base file fails before any extension merge, so extensions cannot supply
        ' defaults alone.
        If count = 0 Then Return False

        ext.Extensions_Add_Data(mDefaults, "libraries\mapdefaults", rules, True, Nothing, Nothing, "macro", 4, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Loads region definitions keyed by name, dropping falloff and fields subtrees, then merges
    ''' extension regions by name.
    ''' </summary>
    Private Function load_Regions() As Boolean
        Dim file As data_File = data.data_Files("libraries\region_definitions")
        Dim rules As New xml_rules("region")
        Dim content As String
        Dim count As Integer

        With rules
            .SkipNodes = New String() {".falloff", ".fields"}
            .Collector = New String() {"resources", "boundary", "boundaries", "boundaries.boundary"}
        End With
        count = 0
        content = data.data_GetData(file)
        For Each node As xml_node In parse_xml_data(content, rules, Nothing)
            mRegions.Add(node, CStr(node("name")))
            count += 1
        Next
        If count = 0 Then Return False

        ext.Extensions_Add_Data(mRegions, "libraries\region_definitions", rules, True, Nothing, Nothing, "name", 4, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Regroups each resource entry into a "resource" node holding its ware plus one "yield" child
    ''' per region, keyed by ware. No extension data is merged here.
    ''' </summary>
    Private Function load_RegionYields() As Boolean
        Dim file As data_File = data.data_Files("libraries\regionyields")
        Dim rules As New xml_rules("resource")
        rules.Collector = New String() {""}
        Dim count As Integer = 0
        Dim resources As Collection = parse_xml_data(data.data_GetData(file), rules, Nothing)
        Dim resource As xml_node
        Dim ware As String
        Dim entry As xml_node

        For Each resource In resources
            ware = CStr(resource("ware"))
            ' Resources without a ware attribute are dropped and not counted.
            If ware IsNot Nothing Then
                entry = New xml_node("resource")
                entry("ware") = ware
                ' For example, a resource with ware "ore" and regions r1 and r2 becomes one entry
                ' with two yield children keyed "r1" and "r2", each copying that region's
                ' resourcedensity.
                For Each region As xml_node In resource.Nodes
                    Dim regionName As String = CStr(region("name"))
                    If regionName IsNot Nothing Then
                        Dim yieldNode As New xml_node("yield")
                        yieldNode("name") = regionName
                        yieldNode("resourcedensity") = region("resourcedensity")
                        ' A region name repeated within one resource raises a duplicate-key error
                        ' from Collection.Add.
                        entry.Nodes.Add(yieldNode, regionName)
                    End If
                Next
                ' A repeated ware likewise raises a duplicate-key error here.
                RegionYields.Add(entry, ware)
                count += 1
            End If
        Next
        If count = 0 Then Return False
        Return True
    End Function

    Private Function load_Zonehighways() As Boolean
        ' Only the first macro file matching "highway*" is used; its path property is read through
        ' late binding.
        Dim macroFile As Object = main.data_GetMacroFiles("highway*")(1)
        Dim file As data_File = data.data_Files(macroFile.path)
        Dim rules As New xml_rules("macro")
        Dim content As String
        Dim count As Integer

        With rules
            .SkipNodes = New String() {"controls", "sounds", "ambient", "component"}
            .Collector = New String() {"connections", "properties.boundaries.boundary"}
        End With
        count = 0
        content = data.data_GetData(file)
        For Each node As xml_node In parse_xml_data(content, rules, Nothing)
            mZonehighways.Add(node, CStr(node("name")))
            count += 1
        Next
        If count = 0 Then Return False

        ' Extension highway data is taken from the universe map file rather than the macro file,
        ' merged by name under the "zonehighways" section.
        ext.Extensions_Add_Data(mZonehighways, "maps\xu_ep2_universe", rules, True, Nothing, Nothing, "name", 4, "zonehighways")
        Return True
    End Function

End Module
