''' <summary>
''' Loads the wares library and the ware defaults from XML into module-level state, then answers
''' queries over them: ware lookups, resource and licence relations, price discounts,
''' illegal-faction lists, UI group trees and build-ware lists. ware_Load must run first: it empties
''' Wares, builds WaresDefaults from the embedded resource plus the waregroups library, then parses
''' the wares library twice, once into WaresMethods and once into Wares keyed by ware id (first id
''' wins), merging extension diffs after each pass. After loading, each ware's production nodes sit
''' directly in its node list keyed by method, which GetWareByMethod, GetWareProductionParams and
''' IsWareResource read. GetWareGroups turns a set of wares into a tree of ui_draw.uiGROUP objects
''' from the class and group definitions in WaresDefaults. GetBuildWares and SetMethodsBuildWares
''' sum the primary resources of ship and equipment productions per faction or per method.
''' </summary>
Module module_ware
    'collections
    Public Wares As Collection
    ''' <summary>
    ''' Root parsed from the embedded defaults resource with its classes, methods and transports
    ''' children, plus the waregroups root appended by load_WaresGroups; parse_wares_Undefined adds
    ''' extension methods into its "methods" child.
    ''' </summary>
    Public WaresDefaults As xml_node
    ''' <summary>
    ''' First parsed root of the production section of the wares library; SetMethodsBuildWares adds
    ''' buildwares and size children to its method nodes.
    ''' </summary>
    Public WaresMethods As xml_node

    ''' <summary>
    ''' Only GetWareByMethod, GetWareByRef, GetWare and GetBuildWares take this lock; loading and
    ''' the other readers walk Wares without it.
    ''' </summary>
    Private mSyncLock As New Object

#Region "main"
    ''' <summary>
    ''' Reuses the existing collection and empties it, so a reload replaces every ware. Defaults
    ''' load first because load_Wares writes undefined method additions into
    ''' WaresDefaults("methods"). Returns False as soon as either stage fails.
    ''' </summary>
    Public Function ware_Load() As Boolean

        If Wares Is Nothing Then Wares = New Collection()
        Wares.Clear()

        'load wares defaults
        If Not load_WaresDefaults() Then Return False

        'load wares from libraries
        If Not load_Wares() Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Reads the same library file twice with different root rules: first the production section
    ''' into WaresMethods, then every ware node into Wares. Extension diffs are merged after each
    ''' pass, and add operations the ware pass could not place are handled by parse_wares_Undefined.
    ''' Returns False when the method pass yields nothing or no ware is loaded.
    ''' </summary>
    Private Function load_Wares() As Boolean

        Dim rules As xml_rules
        Dim collector As IList(Of String)

        'WARE METHODS
        rules = New xml_rules("production")
        collector = {"", "production.method"} '*** FORCE RULE TO SKIP ALL XML CHILD NODES BEFORE PRODUCTION
        rules.Collector = collector
        'TOP LEVEL NODES TO SKIP STEP INTO
        rules.SkipNodes = {"defaults", "ware"}

        'parse XML
        Dim undefined = New Collection
        Dim data = parse_xml_data(data_GetData(data_Files("libraries\wares")), rules)
        If data Is Nothing Then Return False
        ' Collection indexes start at 1, so this is the first parsed production root.
        WaresMethods = data(1)
        'parse substitutions, ext.XML.vb, Extensions_Add_Diffs()
        Extensions_Add_Diffs(WaresMethods.Nodes, "/wares/production", "libraries\wares", collector, True, False, "id", , 2, undefined, rules.SkipNodes)


        'WARES
        rules = New xml_rules("ware")
        ' Child paths to gather under each ware node in the ware pass.
        collector = {"", "production.primary", "production.secondary", "production.effects", "sources"}
        rules.Collector = collector

        'parse XML
        Dim parsedWares = parse_xml_data(data_GetData(data_Files("libraries\wares")), rules)
        If parsedWares IsNot Nothing Then
            'add Wares parsed Wares
            For Each ware As xml_node In parsedWares
                ' A ware without an id cannot be keyed and is skipped; a repeated id keeps the
                ' first ware loaded.
                Dim id As String = ware("id")
                If id Is Nothing OrElse Wares.Contains(id) Then Continue For
                Wares.Add(ware, id)
            Next
        End If

        ' An empty library counts as a failed load.
        If Wares.Count = 0 Then Return False

        'parse add nodes in Wares with path '/wares', adds method nodes to method section (include diff files)
        collector = New String() {"", "production.primary", "production.secondary", "production.effects", "sources",
            "ware", "ware.production.primary", "ware.production.secondary", "ware.production.effects", "ware.sources"}

        ' A fresh collection, so only the ware pass's unresolved diff nodes reach
        ' parse_wares_Undefined, not those left over from the method pass.
        undefined = New Collection
        Extensions_Add_Diffs(Wares, "/wares", "libraries\wares", collector, True, False, "id", , 2, undefined)
        parse_wares_Undefined(undefined)

        'remove NPC crew wares as they shouldn't exist as separate wares
        Dim removeWares = New Collection
        ' Keys are collected here and removed after the loop, so Wares is not changed while it is
        ' being enumerated.
        For Each ware As xml_node In Wares
            'additional wares with transport npc are invalid
            If ware("transport") = "passenger" AndAlso ware("tags") IsNot Nothing AndAlso ware("tags").Contains("npc") Then
                removeWares.Add(ware("id"))
                Continue For
            End If
            'discard production nodes in additional wares
            Dim nProduction = ware("production")
            ' Wares without production are left unchanged.
            If nProduction Is Nothing Then Continue For
            ' Production nodes are detached and re-added directly to the ware's node list keyed by
            ' their method attribute, e.g. productions with methods "default" and "m2" become
            ' children keyed "default" and "m2". The indexer gives one node or a Collection of
            ' nodes, so both shapes are handled below.
            ware.RemoveSubNodes({"production"})
            If TypeOf nProduction Is Collection Then
                For Each node As xml_node In nProduction
                    ware.Nodes.Add(node, node("method"))
                Next
            Else
                ware.Nodes.Add(nProduction, nProduction("method"))
            End If
        Next
        For Each key As String In removeWares
            Wares.Remove(key)
        Next

        Return True

    End Function

    Private Sub parse_wares_Undefined(undefined As Collection)
        If undefined Is Nothing Then Exit Sub

        For Each node As xml_node In undefined
            If node.Name = "add" Then
                'insert methods for other modules
                Dim sel As String = node("sel")
                ' An add without sel has no target.
                If sel Is Nothing Then Continue For
                ' e.g. "/wares/ware[@id='w1']" becomes "ware[@id='w1']", and "/wares/production"
                ' becomes "production".
                sel = sel.Replace("/wares/", "").Trim
                If sel = "production" Then
                    For Each snode As xml_node In node.Nodes
                        ' Only method children are taken, each keyed by its id attribute.
                        If snode.Name <> "method" Then Continue For
                        Dim id As String = snode("id")
                        If WaresDefaults IsNot Nothing AndAlso WaresDefaults("methods") IsNot Nothing Then
                            ' A method id already present keeps its existing node.
                            If Not WaresDefaults("methods").Nodes.Contains(id) Then
                                WaresDefaults("methods").Nodes.Add(snode, id)
                            End If
                        End If
                    Next

                ElseIf Strings.Left(sel, 4) = "ware" Then
                    'insert nodes into wares
                    sel = sel.Replace("ware[@id='", "").Replace("']", "").Trim
                    ' A selector reaching below the ware, such as one ending in "/production",
                    ' keeps extra text after stripping, matches no key and is skipped.
                    If Wares Is Nothing OrElse Not Wares.Contains(sel) Then Continue For
                    'execute substitution
                    Dim nWare As xml_node = CType(Wares.Item(sel), xml_node)
                    For Each snode As xml_node In node.Nodes
                        ' Children are appended without a key.
                        nWare.Nodes.Add(snode)
                    Next
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Builds WaresDefaults from the embedded wares_defaults resource, then appends the waregroups
    ''' root to it. Fails when the groups library is absent or yields no root, or when the defaults
    ''' root has no children.
    ''' </summary>
    Private Function load_WaresDefaults() As Boolean

        Dim rules As New xml_rules("defaults")
        rules.Collector = {"classes", "methods", "transports"}
        'convert xml to wares defaults data
        WaresDefaults = CType(parse_xml_data(My.Resources.wares_defaults, rules)(1), xml_node)

        'load wares groups
        If Not load_WaresGroups() Then Return False

        If WaresDefaults.Nodes.Count = 0 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Needs the "libraries\waregroups" entry in data_Files. The first parsed root is appended to
    ''' WaresDefaults without a key, and GetWareGroups later reads it as WaresDefaults("groups").
    ''' </summary>
    Private Function load_WaresGroups() As Boolean
        If Not data_Files.Contains("libraries\waregroups") Then Return False

        Dim rules As New xml_rules("groups")
        ' A collector of "" gathers the root's direct children.
        rules.Collector = {""}

        'parse xml
        Dim data = parse_xml_data(data_GetData(data_Files("libraries\waregroups")), rules)
        Dim node As Object = data(1)
        If node Is Nothing Then Return False
        WaresDefaults.Nodes.Add(node)

        Return True

    End Function
#End Region


    ''' <summary>
    ''' Builds a two-level tree for display: one uiGROUP per ware class in WaresDefaults, each
    ''' holding the groups whose ids the class tags include, then places each ware from source into
    ''' a group. Ships become a nested list under "3_ship" through module_ship.GetShipsList. mask
    ''' filters wares through main.CheckFilterMask, and mGroupsState supplies each group's saved
    ''' state by id, defaulting to True. Groups left without wares are removed, so a Nothing, empty
    ''' or fully filtered source returns an empty collection.
    ''' </summary>
    Public Function GetWareGroups(source As Collection, Optional mask As String = Nothing, Optional mGroupsState As Collection = Nothing) As Collection


        Dim timer As New Stopwatch
        timer.Start()

        'returns variables (tree collection)
        Dim data As New Collection

        ' An empty mask counts as no mask; any other mask is lowered before filtering.
        If mask IsNot Nothing AndAlso mask.Length = 0 Then mask = Nothing

        If source IsNot Nothing Then

            Dim wareCount As Long = 0

            'grp id, grp
            'list of parsed group data
            Dim mGroups As New Collection
            If mask IsNot Nothing Then mask = mask.ToLower
            '                 1st class id, class
            Dim mGroupsPerClass As New SortedList(Of String, ui_draw.uiGROUP)

            'define groups
            For Each wareClass As xml_node In WaresDefaults("classes").Nodes
                'parent class
                Dim id As String = wareClass("id")
                Dim state = True
                ' Saved entries are read through their state member by group id.
                If mGroupsState IsNot Nothing AndAlso mGroupsState.Contains(id) Then state = mGroupsState(id).state
                Dim group = New ui_draw.uiGROUP(id, state, wareClass)
                'parse member groups of computed class
                Dim chilGroups = New SortedList(Of String, ui_draw.uiGROUP)
                ' A group belongs to a class when the class node's tags include the group id, so
                ' one group can sit under more than one class.
                For Each childGroup As xml_node In WaresDefaults("groups").Nodes
                    If Not NodeIncludeTag(wareClass, childGroup("id")) Then Continue For
                    id = childGroup("id")
                    state = True
                    If mGroupsState IsNot Nothing AndAlso mGroupsState.Contains(id) Then state = mGroupsState(id).state
                    ' mGroups is the flat id lookup used later for wares with an explicit group;
                    ' when a group appears under several classes, only the first class's instance
                    ' is stored there.
                    Dim gp = New ui_draw.uiGROUP(id, state, childGroup, wareClass)
                    'insert valid child groups
                    If Not mGroups.Contains(id) Then mGroups.Add(gp, id)
                    Dim pid As String = childGroup("id")
                    ' With name priority the sort key is the localized name, an underscore and the
                    ' id, e.g. name N and id g1 give "N_g1", so children sort by name while the id
                    ' keeps keys distinct.
                    If uiSORT_METHOD = uiSNAME_PRIORITY Then pid = Languages.GetText(childGroup("name")) & "_" & childGroup("id") 'setting up main step by item name
                    'check if sort id exists
                    If Not chilGroups.ContainsKey(pid) Then chilGroups.Add(pid, gp)
                Next
                'add child groups to parent group
                For Each kvp As KeyValuePair(Of String, ui_draw.uiGROUP) In chilGroups
                    ' Items receive the child groups in sorted-key order, keyed by group id.
                    group.Items.Add(kvp.Value, kvp.Value.Id)
                Next
                mGroupsPerClass.Add(wareClass("id"), group)
            Next
            'sort method
            For Each group As KeyValuePair(Of String, ui_draw.uiGROUP) In mGroupsPerClass
                ' data holds only the class groups in class id order; the lookups data("3_ship"),
                ' data("5_inventory") and data("a_undefined") depend on classes with those ids.
                data.Add(group.Value, group.Value.Id)
            Next


            'parse wares into groups
            Dim swares = New SortedDictionary(Of String, xml_node)
            ' Wares are later visited in key order: by localized name under name priority,
            ' otherwise by id.
            For Each ware As xml_node In source
                Dim pwareid As String = ware("id")
                If uiSORT_METHOD = uiSNAME_PRIORITY Then pwareid = Languages.GetText(ware("name")) & "_" & ware("id") 'setting up main step by item name
                swares.Add(pwareid, ware)
            Next

            'parse ships with wares
            '1st ship id, 1st gp
            Dim shipgroups = New Collection
            'parse pulled wares to groups
            For Each pair As KeyValuePair(Of String, xml_node) In swares
                Dim ware As xml_node = pair.Value
                'check filt mask
                If Not main.CheckFilterMask(mask, ware, Languages.GetText(ware("name"))) Then Continue For
                'check if ware is a ship
                If ware("class") IsNot Nothing Then
                    ' A ware with a class whose tags lack "equipment" is treated as a ship and
                    ' keyed "name (id)" for GetShipsList; a classed ware with no tags falls
                    ' through to normal grouping.
                    If ware("tags") IsNot Nothing AndAlso Not ware("tags").Contains("equipment") Then
                        Dim pName As String = Languages.GetText(ware("name")) & " (" & ware("id") & ")"
                        shipgroups.Add(ware, pName)
                        Continue For
                    End If
                End If
                'fix orphan items
                If ware("group") Is Nothing AndAlso ware("tags") IsNot Nothing AndAlso ware("tags").contains("equipment") Then ware("group") = "deployables"
                ' These tag rules write the group attribute onto the ware node itself, so it stays
                ' set after this call, and later rules override earlier ones: tags "equipment
                ' mine" first get "deployables", then "mines".
                If ware("tags") IsNot Nothing AndAlso (ware("tags").contains("equipment") And ware("tags").contains("mine")) Then ware("group") = "mines"
                If ware("tags") IsNot Nothing AndAlso (ware("tags").contains("inventory") And ware("tags").contains("paintmod")) Then ware("group") = "paintmods"
                ' Wares still without a group are matched by tags, or by transport when they have
                ' no tags.
                If ware("group") Is Nothing Then
                    '########## process non-specific groups wares ########
                    Dim pgroup As ui_draw.uiGROUP = Nothing
                    Dim tags As String = ware("tags")
                    If tags Is Nothing Then tags = ware("transport")
                    ' Top-level groups are tried in data order and the first whose Tag includes
                    ' the ware's tags wins; a group with a wareClass must also share the ware's
                    ' transport.
                    For Each group As ui_draw.uiGROUP In data
                        ' matching deployables must share the same transport
                        If group.wareClass IsNot Nothing AndAlso Not group.wareClass("transport") = ware("transport") Then Continue For
                        If NodeIncludeTag(group.Tag, tags) Then
                            group.Items.Add(ware, ware("id"))
                            wareCount += 1
                            pgroup = group
                            Exit For
                        End If
                    Next
                    ' Any unmatched ware goes to the "a_undefined" class group.
                    If pgroup Is Nothing Then
                        pgroup = data("a_undefined")
                        pgroup.Items.Add(ware, ware("id"))
                        wareCount += 1
                    End If
                Else
                    '############# process specific groups wares #########
                    Dim pgroup As ui_draw.uiGROUP = Nothing
                    ' An unknown group id makes the mGroups lookup throw; the Catch then takes the
                    ' first class whose tags include the ware's transport, and the tag overrides
                    ' below are skipped for that ware.
                    Try
                        pgroup = mGroups(ware("group"))
                        'specific fixes
                        If ware("transport") = "inventory" AndAlso ware("group") Is Nothing Then pgroup = data("5_inventory")
                        ' Crafting equipment mods and inventory paint mods go to their named
                        ' groups whatever their group attribute says.
                        If ware("tags") IsNot Nothing AndAlso (ware("tags").Contains("crafting") And ware("tags").Contains("equipmentmod")) Then pgroup = mGroups("equipmentmods")
                        If ware("tags") IsNot Nothing AndAlso (ware("tags").Contains("inventory") And ware("tags").Contains("paintmod")) Then pgroup = mGroups("paintmods")
                    Catch ex As Exception
                        'checks only
                        If pgroup Is Nothing Then
                            'retrieve group by transport
                            For Each wareClass As xml_node In WaresDefaults("classes").Nodes
                                If NodeIncludeTag(wareClass, ware("transport")) Then
                                    pgroup = data(wareClass("id"))
                                    Exit For
                                End If
                            Next
                        End If
                    End Try
                    ' A ware with no group found is not added to the tree.
                    If pgroup IsNot Nothing Then
                        pgroup.Items.Add(ware, ware("id"))
                        wareCount += 1
                    Else
                        System.Diagnostics.Debugger.Break()
                    End If
                End If
            Next

            'insert shps to class
            If shipgroups.Count > 0 Then
                'create ship group
                Dim gp As Collection = module_ship.GetShipsList(shipgroups, mGroupsState, Nothing)
                'add ship groups
                DirectCast(data("3_ship"), ui_draw.uiGROUP).Items = gp
            End If

            'detect empty groups
            wareCount = 0
            ' WareInGroup with removal prunes empty subgroups inside each class, and a class
            ' counting zero is removed from data itself.
            For Each itm In data
                If TypeOf itm Is ui_draw.uiGROUP Then
                    Dim nware = WareInGroup(itm, True)
                    If nware = 0 Then
                        data.Remove(itm.Id)
                    Else
                        wareCount += nware
                    End If
                End If
            Next

        End If

        timer.Stop()
        Debug.Print("GetWareGroups " & timer.ElapsedMilliseconds)

        Return data

    End Function

    ''' <summary>
    ''' Counts ware nodes recursively below group, each subgroup adding its own count. With
    ''' removeEmptyGroup, every subgroup counting zero is removed from its parent's Items by id.
    ''' Example: one direct ware, a subgroup with two wares and an empty subgroup give 3, and with
    ''' removal the empty subgroup is dropped.
    ''' </summary>
    Public Function WareInGroup(group As ui_draw.uiGROUP, Optional removeEmptyGroup As Boolean = False) As Integer
        Dim result As Integer = 0

        If group.Items.Count = 0 Then Return result

        For Each itm In group.Items
            If TypeOf itm Is ui_draw.uiGROUP Then
                Dim nwares As Integer = WareInGroup(itm, removeEmptyGroup)
                If nwares = 0 And removeEmptyGroup Then
                    group.Items.Remove(itm.id)
                Else
                    result += nwares
                End If
            ElseIf TypeOf itm Is xml_node Then
                result += 1
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Looks only at direct Items: a group whose wares all sit in subgroups returns False.
    ''' </summary>
    Public Function GroupContainsWares(group As ui_draw.uiGROUP) As Boolean
        If group.Items.Count = 0 Then Return False

        For Each itm In group.Items
            If TypeOf itm Is xml_node Then Return True
        Next

        Return False

    End Function

    'returns groups collection
    Public Function GetWareProducts(ware As xml_node)

        ' Collects every loaded ware that lists this ware's id as an input of its production, then
        ' groups them with GetWareGroups without mask or saved state; no input gives Nothing, and
        ' no consumers give an empty collection.
        If ware Is Nothing Then Return Nothing

        Dim products As New Collection
        If Wares IsNot Nothing Then
            For Each nWare As xml_node In Wares
                'check for valid producer
                If Not module_ware.IsWareResource(nWare, ware("id")) Then Continue For
                products.Add(nWare, nWare("id"))
            Next
        End If

        Dim groups = GetWareGroups(products)

        Return groups

    End Function

    ''' <summary>
    ''' Walks three levels under each production node of ware (the production, its children and
    ''' theirs) and returns True at the first node whose ware attribute equals resourceId.
    ''' </summary>
    Public Function IsWareResource(ware As xml_node, resourceId As String) As Boolean

        'return True if ware is used as resource by another ware - false otherwise

        'check for valid producer
        If ware Is Nothing Then Return False
        ' A ware without production consumes nothing.
        If ware("production") Is Nothing Then Return False

        For Each nProduction As xml_node In ware.GetNodes("production", True)
            For Each nMethod As xml_node In nProduction.Nodes
                For Each nPrimary As xml_node In nMethod.Nodes
                    If nPrimary("ware") = resourceId Then Return True
                Next
            Next
        Next

        Return False

    End Function

    ''' <summary>
    ''' USED BY SHIP BLUEPRINTS
    ''' </summary>
    ''' <param name="ware"></param>
    ''' <returns></returns>
    Public Function GetWareLicences(ware As xml_node) As Collection

        ' Both a restriction and an owner are required; otherwise the result is Nothing, not an
        ' empty collection.
        If ware Is Nothing OrElse (ware("restriction") Is Nothing Or ware("owner") Is Nothing) Then Return Nothing

        Dim data As New Collection
        ' For each owner faction other than "ownerless", copies every licence of that faction
        ' whose type equals the ware's restriction licence, stamps the copy with the faction id
        ' and keys it type and faction joined by an underscore, so type "t" for faction "f" is
        ' keyed "t_f" and added only once even when the owner repeats.
        For Each owner As xml_node In ware.GetNodes("owner", True)
            If owner("faction") = "ownerless" Then Continue For
            ' The owner's faction id is looked up directly in module_faction.Factions.
            Dim faction As xml_node = module_faction.Factions(owner("faction"))
            If faction("licences") IsNot Nothing Then
                For Each licence As xml_node In faction("licences").Nodes
                    If licence("type") = ware("restriction.licence") Then
                        'licence is allowed by ware and available to faction
                        Dim xLicence = licence.Clone(True)
                        xLicence("faction") = faction("id")
                        Dim pXid As String = xLicence("type") & "_" & xLicence("faction")
                        If Not data.Contains(pXid) Then data.Add(xLicence, pXid)
                    End If
                Next
            End If
        Next

        Return data

    End Function

    ''' <summary>
    ''' Builds a detached copy of a ware for one production method: a clone of the ware node, a
    ''' clone of its price and exactly one production, the one whose method matches or else the
    ''' "default" one. Returns Nothing when the id is unknown, the ware lacks production or price,
    ''' or neither the method nor "default" exists; a Nothing method means "default".
    ''' </summary>
    Public Function GetWareByMethod(id As String, method As String) As xml_node
        If id Is Nothing Then Return Nothing
        If method Is Nothing Then method = "default"

        Dim nware As xml_node = Nothing
        Dim newWare As xml_node = Nothing
        SyncLock mSyncLock
            ' Lookup and cloning both happen under mSyncLock.
            If Wares.Contains(id) Then nware = Wares(id)
            'wares with production and price
            If nware IsNot Nothing AndAlso (Not nware("production") Is Nothing And Not nware("price") Is Nothing) Then
                'clone upper production
                newWare = nware.Clone(True, False)
                'add price node
                newWare.Nodes.Add(nware("price").Clone)
                'process production method
                Dim pMethod As xml_node = Nothing
                Dim pDefault As xml_node = Nothing
                ' Production nodes are direct children after load_Wares, so they are found here by
                ' node name.
                For Each pd As xml_node In nware.Nodes
                    If pd.Name = "production" Then
                        Dim pType As String = pd("method")
                        If pType = "default" Then pDefault = pd.Clone(True)
                        If pType = method Then pMethod = pd.Clone(True)
                    End If
                Next
                'check if ware cant be built
                If pDefault Is Nothing And pMethod Is Nothing Then
                    newWare = Nothing
                    ' Exit Function returns the function's unset result, which is Nothing, and
                    ' leaving the SyncLock block releases the lock.
                    Exit Function
                End If
                'use default if method is not available
                If pMethod Is Nothing Then pMethod = pDefault
                newWare.Nodes.Add(pMethod)
            End If
        End SyncLock

        Return newWare

    End Function

    ''' <summary>
    ''' Linear scan under the lock; returns the first ware whose component ref equals ref, or
    ''' Nothing.
    ''' </summary>
    Public Function GetWareByRef(ref As String) As xml_node
        If ref Is Nothing Then Return Nothing

        SyncLock mSyncLock
            For Each ware As xml_node In Wares
                If ware("component.ref") = ref Then Return ware
            Next

            Return Nothing
        End SyncLock

    End Function

    ''' <summary>
    ''' Returns the price's relative difference from the ware's average price, rounded to two
    ''' decimals: 95 against 100 gives (95-100)/100 = -0.05. A nonzero result smaller than 0.01 in
    ''' size is pushed out to plus or minus 0.01, so 99.6 gives -0.004, reported as -0.01; a price
    ''' equal to the average gives 0.
    ''' </summary>
    Public Function GetDiscount(wareId As String, price As Single) As Single
        Dim pprice As Single

        If wareId Is Nothing Or wareId = "" Then Return 0

        'retrive average price
        Dim averagePrice = Wares(wareId)("price.average")

        ' A zero price or zero average returns 0, which also avoids dividing by zero.
        If price = 0 Or averagePrice = 0 Then Return 0

        pprice = (price - averagePrice) / averagePrice
        'discount cant be zero, unless its really zero
        If pprice < 0 And pprice > -0.01 Then pprice = -0.01
        If pprice > 0 And pprice < 0.01 Then pprice = 0.01
        Return Math.Round(pprice, 2)

    End Function

    ''' <summary>
    ''' Joins the ware's illegal attribute with the factions attribute of every illegal child into
    ''' one space-separated list, then keeps only ids present in Factions that have a policefaction.
    ''' For example "f1 f2" from the attribute and "f3" from a child become "f1 f2 f3"; if only f3
    ''' has police, "f3" is returned. An empty result becomes Nothing.
    ''' </summary>
    Public Function GetWareIllegalFactions(ware As xml_node) As String

        Dim result As String = ""

        'process ware primary illegal nodes
        If ware.Attributes.Contains("illegal") Then result = ware.Attributes("illegal").Value.Trim

        'process faction list siblings
        For Each node As xml_node In ware.Nodes
            If node.Name <> "illegal" Then Continue For
            If node("factions") Is Nothing Then Continue For
            If result.Length > 0 Then result &= " "
            result &= node("factions").Trim
        Next

        'if illegal data defined
        If result.Length > 0 Then
            'remove invalid ids
            Dim data As String() = result.Split(" ")
            result = ""
            For Each pid In data
                'faction not exists or has no police
                If Not Factions.Contains(pid) OrElse Factions(pid)("policefaction") Is Nothing Then Continue For
                If result.Length > 0 Then result &= " "
                result &= pid
            Next
        End If
        'no more factions available
        If result.Length = 0 Then result = Nothing

        Return result

    End Function

    Public Function GetWare(wareId As Object) As xml_node

        SyncLock mSyncLock
            If Wares.Contains(wareId) Then Return Wares(wareId)

            Return Nothing
        End SyncLock

    End Function

#Region "build wares"
    ''' <summary>
    ''' Lists the primary resources a faction can build ships and equipment from, as children of a
    ''' new "buildwares" node keyed by resource ware id. The faction's methods choose which
    ''' production of each ware is read: for the player, every method in WaresMethods not tagged
    ''' noplayerbuild, or only preferredMethodId when it is a known method; for others, the
    ''' buildrules method or else the primary race. sizes limits wares by component size. Returns
    ''' Nothing for an unknown faction or when no method is found.
    ''' </summary>
    Public Function GetBuildWares(factionId As String, Optional sizes As String() = Nothing, Optional preferredMethodId As String = Nothing, Optional blueprints As Collection = Nothing, Optional printLog As Boolean = True) As xml_node

        If factionId Is Nothing OrElse Not Factions.Contains(factionId) Then Return Nothing

        'retrieve method id
        Dim nBuildWares As xml_node = Nothing
        Dim methods As String = Nothing
        Dim blueprintMaterials As String = Nothing
        Dim usePreferredBlueprints As Boolean = False
        Dim nFaction = CType(Factions(factionId), xml_node)
        If factionId = "player" Then
            'append all methods except noplayerbuild
            For Each nMethod As xml_node In WaresMethods.Nodes
                Dim tags As String = nMethod("tags")
                If tags IsNot Nothing AndAlso tags.Contains("noplayerbuild") Then Continue For
                'assing methods
                methods = (methods & " " & nMethod("id")).Trim
            Next
            ' blueprintMaterials keeps the full player list even when methods is narrowed to the
            ' preferred one; below it is tested as a substring against the maker race.
            blueprintMaterials = methods
            If preferredMethodId IsNot Nothing AndAlso WaresMethods.Nodes.Contains(preferredMethodId) Then methods = preferredMethodId
            ' Only the player path sets this, so the blueprint rules below apply just to the
            ' player.
            usePreferredBlueprints = True
        Else
            methods = nFaction("buildrules.method")
            If methods Is Nothing Then methods = nFaction("primaryrace")
        End If

        If methods Is Nothing Then Return Nothing

        nBuildWares = New xml_node("buildwares")

        'retrieve product methods to lookup
        Dim fmethods As String() = methods.Split(" ")
        Dim equpimentIds = New Collection
        Dim shipIds = New Collection

        'checking produce by ware
        SyncLock mSyncLock
            ' All wares are walked under mSyncLock.
            For Each ware As xml_node In Wares
                'only ships and equipment are processed
                If Not ware("transport") = "equipment" And Not ware("transport") = "ship" Then Continue For
                'size filtered
                Dim size As String = ware("component.size")
                ' Wares without a component size pass the filter, as does every ware when sizes is
                ' Nothing.
                If size IsNot Nothing AndAlso sizes IsNot Nothing AndAlso Not sizes.Contains(size) Then Continue For
                'fix production methods and return list of valid owners for current orders
                Dim productions As Collection = Nothing
                Dim rfactions As Collection = Nothing
                Dim rmethods As Collection = Nothing
                ' Here rfactions receives the maker races and rmethods the owner faction ids.
                GetWareProductionParams(ware, productions, rfactions, rmethods)
                If productions Is Nothing Then Continue For
                Dim rrace As String = ware("component.makerrace")
                'get production method
                Dim disabled As Boolean = False
                ' With blueprints, only wares listed there use the amount mode. Without them, a
                ' maker race outside the player's method list gives the id-only mode, otherwise
                ' wares whose tags lack noplayerblueprint use the amount mode, and a preferred
                ' method not among the owner ids forces the id-only mode.
                If usePreferredBlueprints Then
                    'player blueprints
                    If blueprints IsNot Nothing Then
                        'advanced blueprints
                        If blueprints.Contains(ware("id")) Then
                            disabled = True
                        End If
                    Else
                        'legacy factory blueprints
                        If rrace IsNot Nothing AndAlso Not blueprintMaterials.Contains(rrace) Then
                            disabled = False
                        ElseIf factionId = "player" Then
                            'workaround to remove shipwrigth item from player wares
                            Dim rtags As String = ware("tags")
                            If rtags IsNot Nothing AndAlso Not rtags.Contains("noplayerblueprint") Then
                                disabled = True
                            Else
                                disabled = False
                            End If
                        Else
                            disabled = True
                        End If
                        'if player selected a preferred method that the ware has no blueprint then need to be disabled as well
                        If preferredMethodId IsNot Nothing AndAlso Not rmethods.Contains(preferredMethodId) Then disabled = False
                    End If
                ElseIf rmethods.Contains(factionId) Then
                    'check produce by race
                    disabled = True
                ElseIf rmethods.Count = 0 AndAlso rrace Is Nothing Then
                    'ware dont have any method nor race: this is a vanilla ware
                    disabled = True
                End If

                ' Each faction method is resolved to a production key: preferredMethodId replaces
                ' it, and a method the ware lacks falls back to "default" when present, so that
                ' production is read once per faction method.
                For Each method As String In fmethods
                    'replace default method
                    If preferredMethodId IsNot Nothing Then method = preferredMethodId
                    If Not productions.Contains(method) AndAlso productions.Contains("default") Then method = "default"
                    If disabled Then
                        ' In amount mode a method the ware still lacks is skipped.
                        If Not productions.Contains(method) Then Continue For
                        Dim pproduction As xml_node = productions(method)
                        'EMERGENCY CODE: DUE TO SALVAGED WARES HAVING NO PRODUCTION NODES...
                        If pproduction("primary") Is Nothing Then Continue For
                        'CODE TO DISPLAY ONLY ALLOWED PRODUCTION WARES
                        For Each primary As xml_node In pproduction("primary").Nodes
                            Dim primaryid As String = primary("ware")
                            Dim pprimary As xml_node = Nothing
                            If Not nBuildWares.Nodes.Contains(primaryid) Then
                                pprimary = primary.clone(True)
                                nBuildWares.Nodes.add(pprimary, primaryid)
                            Else
                                pprimary = nBuildWares.Nodes(primaryid)
                                ' Amounts add up across wares and method passes: resource r needed
                                ' 5 by one ware and 3 by another ends at 8.
                                pprimary("amount") += primary("amount")
                            End If
                            ' exact = 1 marks resources listed with amounts.
                            pprimary("exact") = 1
                        Next
                        'insert ship by id exists
                        If ware("transport") = "equipment" AndAlso Not equpimentIds.Contains(ware("id")) Then equpimentIds.Add(Languages.GetText(ware("name")), ware("id"))
                        If ware("transport") = "ship" AndAlso Not shipIds.Contains(ware("id")) Then shipIds.Add(Languages.GetText(ware("name")), ware("id"))
                    Else
                        'DEFAULT PRODUCTION MODE: SHOW ALL WARES POSSIBLE TO PRODUCE
                        If productions.Contains("default") Then
                            ' The fallback above leaves method either a key the ware has or
                            ' "default", so this lookup finds a node.
                            Dim pproduction As xml_node = productions(method)
                            'EMERGENCY CODE: DUE TO SALVAGED WARES HAVING NO PRODUCTION NODES...
                            If pproduction("primary") Is Nothing Then
                                Continue For
                            End If
                            For Each primary As xml_node In pproduction("primary").Nodes
                                Dim primaryid As String = primary("ware")
                                If Not nBuildWares.Nodes.Contains(primaryid) Then
                                    Dim pprimary As xml_node = Nothing
                                    pprimary = primary.clone(True)
                                    ' The amount is removed so only which resources are needed is
                                    ' shown; an id already listed by either mode keeps its node.
                                    pprimary.removeAttributes({"amount"})
                                    nBuildWares.Nodes.add(pprimary, primaryid)
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        End SyncLock

        Return nBuildWares

    End Function

    ''' <summary>
    ''' For each ship or equipment ware with production, walks every method in WaresMethods and adds
    ''' that ware's primary resources to the method node, under a "buildwares" child and under a
    ''' child named after the component size ("default" when unset), summing amounts per resource
    ''' id. Race-bound methods (those with default.race) apply only when the ware's maker races
    ''' include that race or the ware has no race list; other methods apply only when the ware has a
    ''' production for that exact method. The nodes stay on the method, so amounts accumulate across
    ''' calls.
    ''' </summary>
    Public Sub SetMethodsBuildWares()

        Dim timer As New Stopwatch
        timer.Start()

        For Each ware As xml_node In Wares

            'only ships and equipment are processed
            If Not ware("transport") = "equipment" And Not ware("transport") = "ship" Then Continue For

            'retrieve ware production method
            Dim productions As Collection = Nothing
            Dim rfactions As Collection = Nothing
            Dim rmethods As Collection = Nothing
            ' Here rfactions receives the maker races, which decide the race-bound methods below.
            GetWareProductionParams(ware, productions, rfactions, rmethods)
            If productions Is Nothing Then Continue For

            'collect only production methods that the faction can produce
            Dim size As String = ware("component.size")
            For Each method As xml_node In WaresMethods.Nodes
                'multiple methods can co-exist but they should be constructible on player factory or shipyards races
                Dim methodId As String = method("id")
                ' A Nothing race list lets every race-bound method through.
                Dim methodDefaultRace As String = method("default.race")
                'race dependant methods are only available to factories from same method
                If methodDefaultRace IsNot Nothing Then
                    'shipyards and species factories can produce methods from all races
                    If rfactions IsNot Nothing AndAlso Not rfactions.Contains(methodDefaultRace) Then Continue For
                Else
                    'generic methods (means they are pruduced by factions not races like envugenshift or amorticity)
                    If Not productions.Contains(methodId) Then Continue For
                End If

                'append production method to ware
                If productions.Contains(methodId) Then
                    ' The method's own production is preferred, with the default production as
                    ' fallback, which can only happen for race-bound methods. A production without
                    ' primary resources adds nothing, not even the placeholder nodes.
                    Dim production As xml_node = productions(methodId)
                    'check empty production node
                    If production("primary") Is Nothing OrElse production("primary").Nodes.Count = 0 Then Continue For
                    'create buildwares node and size node placeholder
                    '###############################################################################
                    If method("buildwares") Is Nothing Then method.Nodes.Add(New xml_node("buildwares"), "buildwares")
                    Dim pSize As xml_node = Nothing
                    Dim pnSize As String = "default"
                    If size IsNot Nothing Then pnSize = size
                    '###############################################################################
                    If method(pnSize) Is Nothing Then method.Nodes.Add(New xml_node(pnSize), pnSize)
                    ' Example: two ships of size s using method m, each needing 10 of resource r,
                    ' leave m/buildwares/r and m/s/r both at 20; the first ware adds a clone with
                    ' 10 and the second adds its 10.
                    pSize = method(pnSize)
                    'create new production nodes
                    Dim nBuildWares As Collection = method("buildwares").Nodes
                    For Each nPrimary As xml_node In production("primary").Nodes
                        Dim ware_id As String = nPrimary("ware")
                        If Not nBuildWares.Contains(ware_id) Then
                            nBuildWares.Add(nPrimary.clone(True), ware_id)
                        Else
                            Dim pProduction As xml_node = nBuildWares(ware_id)
                            pProduction("amount") += nPrimary("amount")
                        End If
                        If Not pSize.Nodes.Contains(ware_id) Then
                            pSize.Nodes.Add(nPrimary.clone(True), ware_id)
                        Else
                            Dim pProduction As xml_node = pSize.Nodes(ware_id)
                            pProduction("amount") += nPrimary("amount")
                        End If
                    Next
                    '####################### IN CASE PRODUCTION HAS NO PRODUCTION NODE BUT ONLY DEFAULT NODE
                ElseIf productions.Contains("default") Then
                    ' Same aggregation as above, read from the default production.
                    Dim production As xml_node = productions("default")
                    'in case production node is empty
                    If production("primary") Is Nothing OrElse production("primary").Nodes.Count = 0 Then Continue For
                    'create buildwares node and size node placeholder
                    '###############################################################################
                    If method("buildwares") Is Nothing Then method.Nodes.Add(New xml_node("buildwares"), "buildwares")
                    Dim pSize As xml_node = Nothing
                    Dim pnSize As String = "default"
                    If size IsNot Nothing Then pnSize = size
                    '###############################################################################
                    If method(pnSize) Is Nothing Then method.Nodes.Add(New xml_node(pnSize), pnSize)
                    pSize = method(pnSize)
                    'create new production nodes
                    Dim nBuildWares As Collection = method("buildwares").Nodes
                    For Each nPrimary As xml_node In production("primary").Nodes
                        Dim ware_id As String = nPrimary("ware")
                        If Not nBuildWares.Contains(ware_id) Then
                            nBuildWares.Add(nPrimary.clone(True), ware_id)
                        Else
                            Dim pProduction As xml_node = nBuildWares(ware_id)
                            pProduction("amount") += nPrimary("amount")
                        End If
                        If Not pSize.Nodes.Contains(ware_id) Then
                            pSize.Nodes.Add(nPrimary.clone(True), ware_id)
                        Else
                            Dim pProduction As xml_node = pSize.Nodes(ware_id)
                            pProduction("amount") += nPrimary("amount")
                        End If
                    Next
                End If
            Next

        Next

        timer.Stop()
        Debug.Print(timer.ElapsedMilliseconds)

    End Sub

    ''' <summary>
    ''' Outputs by reference: productions keyed by method attribute, races with the maker races
    ''' allowed for the ware, and owners with the ids of owner factions found in Factions. When the
    ''' ware has no production it exits leaving all three as the caller passed them. The maker race
    ''' comes from the component: on first use it is read from the macro named by component ref
    ''' through main.GetMacro and cached on the component with init set to 1, so later calls skip
    ''' the macro lookup.
    ''' </summary>
    Private Sub GetWareProductionParams(ware As xml_node, ByRef productions As Collection, ByRef races As Collection, ByRef owners As Collection)

        Dim production = ware("production")
        'ware doesnt have any production method
        If production Is Nothing Then Exit Sub

        'get production method/s
        If TypeOf production Is Collection Then
            ' The production indexer gives a Collection or one node, and both shapes are keyed by
            ' method.
            productions = New Collection
            For Each pProduction As xml_node In production
                productions.Add(pProduction, pProduction("method"))
            Next
        ElseIf TypeOf production Is xml_node Then
            productions = New Collection
            Dim pProduction As xml_node = production
            productions.Add(pProduction, pProduction("method"))
        End If

        'retrieve makerrace of component
        Dim owner = ware("owner")
        Dim whitelistrace As String = Nothing
        Dim component As xml_node = CType(ware("component"), xml_node)
        ' init marks a component whose makerrace was already resolved, even when the macro gave
        ' none.
        If component("init") = 1 Then
            'get pre-assigned race
            whitelistrace = component("makerrace")
        Else
            'get assigned makerrace by calculated by macro
            Dim cmacro As String = component("ref")
            Dim cdata As xml_node = Nothing
            If cmacro IsNot Nothing Then cdata = main.GetMacro(cmacro)
            If cdata IsNot Nothing Then whitelistrace = cdata("properties.identification.makerrace")
            'add assigned makerrace to component class
            If whitelistrace IsNot Nothing Then component("makerrace") = whitelistrace
            component("init") = 1
        End If

        'key: faction id
        owners = New Collection
        ' Only owner factions present in Factions count; each adds its primary race when no maker
        ' race is known or the race equals it. Example: owners f1 (race r1) and f2 (race r2) with
        ' maker race r1 give races {r1} and owners {f1, f2}.
        If TypeOf owner Is Collection Then
            races = New Collection
            'multiple owners
            For Each ownerNode As xml_node In owner
                Dim pfaction As String = ownerNode("faction")
                If Not Factions.Contains(pfaction) Then Continue For
                'get faction primary race
                Dim frace As String = CType(Factions(pfaction), xml_node)("primaryrace")
                If frace IsNot Nothing Then
                    If whitelistrace Is Nothing OrElse frace = whitelistrace Then
                        If Not races.Contains(frace) Then races.Add(frace, frace)
                    End If
                End If
                owners.Add(pfaction, pfaction)
            Next
        ElseIf TypeOf owner Is xml_node Then
            ' races is created even when the single owner is unknown, leaving it empty.
            races = New Collection
            'single owner
            Dim pfaction As String = CType(owner, xml_node)("faction")
            If Factions.Contains(pfaction) Then
                Dim frace As String = CType(Factions(pfaction), xml_node)("primaryrace")
                If frace IsNot Nothing Then
                    If whitelistrace Is Nothing OrElse frace = whitelistrace Then
                        If Not races.Contains(frace) Then races.Add(frace, frace)
                    End If
                End If
                owners.Add(pfaction, pfaction)
            End If
        End If
        'no owners: adds the from computed macro
        If whitelistrace IsNot Nothing Then
            ' The maker race is added at the end, so a ware without owners still gets a one-race
            ' list; with neither owners nor maker race, races stays as the caller passed it.
            If races Is Nothing Then races = New Collection
            If Not races.Contains(whitelistrace) Then races.Add(whitelistrace, whitelistrace)
        End If

    End Sub
#End Region

End Module
