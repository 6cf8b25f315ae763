Imports System.Threading
Imports X4Builder.Extensions

''' <summary>
''' Holds the loaded ware data as module-wide state, along with the functions that query it.
''' ware_Load must run first. It fills Wares (ware nodes keyed by their id), WaresDefaults and
''' WaresMethods, which the other functions read without checking them for Nothing.
''' SetMethodsBuildWares and GetWareProductionParams write back into these shared nodes, and
''' GetWareGroups writes group attributes onto the ware nodes it is given. Only GetWareByMethod,
''' GetWareByRef, GetWare and GetBuildWares take mSyncLock; loading and grouping run without it.
''' </summary>
Module module_ware

    ' OBJ: var
    '----------------------------------------------------------------------------------------------------------------------------------------------------
    Public Wares As Collection
    ''' <summary>
    ''' Defaults tree holding the classes, methods and transports sections parsed from the embedded
    ''' wares_defaults resource, plus the groups node appended by load_WaresGroups. GetWareGroups
    ''' reads its "classes" and "groups" children, and parse_wares_Undefined appends mod methods to
    ''' its "methods" child.
    ''' </summary>
    Public WaresDefaults As xml_node
    ''' <summary>
    ''' First node parsed from the production section of libraries\wares, with mod diffs merged in.
    ''' Its children are the production method nodes. SetMethodsBuildWares extends each of them with
    ''' buildwares and per-size nodes, and GetBuildWares reads their id and tags for the player.
    ''' </summary>
    Public WaresMethods As xml_node
    ''' <summary>
    ''' Lock object shared by the functions that read Wares under SyncLock; they exclude each other
    ''' only because they all lock this same instance.
    ''' </summary>
    Private mSyncLock As New Object

    ''' <summary>
    ''' Returns False as soon as either step fails, leaving Wares partly filled or empty. The
    ''' defaults load runs first because load_Wares, when it merges mod additions, appends
    ''' production methods into WaresDefaults("methods").
    ''' </summary>
    Public Function ware_Load() As Boolean

        ' Wares is created once and reused afterwards, so references to it held elsewhere stay
        ' valid across reloads; it is cleared just below.
        If Wares Is Nothing Then Wares = New Collection
        'Otherwise they there is a risk of duplication entries
        Wares.Clear()

        'Load definitions file:
        If Not load_WaresDefaults() Then
            Return False
        ElseIf Not load_Wares() Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Makes two passes over the same libraries\wares data. The first collects the production
    ''' method definitions into WaresMethods, and the second collects every ware into Wares keyed by
    ''' id. Mod diffs are merged after each pass. Wares matching the exclusion rules are then
    ''' removed, and each remaining ware's production entries are moved to become direct children
    ''' keyed by their method value.
    ''' </summary>
    Private Function load_Wares() As Boolean
        ' ------------------------------------------------------------------------------------------------------
        '   Parse data/libraries/wares.xml file:
        '       <root>
        '           <production name="{production name}" time="{time}">
        '               <method id="{method}" name="{method name}">
        '   ------------------------------------------------------------------------------------------

        Dim rule As New xml_rules("production")
        ' Paths whose nodes are gathered into collections; the same list is handed to
        ' Extensions_Add_Diffs below, so mod diffs are merged along the same paths.
        rule.Collector = {"", "production.method"}
        ' Ware and defaults blocks are skipped in this pass; wares are read by the second pass
        ' with their own rule.
        rule.SkipNodes = {"defaults", "ware"}
        Dim xml_data As data_File = data.data_GetDataFile("libraries\wares")

        'Parse file:
        Dim parsed As Collection = parse_xml_data(data.data_GetData(xml_data, True), rule, Nothing)
        ' A failed parse of the production section aborts the whole load.
        If parsed Is Nothing Then Return False

        ' The first parsed node is taken as the production root; its Nodes are the method
        ' definitions.
        WaresMethods = parsed(1)
        Dim undefined As New Collection
        With WaresMethods
            ' Mod diffs that target /wares/production are merged into the method list, matched on
            ' their id attribute.
            ext.Extensions_Add_Diffs(.Nodes, "/wares/production", "libraries\wares",
                             {"", "production.method"}, True, False, "id", Nothing, 2, undefined, rule.SkipNodes)
        End With
        ' Second pass, with a fresh rule rooted at ware elements that collects each ware's
        ' production sections and sources.
        rule = New xml_rules("ware")
        rule.Collector = {"", "production.primary", "production.secondary", "production.effects", "sources"}
        ' The data is requested again rather than reused from the first pass.
        Dim nodeList As Collection = parse_xml_data(data.data_GetData(xml_data, True), rule, Nothing)
        If nodeList IsNot Nothing Then
            For Each node As xml_node In nodeList
                Dim name As String = node("id")
                If name IsNot Nothing Then
                    ' The first ware seen for an id wins. Later wares with the same id, and wares
                    ' without an id, are dropped.
                    If Not Wares.Contains(name) Then Wares.Add(node, name)
                End If
            Next
        End If
        'If no data then is reading errors and we must stop the program
        If Wares.Count = 0 Then Return False
        ' The same sections are listed both relative to a ware and with a "ware." prefix, because
        ' the diffs below are merged against the /wares root rather than against a single ware.
        Dim collector As String() = {"",
                                     "production.primary",
                                     "production.secondary",
                                     "production.effects",
                                     "sources",
                                     "ware",
                                     "ware.production.primary",
                                     "ware.production.secondary",
                                     "ware.production.effects",
                                     "ware.sources"}

        Dim undefined2 As New Collection
        ' Mod diffs are merged into Wares by id. Those Extensions_Add_Diffs cannot place are
        ' collected into undefined2 and handled by parse_wares_Undefined.
        ext.Extensions_Add_Diffs(Wares,
                        "/wares",
                        "libraries\wares",
                        collector,
                        True, False, "id", Nothing, 2, undefined2, Nothing)
        'Mods can alter default data added with <add> merge:
        parse_wares_Undefined(undefined2)
        ' Ids to drop are gathered first and removed after the loop, so Wares is not changed while
        ' it is being enumerated.
        Dim filterOutList As New Collection
        For Each ware As xml_node In Wares
            ' This one ware id is always excluded from the loaded data.
            If ware("id") = "ship_bor_s_miner_solid_01_story" Then
                filterOutList.Add(ware("id"))
            ElseIf ware("transport") = "passenger" AndAlso
                 (ware("tags") IsNot Nothing AndAlso ware("tags").Contains("npc")) Then
                ' Passenger wares are excluded when their tags contain "npc" anywhere, since
                ' Contains is a substring test on the tag string.
                filterOutList.Add(ware("id"))
            Else
                ' ware("production") yields one node, or a Collection when there are several,
                ' hence both branches. The entries are detached and re-added as direct children
                ' keyed by their method attribute, which GetWareByMethod and
                ' GetWareProductionParams then read back by method.
                Dim wareProduction2 As Object = ware("production")
                If wareProduction2 IsNot Nothing Then
                    ware.RemoveSubNodes({"production"})
                    If TypeOf wareProduction2 Is Collection Then
                        For Each subnode As xml_node In wareProduction2
                            ' Each production's method value must be unique within one ware,
                            ' because Collection.Add rejects a repeated key.
                            ware.Nodes.Add(subnode, subnode("method"))
                        Next
                    Else
                        ware.Nodes.Add(wareProduction2, wareProduction2("method"))
                    End If
                End If
            End If
        Next

        For Each id As String In filterOutList
            Wares.Remove(id)
        Next

        Return True

    End Function
    Private Sub parse_wares_Undefined(undefined As Collection)

        If undefined Is Nothing Then Return
        For Each node As xml_node In undefined
            If node.Name = "add" Then
                'root sel:
                Dim root As String = node("sel")
                If root IsNot Nothing Then
                    ' Example: sel "/wares/ware[@id='abc']" becomes "ware[@id='abc']" here and
                    ' "abc" after the replacements in the ware branch.
                    root = root.Replace("/wares/", "").Trim
                    If root = "production" Then
                        'Translates to production.method:
                        For Each item As xml_node In node.Nodes
                            If item.Name = "method" Then
                                Dim id As String = item("id")
                                ' A method whose id is already present is skipped, so an existing
                                ' method cannot be replaced this way. Nothing is added when the
                                ' defaults have no methods section.
                                If WaresDefaults IsNot Nothing AndAlso WaresDefaults("methods") IsNot Nothing AndAlso Not WaresDefaults("methods").Nodes.Contains(id) Then
                                    WaresDefaults("methods").Nodes.Add(item, id)
                                End If
                            End If
                        Next
                    ElseIf Left(root, 4) = "ware" Then
                        'ware[@id='{$wareid}']
                        root = root.Replace("ware[@id='", "").Replace("']", "").Trim
                        ' Only a selector that ends right after the id resolves. A deeper path
                        ' such as ware[@id='abc']/production leaves "abc/production", which is not
                        ' a key in Wares, so that addition is skipped.
                        If Wares IsNot Nothing AndAlso Wares.Contains(root) Then
                            Dim ware As xml_node = Wares(root)
                            For Each item As xml_node In node.Nodes
                                ware.Nodes.Add(item)
                            Next
                        End If
                    End If
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Reads the defaults from the embedded wares_defaults resource rather than from a game file,
    ''' then appends the ware groups from libraries\waregroups. It fails when the groups step fails.
    ''' </summary>
    Private Function load_WaresDefaults() As Boolean
        ' ------------------------------------------------------------------------------------------------------
        '   Parse data/libraries/defaults.xml file:
        '       <root>
        '           <classes>
        '               <class id="{class id}" name="{class name}"
        '           <groups>
        '               <group id="{group id}" name="{group name}"
        '           <methods>
        '               <production name="{production name}" time="{time}">
        '                   <method id="{method}" name="{method name}">
        '   ------------------------------------------------------------------------------------------

        Dim rule As New xml_rules("defaults")
        ' Only these sections are collected. GetWareGroups later relies on classes, and
        ' parse_wares_Undefined relies on methods.
        rule.Collector = {"classes",
                          "methods",
                          "transports"
                          }

        'Parse file:
        WaresDefaults = parse_xml_data(My.Resources.wares_defaults, rule, Nothing)(1)
        'Additional parsing:
        If Not load_WaresGroups() Then Return False
        If WaresDefaults.Nodes.Count = 0 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' A missing waregroups file makes the whole ware load fail. The parsed groups node is appended
    ''' to WaresDefaults, which must already be set, and GetWareGroups reads it back as
    ''' WaresDefaults("groups").
    ''' </summary>
    Private Function load_WaresGroups() As Boolean
        ' ------------------------------------------------------------------------------------------------------
        '   Parse data/libraries/waregroups.xml file:
        '       <root>
        '           <groups>
        '               <group id="{group id}" name="{group name}">
        ' ------------------------------------------------------------------------------------------
        If Not data.data_FileExist("libraries\waregroups") Then Return False
        Dim rule As New xml_rules("groups")
        rule.Collector = {""}

        'Parse file:
        Dim content = data.data_GetData(data.data_GetDataFile("libraries\waregroups"), True)
        Dim groups As Object = parse_xml_data(content, rule, Nothing)(1)
        If groups Is Nothing Then Return False
        WaresDefaults.Nodes.Add(groups)

        Return True

    End Function

    ''' <summary>
    ''' Builds a two-level display tree: one uiGROUP per ware class, ordered by class id, each
    ''' holding the ware groups that class includes, ordered by translated name or by id according
    ''' to uiSORT_METHOD. Each ware from source that passes the mask is placed in a group. Classed
    ''' non-equipment wares go to module_ship.GetShipsList for the "3_ship" class. Groups left
    ''' without wares are removed. mGroupsState carries each group's previous state by id.
    ''' </summary>
    Public Function GetWareGroups(source As Collection, Optional mask As String = Nothing, Optional mGroupsState As Collection = Nothing) As Collection
        ' ------------------------------------------------------------------------------------------------------
        'sort ware in groups for uniform display
        ' ------------------------------------------------------------------------------------------

        Dim sw As New Stopwatch

        sw.Start()
        Dim export As New Collection()

        'Sanitize:
        If mask IsNot Nothing AndAlso mask.Length = 0 Then mask = Nothing
        ' When source is Nothing, an empty export is returned.
        If source IsNot Nothing Then
            Dim count As Long = 0
            Dim GroupsID As New Collection
            If mask IsNot Nothing Then mask = mask.ToLower

            'Parse faction classes and instanciate groups:
            Dim classIndex As New SortedList(Of String, uiGROUP)
            ' SortedList orders classes by id, so "3_ship", "5_inventory" and "a_undefined" come
            ' out in that order. Class ids must be unique, because SortedList.Add rejects a
            ' repeated key.
            For Each wareClass As xml_node In WaresDefaults("classes").Nodes
                Dim id As String = wareClass("id")
                'New class group
                Dim state As Boolean = True
                ' Groups start with state True unless mGroupsState has an entry with the same id.
                If mGroupsState IsNot Nothing AndAlso mGroupsState.Contains(id) Then
                    state = mGroupsState(id).state
                End If
                Dim classGroup As New uiGROUP(id, state, wareClass, Nothing)
                'Default groups are already sorted by ID. Must be sorted alphabetically when displayed in UI:
                Dim groupIndex As New SortedList(Of String, uiGROUP)
                For Each wareGroup As xml_node In WaresDefaults("groups").Nodes
                    ' A group joins this class when NodeIncludeTag accepts the group id for the
                    ' class node, so one group can appear under several classes.
                    If NodeIncludeTag(wareClass, wareGroup("id")) Then
                        id = wareGroup("id")
                        state = True
                        If mGroupsState IsNot Nothing AndAlso mGroupsState.Contains(id) Then
                            state = mGroupsState(id).state
                        End If
                        Dim itemGroup As New uiGROUP(id, state, wareGroup, wareClass)
                        ' Only the first uiGROUP built for an id is registered in GroupsID. Wares
                        ' assigned by group id below therefore land in the instance under the
                        ' first class that includes that group.
                        If Not GroupsID.Contains(id) Then
                            GroupsID.Add(itemGroup, id)
                        End If
                        'Sort groups names:
                        Dim name As String = wareGroup("id")
                        Select Case uiSORT_METHOD
                            Case uiSortMethods.Name
                                ' Appending the id keeps keys unique when translations coincide:
                                ' two groups translated "Drones" with ids d1 and d2 give
                                ' "Drones_d1" and "Drones_d2".
                                name = Languages.GetText(wareGroup("name").trim) & "_" & wareGroup("id")
                        End Select
                        ' With any other sort method the key is the bare id, and a repeated id is
                        ' kept only once.
                        If Not groupIndex.ContainsKey(name) Then groupIndex.Add(name, itemGroup)
                    End If
                Next
                For Each group As KeyValuePair(Of String, uiGROUP) In groupIndex
                    classGroup.Items.Add(group.Value, group.Value.Id)
                Next

                classIndex.Add(wareClass("id"), classGroup)

            Next

            For Each group As KeyValuePair(Of String, uiGROUP) In classIndex
                export.Add(group.Value, group.Value.Id)
            Next

            'Sort wares names and save ships:
            Dim index As New SortedDictionary(Of String, xml_node)
            For Each item As xml_node In source
                Dim name As String = item("id")
                Select Case uiSORT_METHOD
                    Case uiSortMethods.Name
                        name = Languages.GetText(item("name")) & "_" & item("id")
                End Select
                ' Uses the same key scheme as the groups. SortedDictionary.Add rejects a repeated
                ' key, so source must not hold two wares with the same id.
                index.Add(name, item)


            Next

            'Then sorted by index in groups:
            Dim shipList As New Collection
            For Each item As KeyValuePair(Of String, xml_node) In index
                Dim ware As xml_node = item.Value
                ' The mask was lowered above. Wares the mask rejects are left out of every group.
                If CheckFilterMask(mask, ware, Languages.GetText(ware("name"))) Then
                    'Sort ships apart:
                    If ware("class") IsNot Nothing Then
                        ' A ware with a class attribute and tags lacking "equipment" is set aside
                        ' for the ship list, keyed by its translated name followed by its id in
                        ' parentheses. A classed ware without tags goes through normal grouping.
                        If ware("tags") IsNot Nothing AndAlso Not ware("tags").Contains("equipment") Then
                            shipList.Add(ware, Languages.GetText(CStr(ware("name"))?.Trim) & " (" & ware("id") & ")")
                            Continue For
                        End If
                    End If
                    ' The group overrides run in order and write into the ware node itself, so the
                    ' group stays on the node after this call. Contains is a substring test: tags
                    ' "equipment turret" with no group first become "deployables", and because a
                    ' group is now set, the turret rule then changes it to "turrets".
                    If ware("group") Is Nothing AndAlso ware("tags") IsNot Nothing AndAlso
                        ware("tags").Contains("equipment") Then
                        'default pre defined select equipment to deployables group:
                        ware("group") = "deployables"
                    End If

                    'Gamefile influent filters shows in equipments:
                    If ware("tags") IsNot Nothing AndAlso (ware("tags").Contains("equipment") And ware("tags").Contains("mine")) Then
                        ware("group") = "mines"
                    End If

                    If ware("tags") IsNot Nothing AndAlso (ware("tags").Contains("inventory") And ware("tags").Contains("paintmod")) Then
                        ware("group") = "paintmods"

                    End If
                    ' The turret rule applies only once a group is set, which the deployables
                    ' default above ensures for any tag string containing "equipment".
                    If ware("group") IsNot Nothing AndAlso ware("tags") IsNot Nothing AndAlso (ware("tags").Contains("equipment") And ware("tags").Contains("turret")) Then
                        ware("group") = "turrets"
                    End If

                    'If no group is defined put the ware in the first group encountered.
                    'Not optimal because probably missing some wares but better then nothing like just putting the ware in the undefined group.
                    If ware("group") Is Nothing Then

                        ' A ware without a group goes to the first top-level entry of export whose
                        ' Tag NodeIncludeTag matches against the ware's tags, or against its
                        ' transport when it has no tags. Candidates that expose a wareClass must
                        ' also share the ware's transport.
                        Dim group_undefined As uiGROUP = Nothing

                        Dim tags As String = ware("tags")
                        If tags Is Nothing Then tags = ware("transport")
                        For Each candidate As uiGROUP In export
                            If candidate.wareClass IsNot Nothing AndAlso candidate.wareClass("transport") <> ware("transport") Then Continue For
                            If NodeIncludeTag(candidate.Tag, tags) Then
                                'put the ware in the first group found and exit from loop:
                                candidate.Items.Add(ware, ware("id"))
                                count += 1
                                group_undefined = candidate
                                Exit For
                            End If
                        Next
                        'If no corresponding group found putting it in the undefined group as default:
                        If group_undefined Is Nothing Then
                            ' This fallback needs a class with id "a_undefined" in the defaults;
                            ' the Collection lookup throws otherwise.
                            group_undefined = export("a_undefined")
                            group_undefined.Items.Add(ware, ware("id"))
                            count += 1
                        End If
                    Else
                        ' A group id missing from GroupsID makes the lookup throw. The catch then
                        ' puts the ware at class level, in the first class whose tags include its
                        ' transport. If no class matches, the ware is not placed.
                        Dim group As uiGROUP = Nothing
                        Try
                            group = GroupsID(ware("group"))
                            If ware("transport") = "inventory" AndAlso
                                ware("group") Is Nothing Then
                                group = export("5_inventory")
                            End If
                            ' Example: a ware tagged "crafting equipmentmod" with no group became
                            ' "deployables" above, since "equipmentmod" contains "equipment", and
                            ' is redirected to "equipmentmods" here.
                            If ware("tags") IsNot Nothing AndAlso (ware("tags").Contains("crafting") And
                                ware("tags").Contains("equipmentmod")) Then
                                group = GroupsID("equipmentmods")
                            End If
                            If ware("tags") IsNot Nothing AndAlso (ware("tags").Contains("inventory") And
                                ware("tags").Contains("paintmod")) Then
                                group = GroupsID("paintmods")
                            End If
                        Catch ex As Exception
                            ' When a later lookup in the Try throws, the group already found is
                            ' kept and the class fallback is skipped.
                            If group Is Nothing Then
                                'block for wares where groupsId is depend on externals variables (DLC, mods):
                                For Each wareClass As xml_node In WaresDefaults("classes").Nodes
                                    If NodeIncludeTag(wareClass, ware("transport")) Then
                                        group = export(wareClass("id"))
                                        Exit For
                                    End If
                                Next
                            End If
                        End Try
                        If group IsNot Nothing Then
                            group.Items.Add(ware, ware("id"))
                            count += 1
                        End If
                    End If
                End If

            Next

            'Treat ships, stations and structureparts apart:
            If shipList.Count > 0 Then
                ' The ship list built by module_ship replaces the items of the "3_ship" class
                ' group, which must exist in export.
                Dim ships As Collection = module_ship.GetShipsList(shipList, mGroupsState, Nothing)
                DirectCast(export("3_ship"), uiGROUP).Items = ships
            End If

            ' Top-level groups are pruned after WareInGroup has removed their empty subgroups. A
            ' class whose subgroups are all empty and which holds no wares directly counts 0 and
            ' is removed.
            count = 0
            For Each group In export
                If TypeOf group Is uiGROUP Then
                    Dim c As Integer = WareInGroup(group, True)
                    If c = 0 Then
                        export.Remove(group.Id)
                    Else
                        count += c
                    End If
                End If
            Next

        End If


        sw.Stop()

        Return export

    End Function

    ''' <summary>
    ''' Counts the wares below group recursively, counting each xml_node once and descending into
    ''' nested uiGROUP items. With removeEmptyGroup, nested groups holding no wares at any depth are
    ''' removed by id. Example: a class holding group A with 2 wares and an empty group B returns 2
    ''' and loses B. The group passed in is never removed itself.
    ''' </summary>
    Public Function WareInGroup(group As uiGROUP, Optional removeEmptyGroup As Boolean = False) As Integer

        Dim count As Integer = 0
        If group.Items.Count = 0 Then Return count
        For Each item In group.Items
            If TypeOf item Is uiGROUP Then
                Dim c As Integer = WareInGroup(item, removeEmptyGroup)
                If c = 0 And removeEmptyGroup Then
                    group.Items.Remove(item.id)
                Else
                    count += c
                End If
            ElseIf TypeOf item Is xml_node Then
                count += 1
            End If
        Next

        Return count

    End Function

    ''' <summary>
    ''' Looks only at direct items, so a group whose wares all sit in nested subgroups returns
    ''' False.
    ''' </summary>
    Public Function GroupContainsWares(group As uiGROUP) As Boolean

        If group.Items.Count = 0 Then Return False
        For Each item In group.Items
            If TypeOf item Is xml_node Then Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' Lists every loaded ware that names this ware's id as an entry in any of its productions,
    ''' keyed by id. The result is arranged by GetWareGroups with no mask and no saved states. With
    ''' no matches it is an empty Collection, since every class group then holds no wares and is
    ''' pruned.
    ''' </summary>
    Public Function GetWareProducts(ware As xml_node) As Object
        ' ------------------------------------------------------------------------------------------------------
        'Retrieve a list of ware that require this one has primary or secondary source:
        ' ------------------------------------------------------------------------------------------

        If ware Is Nothing Then Return Nothing
        Dim products As Object = New Collection

        If Wares IsNot Nothing Then
            For Each item As xml_node In Wares
                If IsWareResource(item, ware("id")) Then products.Add(item, item("id"))
            Next
        End If

        products = GetWareGroups(products)

        Return products

    End Function

    ''' <summary>
    ''' Walks each production node, then each child section of it, then each entry in those
    ''' sections. Returns True at the first entry whose ware attribute equals resourceId, so a match
    ''' in any section counts.
    ''' </summary>
    Public Function IsWareResource(ware As xml_node, resourceId As String) As Boolean
        ' ------------------------------------------------------------------------------------------------------
        'Check if that ware contains ressourceId as primary or secondary source
        If ware Is Nothing Then Return False
        If ware("production") Is Nothing Then Return False
        For Each production As xml_node In ware.GetNodes("production", True)
            For Each method As xml_node In production.Nodes
                For Each source As xml_node In method.Nodes
                    If source("ware") = resourceId Then Return True
                Next
            Next
        Next

        Return False

    End Function

    ''' <summary>
    ''' For each owning faction other than "ownerless", returns clones of that faction's licences
    ''' whose type equals the ware's restriction.licence, each tagged with the faction id. Returns
    ''' Nothing when the ware lacks a restriction or an owner.
    ''' </summary>
    Public Function GetWareLicences(ware As xml_node) As Collection
        ' ------------------------------------------------------------------------------------------------------
        'Retrieve the licences of the ware owner factions matching the ware restriction licence

        If ware Is Nothing Then Return Nothing
        If ware("restriction") Is Nothing Or ware("owner") Is Nothing Then Return Nothing

        Dim export As New Collection
        For Each manufacturer As xml_node In ware.GetNodes("owner", True)
            If manufacturer("faction") <> "ownerless" Then
                ' Every owner faction id must exist in Factions, since this lookup is not guarded.
                Dim faction As xml_node = Factions(manufacturer("faction"))
                If faction("licences") IsNot Nothing Then
                    For Each licence As xml_node In faction("licences").Nodes
                        If licence("type") = ware("restriction.licence") Then
                            Dim node As xml_node = licence.Clone(True, True)
                            node("faction") = faction("id")

                            ' The type_faction key drops repeats: a licence of type "militaryship"
                            ' from faction "f1" is stored once as "militaryship_f1", even if that
                            ' faction appears twice among the owners.
                            Dim ID As String = node("type") & "_" & node("faction")
                            If Not export.Contains(ID) Then
                                export.Add(node, ID)
                            End If
                        End If
                    Next
                End If
            End If
        Next

        Return export

    End Function

    ''' <summary>
    ''' Returns a new node for the ware holding its price and exactly one production: the one whose
    ''' method equals method, otherwise the "default" one. Returns Nothing when id is Nothing or
    ''' unknown, when the ware lacks production or price, or when neither production exists.
    ''' Example: asking for "m2" on a ware with only "default" and "m1" productions yields the
    ''' default production.
    ''' </summary>
    Public Function GetWareByMethod(id As String, method As String) As xml_node

        If id Is Nothing Then Return Nothing
        ' A missing method means the default production.
        If method Is Nothing Then method = "default"

        Dim source As xml_node = Nothing

        Dim export As xml_node = Nothing
        SyncLock mSyncLock
            If Wares.Contains(id) Then source = Wares(id)
            If source IsNot Nothing AndAlso (source("production") IsNot Nothing And source("price") IsNot Nothing) Then
                export = source.Clone(True, False)
                export.Nodes.Add(source("price").Clone)
                Dim defaultMethod As xml_node = Nothing
                Dim selectedMethod As xml_node = Nothing
                ' Every production node is scanned, so both candidates are recorded before the
                ' choice is made.
                For Each p As xml_node In source.Nodes
                    If p.Name = "production" Then
                        Dim mID As String = p("method")
                        If mID = "default" Then defaultMethod = p.Clone(True, True)
                        If mID = method Then selectedMethod = p.Clone(True, True)
                    End If
                Next
                If defaultMethod Is Nothing And selectedMethod Is Nothing Then
                    'Ware is not buildable if does not contain defaults production or corresponding method id.
                    export = Nothing
                    ' Returning from inside SyncLock releases the lock.
                    Return export
                End If

                If selectedMethod Is Nothing Then selectedMethod = defaultMethod
                export.Nodes.Add(selectedMethod)

            End If
        End SyncLock

        Return export

    End Function

    ''' <summary>
    ''' Scans Wares linearly for the ware whose component.ref equals ref. The node returned is the
    ''' one held in Wares, so changes to it are seen by every other reader.
    ''' </summary>
    Public Function GetWareByRef(ref As String) As xml_node

        If ref Is Nothing Then Return Nothing
        SyncLock mSyncLock
            For Each ware As xml_node In Wares
                If ware("component.ref") = ref Then Return ware
            Next
        End SyncLock

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the relative difference between price and the ware's price.average, rounded to two
    ''' decimals. Any nonzero result smaller than one percent is reported as ±0.01 instead of
    ''' rounding to 0. Example: average 100 and price 100.5 give 0.005, returned as 0.01, while
    ''' price 80 gives -0.2. A zero price or zero average gives 0, and wareId must be a key of
    ''' Wares.
    ''' </summary>
    Public Function GetDiscount(wareId As String, price As Single) As Single

        If wareId Is Nothing Or wareId = "" Then Return 0
        Dim average = Wares(wareId)("price.average")
        If price = 0 Or average = 0 Then Return 0

        Dim export As Single = (price - average) / average
        If export < 0 And export > -0.01 Then
            export = -0.01
        ElseIf export > 0 And export < 0.01 Then
            export = 0.01
        Else
            export = Math.Round(export, 2)
        End If

        Return export

    End Function

    ''' <summary>
    ''' Collects faction ids from the illegal attribute and from the factions attribute of every
    ''' illegal child, joined by spaces. Example: attribute "a" plus a child listing "b c" gives "a
    ''' b c". Only ids present in Factions whose faction has a policefaction are then kept. Repeated
    ''' ids stay. Returns Nothing when nothing remains.
    ''' </summary>
    Public Function GetWareIllegalFactions(ware As xml_node) As String

        Dim export As String = ""
        If ware.Attributes.Contains("illegal") Then export = ware.Attributes("illegal").Value.Trim

        For Each node As xml_node In ware.Nodes
            If node.Name = "illegal" AndAlso node("factions") IsNot Nothing Then
                If export.Length > 0 Then export &= " "
                export &= node("factions").Trim
            End If
        Next

        If export.Length > 0 Then
            'Retrieve only that factions that have active policefactions:
            Dim list = export.Split(" ")
            export = ""
            For Each faction As String In list
                If Factions.Contains(faction) AndAlso Factions(faction)("policefaction") IsNot Nothing Then
                    If export.Length > 0 Then export &= " "
                    export &= faction
                End If
            Next

        End If


        If export.Length = 0 Then export = Nothing

        Return export

    End Function

    ''' <summary>
    ''' Returns the node held in Wares under the lock, or Nothing when the id is unknown.
    ''' </summary>
    Public Function GetWare(wareId) As xml_node
        'Retrieve ware by id in ware collection in a secured mode thread:
        SyncLock mSyncLock
            If Wares.Contains(wareId) Then
                Return Wares(wareId)
            End If
        End SyncLock

        Return Nothing
    End Function

    ' ------------------------------------------------------------------------------------------------------
    'Build a collection of wares produced by factions and their relationships meeded for building methods:
    ' @sizes: contains a list of productible components sizes to add
    ' @preferredMethodId: select that method for every ware production. If null - available factions methods are used.
    ' @printLog: set to false if the function is not called in an its own thread (In loop for instance)
    ' ------------------------------------------------------------------------------------------

    Public Function GetBuildWares(factionId As String, Optional sizes As String() = Nothing, Optional preferredMethodId As String = Nothing, Optional blueprints As Collection = Nothing, Optional printLog As Boolean = True) As xml_node
        ' First resolves the list of method ids. For the player this is every method without the
        ' noplayerbuild tag, or only preferredMethodId when it names a known method. For other
        ' factions it is buildrules.method, or else primaryrace. Every equipment or ship ware
        ' within sizes that the faction may build then adds its primary sources to export, one
        ' child per source ware id.
        If factionId Is Nothing OrElse Not Factions.Contains(factionId) Then Return Nothing

        'ini
        Dim export As xml_node = Nothing
        'Get all factions methods from methods:
        Dim factionMethodId As String = Nothing
        Dim raceMethod As String = Nothing
        Dim restrictMethod As Boolean = False
        Dim faction As xml_node = Factions(factionId)

        'Player action is specific: has all methods include those constructed by other races:
        If factionId = "player" Then
            For Each meth As xml_node In WaresMethods.Nodes
                Dim tags As String = meth("tags")
                If tags Is Nothing OrElse Not tags.Contains("noplayerbuild") Then
                    ' Ids are joined by single spaces and trimmed: "m1" then "m2" give "m1 m2".
                    factionMethodId = (factionMethodId & " " & meth("id")).trim
                End If
            Next
            ' raceMethod keeps the full list even when a preferred method narrows factionMethodId;
            ' it is later matched against a ware's maker race.
            raceMethod = factionMethodId
            If preferredMethodId IsNot Nothing AndAlso WaresMethods.Nodes.Contains(preferredMethodId) Then factionMethodId = preferredMethodId
            'Restrict production to player blueprints and its own methods:
            restrictMethod = True
        Else
            'Explained later factionMethodId can be extended to "default" and other equivalents
            factionMethodId = faction("buildrules.method")
            If factionMethodId Is Nothing Then factionMethodId = faction("primaryrace")

        End If
        ' A non-player faction with neither buildrules.method nor primaryrace gets Nothing.
        If factionMethodId Is Nothing Then Return Nothing

        export = New xml_node("buildwares")
        ' Each space-separated id becomes one pass over a ware's productions below.
        Dim methods = factionMethodId.Split(" ")

        Dim wareEquipments As New Collection
        Dim wareShips As New Collection
        SyncLock mSyncLock
            For Each ware As xml_node In Wares
                ' Only equipment and ship wares are considered.
                If Not ware("transport") = "equipment" And Not ware("transport") = "ship" Then Continue For
                Dim size As String = ware("component.size")
                ' A ware without a size, or a call without sizes, always passes the size filter.
                If size Is Nothing OrElse sizes Is Nothing OrElse sizes.Contains(size) Then
                    Dim productions As Collection = Nothing
                    Dim races As Collection = Nothing
                    Dim owners As Collection = Nothing
                    GetWareProductionParams(ware, productions, races, owners)
                    ' Wares without production are skipped; owners is set only when productions
                    ' is.
                    If productions Is Nothing Then Continue For
                    Dim addWare As Boolean = False

                    Dim wareIsAMakerRace As String = ware("component.makerrace")
                    ' Only the player sets restrictMethod. With blueprints given, a ware is added
                    ' only when its id is among them.
                    If restrictMethod Then
                        If blueprints IsNot Nothing Then
                            If blueprints.Contains(ware("id")) Then addWare = True
                        Else
                            ' raceMethod is a space-joined string, so this is a substring test
                            ' against the whole list of method ids.
                            If wareIsAMakerRace IsNot Nothing AndAlso Not raceMethod.Contains(wareIsAMakerRace) Then
                                addWare = False
                            ElseIf factionId = "player" Then
                                'Restrit player about be is capable to build "noplayerbuild" compounds
                                'Since 3.30, it is posible to construct some products with tag "noplayerbuild" in game,
                                'if is find as blueprint. But since Blueprints can be won only as exploration reward
                                'the player will probably be un capable to use that blueprint to build those objects:
                                Dim tag As String = ware("tags")
                                ' The player gets the ware only when it has tags and they do not
                                ' contain noplayerblueprint, so a ware with no tags is excluded.
                                If tag IsNot Nothing AndAlso Not tag.Contains("noplayerblueprint") Then addWare = True Else addWare = False
                            Else
                                addWare = True
                            End If
                            ' owners holds faction ids, so a preferred method id keeps the ware
                            ' only when a faction with that same id owns it.
                            If preferredMethodId IsNot Nothing AndAlso Not owners.Contains(preferredMethodId) Then addWare = False
                        End If
                    Else
                        ' Other factions build the wares they own, plus wares with no owner and no
                        ' maker race.
                        If owners.Contains(factionId) Then
                            addWare = True
                        ElseIf owners.Count = 0 AndAlso wareIsAMakerRace Is Nothing Then
                            addWare = True
                        End If
                    End If

                    'Build source template for each wares - can eventually be erased and/or replaced by methods default values:
                    For Each m As String In methods
                        ' A preferred method replaces every id in methods. When the ware has no
                        ' production for the id, its default production is used if it exists.
                        If preferredMethodId IsNot Nothing Then m = preferredMethodId
                        If productions.Contains(m) = False Then
                            If productions.Contains("default") Then
                                m = "default"
                            Else
                                Continue For
                            End If
                        End If

                        ' Sources of added wares accumulate: two wares each needing 10 of the same
                        ' source leave one child with amount 20.
                        If addWare Then
                            Dim production As xml_node = productions(m)
                            If production("primary") IsNot Nothing Then
                                For Each s As xml_node In production("primary").Nodes
                                    Dim wareId As String = s("ware")
                                    Dim source As xml_node = Nothing
                                    If Not export.Nodes.Contains(wareId) Then
                                        source = s.Clone(True, True)
                                        export.Nodes.Add(source, wareId)
                                    Else
                                        source = export.Nodes(wareId)
                                        source("amount") += s("amount")
                                    End If
                                    ' exact marks sources that come from a ware this faction
                                    ' builds.
                                    source("exact") = 1
                                Next

                                'Player can build equipments in game, of course this list is not allways that retrieved in game:
                                If ware("transport") = "equipment" AndAlso
                                    Not wareEquipments.Contains(ware("id")) Then
                                    wareEquipments.Add(Languages.GetText(ware("name")), ware("id"))
                                End If

                                If ware("transport") = "ship" AndAlso
                                    Not wareShips.Contains(ware("id")) Then
                                    wareShips.Add(Languages.GetText(ware("name")), ware("id"))
                                End If
                            End If
                        ElseIf productions.Contains("default") Then
                            ' For wares not added, only source ids absent so far are listed, with
                            ' their amount removed and without exact, so they name a needed ware
                            ' without a quantity. m is still the faction's own method here when
                            ' the ware has it.
                            Dim production As xml_node = productions(m)
                            'Default sources will replace empty bases sources:
                            If production("primary") IsNot Nothing Then
                                For Each s As xml_node In production("primary").Nodes
                                    Dim wareId As String = s("ware")
                                    If Not export.Nodes.Contains(wareId) Then
                                        Dim source As xml_node = Nothing
                                        source = s.Clone(True, True)
                                        source.RemoveAttributes("amount")
                                        export.Nodes.Add(source, wareId)

                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            Next
        End SyncLock


        Return export

    End Function

    ' ------------------------------------------------------------------------------------------------------
    'Update buildwares node to each methods:
    ' ------------------------------------------------------------------------------------------
    Public Sub SetMethodsBuildWares()
        ' For every equipment or ship ware, adds the primary sources of each production method it
        ' supports into that method's node in WaresMethods. The sources go both into a
        ' "buildwares" child and into a child named after the ware's component size ("default"
        ' when it has none), with amounts summed per source ware. Nodes are created on first use
        ' and never cleared, so a second call adds every amount again.
        Dim sw As New Stopwatch()

        sw.Start()
        For Each ware As xml_node In Wares
            If Not ware("transport") = "equipment" And Not ware("transport") = "ship" Then Continue For
            Dim productions As Collection = Nothing
            Dim races As Collection = Nothing
            Dim owners As Collection = Nothing
            GetWareProductionParams(ware, productions, races, owners)
            If productions Is Nothing Then Continue For

            Dim wareIsAMakerRace As String = ware("component.makerrace")
            Dim size As String = ware("component.size")

            For Each working As xml_node In WaresMethods.Nodes
                Dim mId As String = working("id")
                Dim defaultRace As String = working("default.race")
                ' Methods carrying default.race take any ware whose races include that race, or
                ' any ware with no race information, and can fall back to its default production.
                ' Methods without it take only wares that have a production with their own id, so
                ' the default fallback below applies only to race methods.
                If defaultRace IsNot Nothing Then
                    'Because races methods come from the player and are shared by others factions methods share the same ID, they can also be restricted only to a few racial ware productions be excluding multi or equivalent races:
                    If races IsNot Nothing AndAlso Not races.Contains(defaultRace) Then
                        Continue For
                    End If
                Else
                    If productions.Contains(mId) = False Then
                        Continue For
                    End If
                End If

                If productions.Contains(mId) Then
                    Dim production As xml_node = productions(mId)
                    ' Productions with no primary entries add nothing and create no nodes.
                    If production("primary") IsNot Nothing AndAlso production("primary").Nodes.Count <> 0 Then
                        'Init:
                        If working("buildwares") Is Nothing Then working.Nodes.Add(New xml_node("buildwares"), "buildwares")
                        Dim bw2 As xml_node = Nothing
                        Dim sId As String = "default"
                        If size IsNot Nothing Then sId = size
                        ' Example: a ware of size "s" adds its sources under working("s") as well
                        ' as under working("buildwares").
                        If working(sId) Is Nothing Then working.Nodes.Add(New xml_node(sId), sId)
                        bw2 = working(sId)

                        Dim bw As Collection = working("buildwares").Nodes
                        For Each source As xml_node In production("primary").Nodes
                            Dim wareId As String = source("ware")
                            If bw.Contains(wareId) = False Then
                                bw.Add(source.Clone(True, True), wareId)
                            Else
                                Dim t As xml_node = bw(wareId)
                                t("amount") += source("amount")
                            End If

                            If bw2.Nodes.Contains(wareId) = False Then
                                bw2.Nodes.Add(source.Clone(True, True), wareId)
                            Else
                                Dim t2 As xml_node = bw2.Nodes(wareId)
                                t2("amount") += source("amount")
                            End If

                        Next
                    End If
                ElseIf productions.Contains("default") Then
                    ' Same accumulation, using the default production for race methods whose id
                    ' the ware has no production for.
                    Dim product As xml_node = productions("default")
                    If product("primary") IsNot Nothing AndAlso product("primary").Nodes.Count <> 0 Then
                        'Init:
                        If working("buildwares") Is Nothing Then working.Nodes.Add(New xml_node("buildwares"), "buildwares")
                        Dim bw2 As xml_node = Nothing
                        Dim sId As String = "default"
                        If size IsNot Nothing Then sId = size
                        If working(sId) Is Nothing Then working.Nodes.Add(New xml_node(sId), sId)
                        bw2 = working(sId)
                        Dim bw As Collection = working("buildwares").Nodes
                        For Each source As xml_node In product("primary").Nodes
                            Dim wareId As String = source("ware")
                            If bw.Contains(wareId) = False Then
                                bw.Add(source.Clone(True, True), wareId)
                            Else
                                Dim t As xml_node = bw(wareId)
                                t("amount") += source("amount")
                            End If

                            If bw2.Nodes.Contains(wareId) = False Then
                                bw2.Nodes.Add(source.Clone(True, True), wareId)
                            Else
                                Dim t2 As xml_node = bw2.Nodes(wareId)
                                t2("amount") += source("amount")
                            End If
                        Next
                    End If
                End If
            Next

        Next
        sw.Stop()

    End Sub

    ''' <summary>
    ''' Fills the three ByRef outputs from a ware. productions is keyed by method id. owners holds
    ''' the owning faction ids found in Factions. races holds those owners' primary races that agree
    ''' with the ware's maker race, plus the maker race itself. When the ware has no production, all
    ''' three are left as passed, which callers detect through productions.
    ''' </summary>
    Private Sub GetWareProductionParams(ware As xml_node, ByRef productions As Collection, ByRef races As Collection, ByRef owners As Collection)
        ' ------------------------------------------------------------------------------------------------------
        'From a ware node build:
        'Collection of production avalaible: @productions node collection for any single ware
        'Collection of owners races: @races collection obly for multifactions productions
        'Collection of owner factions: @owners collection obly for multifactions productions
        ' ------------------------------------------------------------------------------------------
        Dim wareProduction As Object = ware("production")
        If wareProduction Is Nothing Then Return
        ' Both the single-node and the Collection form become a Collection keyed by method, so
        ' method values must differ within a ware.
        If TypeOf wareProduction Is Collection Then
            productions = New Collection
            For Each production As xml_node In wareProduction
                productions.Add(production, production("method"))
            Next
        ElseIf TypeOf wareProduction Is xml_node Then
            productions = New Collection
            Dim production As xml_node = wareProduction
            productions.Add(production, production("method"))
        End If

        'Wares that can be produced by multiple factions (AI) share the same methodid:
        Dim wareOwner As Object = ware("owner")
        Dim wareIsAMakerRace As String = Nothing
        Dim wareComponent As xml_node = ware("component")
        'Use stored value as references if this one has already been defined:
        If wareComponent("init") = 1 Then
            wareIsAMakerRace = wareComponent("makerrace")
        Else
            Dim ref As String = wareComponent("ref")
            Dim mref As xml_node = Nothing
            If ref IsNot Nothing Then
                mref = GetMacro(ref)
            End If
            If mref IsNot Nothing Then
                wareIsAMakerRace = mref("properties.identification.makerrace")
            End If
            If wareIsAMakerRace IsNot Nothing Then
                ' Only a maker race that was found is stored. A ware without one keeps no
                ' makerrace attribute but is still marked init.
                wareComponent("makerrace") = wareIsAMakerRace
            End If

            wareComponent("init") = 1
        End If

        ' From here on owners is always a new Collection, even when the ware has no owner.
        owners = New Collection
        If TypeOf wareOwner Is Collection Then
            'Multiple owners are group owned items. There are only available for AI single
            'productions.
            races = New Collection
            For Each node As xml_node In wareOwner
                Dim ownerId As String = node("faction")
                If Factions.Contains(ownerId) Then
                    Dim faction As xml_node = Factions(ownerId)
                    Dim wareOwnerRace As String = faction("primaryrace")
                    ' Example: with maker race "r1" and owners whose primary races are "r1" and
                    ' "r2", races holds r1 only while owners keeps both factions. Owner ids
                    ' unknown to Factions are left out of both.
                    If wareOwnerRace IsNot Nothing AndAlso (wareIsAMakerRace Is Nothing OrElse wareOwnerRace = wareIsAMakerRace) AndAlso Not races.Contains(wareOwnerRace) Then
                        races.Add(wareOwnerRace, wareOwnerRace)
                    End If
                    ' Each owner faction may be listed once per ware, since Collection.Add rejects
                    ' a repeated key.
                    owners.Add(ownerId, ownerId)
                End If
            Next
        ElseIf TypeOf wareOwner Is xml_node Then
            'Single owners works allso for multi-races factions productions like xenon.
            'If target ware is not a single owner but have a maker race restriction othr factions from this race can produce it,
            'it is restricted for player up to now. So follow the same logic for BuildWare about factions owner(s) production
            'filters. unless, of course, a link between ware and blueprints is made and one of those factions owns the player
            'the corresponding blueprint
            races = New Collection
            ' A single owner follows the same rules as the loop above, for one faction.
            Dim node As xml_node = wareOwner
            Dim ownerId As String = node("faction")
            If Factions.Contains(ownerId) Then
                Dim faction As xml_node = Factions(ownerId)
                Dim wareOwnerRace As String = faction("primaryrace")
                If wareOwnerRace IsNot Nothing AndAlso (wareIsAMakerRace Is Nothing OrElse wareOwnerRace = wareIsAMakerRace) AndAlso Not races.Contains(wareOwnerRace) Then
                    races.Add(wareOwnerRace, wareOwnerRace)
                End If
                owners.Add(ownerId, ownerId)
            End If
        End If

        ' The maker race always joins races, which is created here when the ware had no owner.
        If wareIsAMakerRace IsNot Nothing Then
            If races Is Nothing Then races = New Collection
            If Not races.Contains(wareIsAMakerRace) Then races.Add(wareIsAMakerRace, wareIsAMakerRace)
        End If

    End Sub


End Module
