Imports System.IO
Imports System.Xml
Imports DDS

Partial Module module_map

	Public Galaxy As xml_node
	''' <summary>
	''' Filled by load_GalaxyDefaults under the keys "plans", "groups", "stations_defaults",
	''' "objects", "stations", "hiddenStations" and "products". It is created once here and
	''' cleared at the start of load_GalaxyDefaults.
	''' </summary>
	Public GalaxyDefaults As xml_node = New xml_node("defaults")

	''' <summary>
	''' Public yield table that outlives load_Map. load_RegionYields keys it by ware, and
	''' load_RegionYields9 keys it by each child's id or element name.
	''' </summary>
	Public RegionYields As Collection

	''' <summary>
	''' These collections hold parsed source data only while load_Map runs. Each is keyed by macro
	''' or name, and a successful load_Map sets all of them to Nothing at its end.
	''' </summary>
	Private mDefaults As Collection
	Private mRegions As Collection
	Private mRegionObjGroups As Collection
	Private mZonehighways As Collection
	Private mSechighways As Collection
	Private mZones As Collection
	Private mSectors As Collection
	Private mClusters As Collection

	''' <summary>
	''' Created once at declaration and set to Nothing when load_Map finishes.
	''' </summary>
	Private mRefs As Collection = New Collection

	Private mSyncLock As Object

	''' <summary>
	''' Holds map_Default objects keyed by Id. parse_MapDefaults removes an existing Id before
	''' adding, so the last file read wins for a repeated Id.
	''' </summary>
	Public map_Defaults As Collection = Nothing
	Public MapGlobal As MapGlobalParams = New MapGlobalParams

	Dim sectorMaxWidth As Long = 2080000
	Dim sectorMaxHeight As Long = 2080000
	Dim sectorMaxLength As Long = 2080000

	Public useNewGalaxyBalance As Boolean = True

	''' <summary>
	''' Runs the two loading stages in order and stops at the first stage that returns False.
	''' map_Defaults is cleared first so that a repeated call does not mix in entries from an
	''' earlier load.
	''' </summary>
	Public Function map_Load() As Boolean

		mSyncLock = New Object

		map_Load = False

		If map_Defaults Is Nothing Then
			map_Defaults = New Collection
		End If
		map_Defaults.Clear()
		If map_LoadDefaults = False Then
			Exit Function
		End If

		If load_Map = False Then
			Exit Function
		End If

		map_Load = True

	End Function

	''' <summary>
	''' The base libraries\mapdefaults file is required, and without it the result is False. Each
	''' extension's own mapdefaults file is then parsed in the order the extensions are enumerated,
	''' so a later extension overrides an earlier one's dataset with the same Id. Any parse failure
	''' stops the loop and returns False.
	''' </summary>
	Private Function map_LoadDefaults() As Boolean

		map_LoadDefaults = False

		If data_FileExist("libraries\mapdefaults") = False Then
			Exit Function
		End If

		If parse_MapDefaults(data_GetData(data_GetDataFile("libraries\mapdefaults"), True)) = False Then
			Exit Function
		End If
		Dim num As Long = map_Defaults.Count

		For Each extension As ext.Extension In extensions
			Dim filepath As String = "extensions\" & extension.Id & "\libraries\mapdefaults"
			If data_FileExist(filepath) Then
				If parse_MapDefaults(data_GetData(data_GetDataFile(filepath), True)) = False Then
					Exit Function
				End If
				num = map_Defaults.Count
			End If
		Next

		map_LoadDefaults = True

	End Function

	''' <summary>
	''' Reads the XML forward-only and turns each dataset element into one map_Default. Returns
	''' False for Nothing data or for any exception during reading. Entries added before the
	''' exception stay in map_Defaults.
	''' </summary>
	Private Function parse_MapDefaults(data As String) As Boolean

		parse_MapDefaults = False

		If data Is Nothing Then
			Exit Function
		End If

		Try

			Dim set_ As map_Default
			Dim settings As XmlReaderSettings = New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Document}
			Dim reader As XmlReader = XmlReader.Create(New StringReader(data), settings)

			' Moves the reader to the root element, so the first Read in the loop steps past the
			' root's start tag and the root itself is never matched below.
			reader.MoveToContent()

			Do Until reader.EOF
				With reader
					.Read()
					If .IsStartElement Then

						Select Case .Name

							Case "dataset"

								Dim macro As String = .GetAttribute("macro")
								Dim name As String = Nothing
								Dim id As String = Nothing
								Dim sunlight As Single = 0.0F
								Dim economy As Single = 0.0F
								Dim security As Single = 0.0F
								' Stays -1 when the identification element has no system attribute
								' or only a blank one.
								Dim system As Integer = -1
								Dim groupref As xml_node = Nothing

								If Not .IsEmptyElement Then
									' Reads child nodes until the reader stands on a node named
									' "dataset", which is the closing tag of the current dataset.
									Do
										.Read()
										If .IsStartElement Then
											Select Case .Name

												Case "properties"

													If Not .IsEmptyElement Then
														' Stops on the node named "properties", which is the
														' closing properties tag, after identification and
														' area have been read.
														Do
															.Read()
															If .IsStartElement Then
																Select Case .Name

																	Case "identification"

																		id = .GetAttribute("name")
																		name = .GetAttribute("description")

																		Dim sysId As String = .GetAttribute("system")
																		If sysId Is Nothing OrElse sysId.Trim.Length = 0 Then

																		Else
																			' CInt throws on a non-numeric value. The Catch
																			' below then makes the whole parse return False.
																			system = CInt(sysId)
																		End If

																	Case "area"

																		' Val returns 0 for an absent or non-numeric
																		' attribute instead of throwing. The Double result
																		' is narrowed to Single.
																		sunlight = Val(.GetAttribute("sunlight"))
																		economy = Val(.GetAttribute("economy"))
																		security = Val(.GetAttribute("security"))

																End Select
															End If
														Loop Until .Name = "properties"
													End If

												Case Else

													' Non-empty children other than properties are
													' skipped as a whole. The exception is "sources":
													' its children are walked by this same loop and fall
													' into this Case Else themselves.
													If Not .IsEmptyElement And .Name <> "sources" Then
														.Skip()
													End If

											End Select
										End If
									Loop Until .Name = "dataset"
								End If

								' Add an item to collection:
								set_ = New map_Default(macro, id, name, sunlight, economy, security, system, groupref)

								' Replaces an entry with the same Id so the most recently parsed
								' file takes precedence.
								If map_Defaults.Contains(set_.Id) = True Then
									map_Defaults.Remove(set_.Id)
								End If
								map_Defaults.Add(set_, set_.Id)

							Case Else

								' Top-level elements other than dataset are skipped together with
								' their content.
								If Not .IsEmptyElement Then
									' Just hop to the end tag if we don't care about the element
									.Skip()
								End If

						End Select
					End If
				End With
			Loop

			reader.Close()

		Catch ex As Exception
			Return False
		End Try

		parse_MapDefaults = True

	End Function

	''' <summary>
	''' Builds GalaxyDefaults from four libraries: construction plans, station groups, stations and
	''' god. Each is merged with extension data before it is stored. The function returns False as
	''' soon as one base set is empty, and the children already added stay in GalaxyDefaults.
	''' </summary>
	Private Function load_GalaxyDefaults() As Boolean

		load_GalaxyDefaults = False

		GalaxyDefaults.Nodes.Clear()

		Dim rules As xml_rules

		rules = New xml_rules("plans")
		With rules
			.SkipNodes = {"plan.entry.predecessor",
						  "plan.entry.offset"}
			.Collector = {"",
						  "plan"}
		End With

		' parse_xml_data returns a collection of parsed nodes, and item 1 is taken as the root
		' holding all plans.
		Dim localConstructionPlans As xml_node = parse_xml_data(data_GetData(data_GetDataFile("libraries\constructionplans"), True), rules, Nothing)(1)
		If localConstructionPlans.Nodes.Count = 0 Then
			Exit Function
		End If

		' EntryNode is set only after the base file has been parsed, so only the extension merge
		' below uses it.
		rules.EntryNode = "plan"

		' Merges extension construction plans into the base plans, matching entries by their "id"
		' attribute.
		Extensions_Add_Data(localConstructionPlans.Nodes, "libraries\constructionplans", rules, True, Nothing, Nothing, "id", 4, Nothing)
		GalaxyDefaults.Nodes.Add(localConstructionPlans, "plans")

		'EntryNode groups
		Dim groupsRule As xml_rules = New xml_rules("groups")
		groupsRule.Collector = {""}
		Dim localgroupsNode As xml_node = parse_xml_data(data_GetData(data_GetDataFile("libraries\stationgroups"), True), groupsRule, Nothing)(1)
		If localgroupsNode.Nodes.Count = 0 Then
			Exit Function
		End If
		Dim subElements As IList(Of String) = {"", "add"}
		' Applies extension diff files against the /groups root and matches entries by "name".
		Extensions_Add_Diffs(localgroupsNode.Nodes, "/groups", "libraries\stationgroups", subElements, True, False, "name", Nothing, 4, Nothing, Nothing)
		If extensions IsNot Nothing Then
			If extensions.Contains("ego_dlc_pirate") Then
				Dim addonGroupsNode As xml_node = parse_xml_data(data_GetData(data_GetDataFile("extensions\ego_dlc_pirate\libraries\stationgroups"), True), groupsRule, Nothing)(1)
				If addonGroupsNode IsNot Nothing Then
					' Groups from the pirate extension file are appended without a key and without
					' checking for existing names.
					For Each addonGroup As xml_node In addonGroupsNode.Nodes
						localgroupsNode.Nodes.Add(addonGroup)
					Next
				End If
			End If
		End If
		GalaxyDefaults.Nodes.Add(localgroupsNode, "groups")


		'EntryNode stations_macro
		Dim stationsRule As xml_rules = New xml_rules("stations")
		stationsRule.Collector = {""}
		Dim localstationsNode As xml_node = parse_xml_data(data_GetData(data_GetDataFile("libraries\stations"), True), stationsRule, Nothing)(1)
		If localstationsNode.Nodes.Count = 0 Then
			Exit Function
		End If
		subElements = {"", "add"}
		Extensions_Add_Diffs(localstationsNode.Nodes, "/stations", "libraries\stations", subElements, True, False, "id", Nothing, 4, Nothing, Nothing)
		If extensions IsNot Nothing Then
			If extensions.Contains("ego_dlc_pirate") Then
				Dim addonStationsNode As xml_node = parse_xml_data(data_GetData(data_GetDataFile("extensions\ego_dlc_pirate\libraries\stations"), True), stationsRule, Nothing)(1)
				If addonStationsNode IsNot Nothing Then
					For Each addonStation As xml_node In addonStationsNode.Nodes
						' Only stations whose id is not already present are added, keyed by id. A
						' station from the base file or from the diffs therefore keeps precedence
						' over the pirate file's version.
						If localstationsNode.Nodes.Contains(addonStation("id")) = False Then
							localstationsNode.Nodes.Add(addonStation, addonStation("id"))
						End If
					Next
				End If
			End If
		End If
		' Renamed so the node's name matches the key it is stored under.
		localstationsNode.Name = "stations_defaults"
		GalaxyDefaults.Nodes.Add(localstationsNode, "stations_defaults")

		'EntryNode god.xml
		rules = New xml_rules("god")
		' The code below reads the three collected children by position, as objects, stations and
		' products. That relies on the order of these elements in the god file, so fewer than
		' three children makes the load fail.
		rules.Collector = {"objects", "stations", "products"}
		Dim godnode As Collection = parse_xml_data(data_GetData(data_GetDataFile("libraries\god"), True), rules, Nothing)(1).Nodes
		If godnode Is Nothing OrElse godnode.Count < 3 Then
			Exit Function
		End If
		subElements = {"", "add"}
		Extensions_Add_Diffs(godnode, "/god", "libraries\god", subElements, True, False, "id", Nothing, 4, Nothing, Nothing)
		Dim localObjects As xml_node = godnode(1)
		' Splits the god stations in two. Stations with a quotas.quota.gamestart value are stored
		' as "hiddenStations", and all others are stored as "stations".
		Dim godNodeStationGamestart As xml_node = SeparateGodGamestartStation(godnode(2))
		Dim localStations As xml_node = godNodeStationGamestart("stations")
		Dim localGamestart As xml_node = godNodeStationGamestart("gamestart")
		Dim localProducts As xml_node = godnode(3)
		If localObjects.Nodes.Count = 0 Or localStations.Nodes.Count = 0 Or localProducts.Nodes.Count = 0 Then
			Exit Function
		End If

		GalaxyDefaults.Nodes.Add(localObjects, "objects")
		GalaxyDefaults.Nodes.Add(localStations, "stations")
		GalaxyDefaults.Nodes.Add(localGamestart, "hiddenStations")
		GalaxyDefaults.Nodes.Add(localProducts, "products")


		load_GalaxyDefaults = True

	End Function


	''' <summary>
	''' Returns a new node with two children named "stations" and "gamestart". Each input station is
	''' deep-cloned into exactly one of them, so the input node is left unchanged. Returns Nothing
	''' for a Nothing input.
	''' </summary>
	Private Function SeparateGodGamestartStation(stations As xml_node) As xml_node
		If stations Is Nothing Then
			Return Nothing
		End If
		Dim result As xml_node = New xml_node("separated_stations")
		result.Nodes.Add(New xml_node("stations"))
		result.Nodes.Add(New xml_node("gamestart"))
		For Each station As xml_node In stations.Nodes
			If station("quotas.quota.gamestart") IsNot Nothing Then
				result("gamestart").Nodes.add(station.Clone(True, True))
			Else
				result("stations").Nodes.add(station.Clone(True, True))
			End If
		Next
		Return result
	End Function

	''' <summary>
	''' Loads every map source in dependency order. Region object groups come before regions,
	''' because parse_Regions resolves groupref through them, and yields use the format picked by
	''' distVersion. After the galaxy and its defaults are loaded, sector populations are computed,
	''' the galaxy objects are linked, and the temporary collections are released. Any stage
	''' returning False aborts the load with the temporaries still filled.
	''' </summary>
	Private Function load_Map() As Boolean

		' These Nothing checks let load_Map run again, because a successful run ends by setting
		' the collections to Nothing.
		If mDefaults Is Nothing Then
			mDefaults = New Collection
		End If
		If mRegionObjGroups Is Nothing Then
			mRegionObjGroups = New Collection
		End If
		If mRegions Is Nothing Then
			mRegions = New Collection
		End If
		If RegionYields Is Nothing Then
			RegionYields = New Collection
		End If
		If mZonehighways Is Nothing Then
			mZonehighways = New Collection
		End If
		If mSechighways Is Nothing Then
			mSechighways = New Collection
		End If
		If mZones Is Nothing Then
			mZones = New Collection
		End If
		If mSectors Is Nothing Then
			mSectors = New Collection
		End If
		If mClusters Is Nothing Then
			mClusters = New Collection
		End If
		' Clearing avoids duplicate-key failures on Add when an earlier run aborted with entries
		' still present.
		mDefaults.Clear()
		mRegionObjGroups.Clear()
		mRegions.Clear()
		mZonehighways.Clear()
		mSechighways.Clear()
		mZones.Clear()
		mSectors.Clear()
		mClusters.Clear()

		Dim stopWatch As Stopwatch = New Stopwatch
		stopWatch.Start()

		load_Map = False

		If load_MapDefaults() = False Then
			Exit Function
		End If

		' The result is not checked. A missing file leaves mRegionObjGroups Nothing, and
		' parse_Regions then builds no resources from fields.
		load_RegionObjGroups()

		If load_Regions() = False Then
			Exit Function
		End If

		' Sources older than version 9 use the per-ware or definition yield format; version 9 and
		' later use the regionyields root layout.
		If distVersion < 9 Then
			If load_RegionYields() = False Then
				Exit Function
			End If
		Else
			If load_RegionYields9() = False Then
				Exit Function
			End If
		End If

		If load_Zonehighways() = False Then
			Exit Function
		End If

		If load_Sechighways() = False Then
			Exit Function
		End If

		If load_Zones() = False Then
			Exit Function
		End If

		If load_Sectors() = False Then
			Exit Function
		End If

		If load_Clusters() = False Then
			Exit Function
		End If

		If load_Galaxy() = False Then
			Exit Function
		End If

		If load_GalaxyDefaults() = False Then
			Exit Function
		End If
		' Runs only after load_GalaxyDefaults has succeeded, so every sector is processed with the
		' galaxy defaults already in place.
		For Each sector As xml_node In mSectors
			GetSectorPopulation(sector)
		Next

		stopWatch.Stop()

		'Set Object Links & Parse Variables

		Form_SplashNew.SetSplashStatus("Initailizing universe")
		SetGalaxyObjects(Galaxy)

		'Clear not needed Information (Defaults) from Memory
		mDefaults = Nothing
		mRegionObjGroups = Nothing
		mRegions = Nothing
		mZonehighways = Nothing
		mSechighways = Nothing
		mZones = Nothing
		mSectors = Nothing
		mClusters = Nothing
		mRefs = Nothing

		load_Map = True

	End Function

	''' <summary>
	''' Parses each mapdefaults dataset into mDefaults keyed by its macro attribute, then merges
	''' extension mapdefaults by the same key. Returns False when the base file yields no datasets.
	''' </summary>
	Private Function load_MapDefaults() As Boolean

		load_MapDefaults = False

		Dim file As data_File = data_GetDataFile("libraries\mapdefaults")

		Dim rules As xml_rules = New xml_rules("dataset")
		With rules
			.SkipNodes = {"properties.sounds"}
			.Collector = {"",
						  "properties.system",
						  "properties.worlds",
						  "properties.system.suns",
						  "properties.system.planets",
						  "properties.system.planets.moons",
						  "properties.resourceareas"}
		End With
		Dim xmlData As String
		Dim Count As Integer
		Count = 0

		xmlData = data_GetData(file, True)

		For Each node As xml_node In parse_xml_data(xmlData, rules, Nothing)
			' Macro values in the base file must be unique, because Collection.Add rejects a
			' repeated key.
			mDefaults.Add(node, CStr(node("macro")))
			Count = Count + 1
		Next

		If Count = 0 Then
			Exit Function
		End If

		Extensions_Add_Data(mDefaults, "libraries\mapdefaults", rules, True, Nothing, Nothing, "macro", 4, Nothing)

		Return True

	End Function

	''' <summary>
	''' Loads region object groups keyed by name and merges extension groups by name. When the file
	''' is absent, mRegionObjGroups is set to Nothing, which turns off resource building in
	''' parse_Regions.
	''' </summary>
	Private Sub load_RegionObjGroups()

		'parse regionobjectgroups.xml

		Dim file As data_File = data_GetDataFile("libraries\regionobjectgroups")
		If file Is Nothing Then
			mRegionObjGroups = Nothing
			Exit Sub
		End If

		Dim rules As New xml_rules("group")
		With rules
			.Collector = {""}
			.SkipNodes = {".select"}
		End With

		Dim Count As Integer = 0
		For Each node As xml_node In parse_xml_data(data_GetData(file, True), rules, Nothing)
			mRegionObjGroups.Add(node, node("name"))
			Count += 1
		Next

		Extensions_Add_Data(mRegionObjGroups, "libraries\regionobjectgroups", rules, True, Nothing, Nothing, "name", 4, Nothing)
	End Sub

	''' <summary>
	''' Parses region definitions keyed by name and merges extension regions. parse_Regions then
	''' derives resources from fields. Returns False when the base file has no regions.
	''' </summary>
	Private Function load_Regions() As Boolean

		load_Regions = False

		Dim file As data_File = data_GetDataFile("libraries\region_definitions")

		'parse regions.xml:

		Dim rules As xml_rules = New xml_rules("region")
		With rules
			.SkipNodes = {".falloff",
						  "fields.gravidar",
						  "fields.volumetricfog",
						  "fields.object",
						  "fields.positional",
						  "fields.damagefield",
						  "fields.volumetriccloud",
						  "fields.ambientsound",
						  "fields.influence",
						  "fields.force",
						  "fields.effect"}
			.Collector = {"fields",
						  "resources",
						  "boundary",
						  "boundaries",
						  "boundaries.boundary"}
		End With

		Dim xmlData As String
		Dim Count As Integer
		Count = 0

		xmlData = data_GetData(file, True)

		For Each node As xml_node In parse_xml_data(xmlData, rules, Nothing)
			mRegions.Add(node, node("name"))
			Count = Count + 1
		Next

		If Count = 0 Then
			Exit Function
		End If

		Extensions_Add_Data(mRegions, "libraries\region_definitions", rules, True, Nothing, Nothing, "name", 4, Nothing)
		parse_Regions()
		Return True

	End Function

	''' <summary>
	''' For each region that has no resources but has fields, builds a resources node with one
	''' resource per ware. Nebula fields contribute every space-separated ware in their resources
	''' attribute, using localdensity. Asteroid and debris fields contribute the resource and yield
	''' of the group named by groupref. When a ware repeats, the stored yield is replaced only by a
	''' value that compares greater. For example, two nebulas listing "ore" with 0.3 and 0.5 leave
	''' ore at 0.5.
	''' </summary>
	Private Sub parse_Regions()
		If mRegions Is Nothing OrElse mRegions.Count = 0 Then
			Exit Sub
		End If
		For Each obj As xml_node In mRegions
			If obj("resources") Is Nothing AndAlso mRegionObjGroups IsNot Nothing Then
				'Cummulate and add Resources:
				If obj("fields") IsNot Nothing Then
					Dim regionResources As xml_node = New xml_node("resources")
					For Each res As xml_node In obj("fields").Nodes
						Select Case res.Name
							Case "nebula"
								If res("resources") Is Nothing Then
									Continue For
								End If
								For Each resource As String In res("resources").Split(" ")
									Dim resourceNode As xml_node
									If regionResources.Nodes.Contains(resource) Then
										resourceNode = DirectCast(regionResources.Nodes(resource), xml_node)
									Else
										resourceNode = New xml_node("resource")
										resourceNode("ware") = resource
										regionResources.Nodes.Add(resourceNode, CStr(resourceNode("ware")))
									End If
									If res("localdensity") > resourceNode("yield") Then
										resourceNode("yield") = res("localdensity")
									End If
								Next
							Case "asteroid", "debris"
								Dim regionObjectGroup As String = CType(res("groupref"), String)
								If regionObjectGroup Is Nothing OrElse mRegionObjGroups.Contains(regionObjectGroup) = False Then
									Continue For
								End If
								Dim objectGroup As xml_node = DirectCast(mRegionObjGroups.Item(regionObjectGroup), xml_node)
								If objectGroup("resource") Is Nothing Then
									Continue For
								End If
								Dim resourceString As String = CType(objectGroup("resource"), String)
								Dim resourceNode As xml_node
								If regionResources.Nodes.Contains(resourceString) Then
									resourceNode = DirectCast(regionResources.Nodes(objectGroup("resource")), xml_node)
								Else
									resourceNode = New xml_node("resource")
									resourceNode("ware") = objectGroup("resource")
									regionResources.Nodes.Add(resourceNode, CStr(resourceNode("ware")))
								End If
								If objectGroup("yield") > resourceNode("yield") Then
									resourceNode("yield") = objectGroup("yield")
								End If
						End Select
					Next
					obj.Nodes.Add(regionResources)
				End If
			End If
			' The fields subtree is dropped from every region, including regions that keep
			' explicit resources, so later code sees only resources.
			obj.RemoveSubNodes("fields")
		Next

	End Sub

	''' <summary>
	''' Tries the per-ware layout first, parsing resource elements. If none are found, it parses the
	''' same text again for definition elements. Both layouts end up in RegionYields as one resource
	''' node per ware, holding yield children keyed by tier name or definition id. Entries missing a
	''' ware or id are skipped, and no usable entry means False.
	''' </summary>
	Private Function load_RegionYields() As Boolean

		load_RegionYields = False

		Dim file As data_File = data_GetDataFile("libraries\regionyields")

		Dim rules As xml_rules

		' Load regionyields
		rules = New xml_rules("resource")
		With rules
			.Collector = {""}
		End With
		Dim data As String
		Dim Count As Integer
		Count = 0

		data = data_GetData(file, True)
		Dim nodes As Collection = parse_xml_data(data, rules, Nothing)
		If nodes.Count = 0 Then
			rules = New xml_rules("definition")
			With rules
				.Collector = {""}
			End With
			nodes = parse_xml_data(data, rules, Nothing)
		End If

		RegionYields.Clear()

		For Each node As xml_node In nodes

			Select Case node.Name
				Case "resource"
					Dim Resource As String = node("ware")
					If Resource Is Nothing Then
						Continue For
					End If
					Dim newNode As xml_node = New xml_node("resource")
					newNode("ware") = Resource
					For Each subNode As xml_node In node.Nodes
						Dim yieldTier As String = subNode("name")
						If yieldTier Is Nothing Then
							Continue For
						End If
						Dim newSubNode As xml_node = New xml_node("yield")
						newSubNode("name") = yieldTier
						newSubNode("resourcedensity") = subNode("resourcedensity")
						newNode.Nodes.Add(newSubNode, yieldTier)
					Next
					RegionYields.Add(newNode, Resource)
					Count += 1
				' Definitions for the same ware are grouped under one resource node. The
				' definition's yield attribute is stored as resourcedensity, and the boundary
				' radius is stored as size.
				Case "definition"
					Dim id As String
					id = node("id")

					Dim Resource As String
					Resource = node("ware")
					If Not (id Is Nothing Or Resource Is Nothing) Then
						Dim yieldNode As xml_node = Nothing
						If Not RegionYields.Contains(Resource) Then
							yieldNode = New xml_node("resource")
							yieldNode("ware") = Resource
							RegionYields.Add(yieldNode, Resource)
						Else
							yieldNode = RegionYields(Resource)
						End If

						Dim subNode As xml_node = New xml_node("yield")
						subNode("name") = id
						subNode("tag") = node("tag")
						subNode("resourcedensity") = node("yield")
						subNode("rating") = node("rating")
						subNode("class") = node("boundary.class")
						subNode("size") = node("boundary.size.r")
						yieldNode.Nodes.Add(subNode, id)

						Count = Count + 1
					End If

			End Select

		Next

		If Count = 0 Then
			Exit Function
		End If

		Return True

	End Function

	''' <summary>
	''' Clears RegionYields, then stores each child of the regionyields root under its id attribute.
	''' If the id is missing or empty, the element name is used instead; for example, a boundaries
	''' element without an id is stored under "boundaries". Returns False when the root has no
	''' children.
	''' </summary>
	Public Function load_RegionYields9() As Boolean
		Dim file = data_GetDataFile("libraries\regionyields")

		Dim rules = New xml_rules("regionyields")
		With rules
			.Collector = {"", "boundaries", "yields", "yields.yield", "gatherspeeds"}
			.SkipNodes = {".definitions"}
		End With

		Dim count As Integer = 0
		Dim nodes As Collection = parse_xml_data(data_GetData(file, True), rules, Nothing)
		If RegionYields Is Nothing Then
			RegionYields = New Collection
		End If
		RegionYields.Clear()

		For Each node As xml_node In nodes(1).Nodes
			Dim id = node.Name
			' A non-zero Length converts to True, so an empty id falls back to the element name.
			If node("id") IsNot Nothing AndAlso node("id").Length Then
				id = node("id")
			End If
			RegionYields.Add(node, id)
			count += 1
		Next

		If count = 0 Then
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Parses the first macro file matching highway*, keying each macro by name. Extension entries
	''' are then merged through the maps\xu_ep2_universe path with the "zonehighways" argument.
	''' Returns False when the file contains no macros.
	''' </summary>
	Private Function load_Zonehighways() As Boolean

		load_Zonehighways = False

		Dim file As data_File = data_GetDataFile(main.data_GetMacroFiles("highway*")(1).path)

		Dim rules As xml_rules = New xml_rules("macro")
		With rules
			.SkipNodes = {"controls",
						  "sounds",
						  "ambient",
						  "component"}
			.Collector = {"connections",
						  "properties.boundaries.boundary"}
		End With

		Dim xmlData As String
		Dim Count As Integer
		Count = 0

		xmlData = data_GetData(file, True)

		For Each node As xml_node In parse_xml_data(xmlData, rules, Nothing)
			mZonehighways.Add(node, node("name"))
			Count = Count + 1
		Next

		If Count = 0 Then
			Exit Function
		End If

		Extensions_Add_Data(mZonehighways, "maps\xu_ep2_universe", rules, True, Nothing, Nothing, "name", 4, "zonehighways")

		Return True

	End Function


    Private Function load_Sechighways() As Boolean
        Dim macroFile As Object = main.data_GetMacroFiles("superhighway*")(1)
        Dim file As data_File = data_GetDataFile(macroFile.path)
        Dim rules As New xml_rules("macro")
        Dim content As String
        Dim count As Integer

        With rules
            .SkipNodes = New String() {"properties.controls"}
            .Collector = New String() {"connections", "properties.boundaries.boundary"}
        End With
        count = 0
        content = data_GetData(file, True)
        For Each node As xml_node In parse_xml_data(content, rules, Nothing)
            mSechighways.Add(node, CStr(node("name")))
            count += 1
        Next
        If count = 0 Then Return False

        ' Sector highways are merged the same way from the sechighways files.
        ext.Extensions_Add_Data(mSechighways, "maps\xu_ep2_universe", rules, True, Nothing, Nothing, "name", 4, "sechighways")
        Return True
    End Function

    Private Function load_Zones() As Boolean
        Dim macroFile As Object = main.data_GetMacroFiles("zone*")(1)
        Dim file As data_File = data_GetDataFile(macroFile.path)
        Dim rules As New xml_rules("macro")
        Dim count As Integer

        With rules
            .SkipNodes = New String() {"properties.controls"}
            .Collector = New String() {"connections", "connections.connection.offset"}
        End With
        Dim content As String = data_GetData(file, True)
        count = 0
        Dim zones As Collection = parse_xml_data(content, rules, Nothing)
        parse_Zones(zones, count)
        ' Only the base zone count decides success.
        If count = 0 Then Return False

        For Each extension As ext.Extension In ext.Extensions
            ' The count is reset for each extension and not checked afterwards. An extension with
            ' no zone files, or zone files with no zones, does not fail the load.
            count = 0
            Dim files As Collection = ext.Extension_Get_Files(extension.Id, "maps\xu_ep2_universe", "zones")
            If files IsNot Nothing Then
                For Each extensionFile As data_File In files
                    Dim extensionZones As Collection = parse_xml_data(data_GetData(extensionFile, True), rules, Nothing)
                    parse_Zones(extensionZones, count)
                Next
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Parses the sector macros into mSectors through parse_Sectors, then those of each
    ''' extension. Runs after load_Zones, because sectors take their zones from mZones. Only the
    ''' base sector count decides success.
    ''' </summary>
    Private Function load_Sectors() As Boolean
        Dim macroFile As Object = main.data_GetMacroFiles("cluster_*_sector*_macro")(1)
        Dim file As data_File = data_GetDataFile(macroFile.path)
        Dim rules As New xml_rules("macro")
        Dim count As Integer

        With rules
            .SkipNodes = New String() {"properties.controls"}
            .Collector = New String() {"connections", "connections.connection.offset"}
        End With
        count = 0
        parse_Sectors(parse_xml_data(data_GetData(file, True), rules, Nothing), count)
        If count = 0 Then Return False

        For Each extension As ext.Extension In ext.Extensions
            Dim files As Collection = ext.Extension_Get_Files(extension.Id, "maps\xu_ep2_universe", "sectors")
            If files IsNot Nothing Then
                For Each extensionFile As data_File In files
                    parse_Sectors(parse_xml_data(data_GetData(extensionFile, True), rules, Nothing), count)
                Next
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Parses the cluster macros into mClusters through parse_Clusters, then those of each
    ''' extension, whose clusters carry the extension's id as their patch. Runs after load_Sectors
    ''' and load_Sechighways, whose macros the clusters place. Only the base cluster count decides
    ''' success.
    ''' </summary>
    Private Function load_Clusters() As Boolean
        Dim macroFile As Object = main.data_GetMacroFiles("cluster_*_macro")(1)
        Dim file As data_File = data_GetDataFile(macroFile.path)
        Dim rules As New xml_rules("macro")
        Dim count As Long

        ' The entry and exit points of a highway are both read, so the connections inside a
        ' connection's macro are collected as well.
        With rules
            .SkipNodes = New String() {"properties.controls"}
            .Collector = New String() {"connections", "connections.connection.offset", "connections.connection.macro.connections"}
        End With
        count = 0
        parse_Clusters(parse_xml_data(data_GetData(file, True), rules, Nothing), count)
        If count = 0 Then Return False

        For Each extension As ext.Extension In ext.Extensions
            Dim files As Collection = ext.Extension_Get_Files(extension.Id, "maps\xu_ep2_universe", "clusters")
            If files IsNot Nothing Then
                For Each extensionFile As data_File In files
                    parse_Clusters(parse_xml_data(data_GetData(extensionFile, True), rules, Nothing), count, extension.Id)
                Next
            End If
        Next
        Return True
    End Function
End Module
