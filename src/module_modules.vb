Imports System.IO

''' <summary>
''' Holds the station module catalogue built at load time and the calculators the planner calls on
''' it. load_Modules reads every module macro into Buildmodules and BuildGroups, and registers
''' producers on their wares. It also precomputes each module's "calculator" children: buildbalance,
''' docks and defences. The Get* functions read those precomputed nodes back, or combine a module's
''' wares with a station's hull, workforce and sunlight state.
''' </summary>
Module module_modules
    ''' <summary>
    ''' Buildable modules keyed by macro name. load_Station_Module fills it, and GetDockInfo,
    ''' GetDefenceInfo and GetBuildmoduleInfo look names up in it. Adding the same macro name twice
    ''' makes Collection.Add throw.
    ''' </summary>
    Public Buildmodules As Microsoft.VisualBasic.Collection
    Public BuildmoduleSettingsFile As System.IO.FileInfo = Nothing

    ''' <summary>
    ''' Shared lock for the module-level collections, the ware price nodes and file reading while
    ''' load_Modules runs load_Station_Module on several tasks at once.
    ''' </summary>
    Private mSyncLock As New Object

    ''' <summary>
    ''' Nested collections keyed by group name. "habitations" maps race to a list of habitation
    ''' nodes. "storages" maps race, then cargo tags, to a list of storage nodes. "storages_group"
    ''' is the set of storage race names. GetHabitations and GetStorages read them.
    ''' </summary>
    Public BuildGroups As Collection


    ''' <summary>
    ''' Rebuilds the catalogue from scratch and always returns True. It clears both collections,
    ''' collects matching macro files and parses each one either on a small task pool or in
    ''' sequence. threadsMax is capped at the file count, so a value of 1 or less, or a single file,
    ''' takes the sequential path.
    ''' </summary>
    Public Function load_Modules(threadsMax As Integer) As Boolean

        Dim loadtimer As New Stopwatch
        loadtimer.Start()

        ' Clearing instead of reusing entries matters because both collections are keyed, and a
        ' second load would otherwise throw on duplicate keys.
        If Buildmodules Is Nothing Then Buildmodules = New Collection
        Buildmodules.Clear()

        ' init buildgroup

        If BuildGroups Is Nothing Then BuildGroups = New Collection
        BuildGroups.Clear()

        ' get module files
        Dim modulefiles As Collection
        ' Each string is a path prefix under the game data, so every macro whose file name starts
        ' with it is loaded. The landmarks entry is a single named prefix rather than a whole
        ' family.
        modulefiles = data_GetDataFiles(New String() {
                                        "assets\structures\production\macros\prod_",
                                        "assets\structures\processingmodule\macros\proc_",
                                        "assets\structures\buildmodule\macros\buildmodule_",
                                        "assets\structures\habitat\macros\hab_",
                                        "assets\structures\landmarks\macros\landmarks_arg_antigone",
                                        "assets\structures\welfare\macros\welfare_",
                                        "assets\structures\storage\macros\storage_",
                                        "assets\structures\dock\macros\dockarea_",
                                        "assets\structures\dock\macros\pier_",
                                        "assets\structures\defence\macros\defence_",
                                        "assets\structures\radar\macros\radar_"
                                        }, False, Nothing, Nothing)

        ' multithreading parse
        If modulefiles.Count < threadsMax Then threadsMax = modulefiles.Count
        ' Tasks currently in flight, and the count of files already handed to a task. The count
        ' also drives the splash progress, for example 25 of 100 files shows "25%".
        Dim tasklist As New List(Of Task)
        Dim taskCount As Integer = 0

        ' multithreading parse
        Dim ruleModule As New xml_rules("macro")
        ' One rule set is shared by all tasks. The Collector paths are the ones whose children the
        ' later code walks through .Nodes: build sets, production entries, production queues and
        ' connections. Explosion damage properties are skipped.
        With ruleModule
            .SkipNodes = New String() {"properties.explosiondamage"}
            .Collector = New String() {
                                "properties.production",
                                "properties.build.sets",
                                "connections",
                                "properties.production.queue"
                               }
        End With

        ' Per-class counters, filled under the lock in load_Station_Module as "counter" and
        ' "hidden" on a child named after each module class.
        Dim stat As New xml_node("statistics")


        ' Pool path: the number of running tasks never exceeds threadsMax, because a new file is
        ' started only after Task.WaitAny reports one finished.
        If threadsMax > 1 Then


            For i As Integer = 1 To threadsMax
                ' Placeholder tasks that finish at once. They fill the pool so the first
                ' threadsMax WaitAny calls return immediately, and the real work starts one file
                ' per freed slot.
                Dim newTask As New Task(Sub(params As Object) Exit Sub, New Integer() {i})
                newTask.Start()
                tasklist.Add(newTask)
            Next
            ' Runs once per file. Each pass retires one finished task and starts the next file, so
            ' after the loop every file has been started.
            While taskCount < modulefiles.Count

                ' WaitAny returns the index of a completed task in the array built from the list.
                ' The array and the list share the same order, so the index also addresses the
                ' list.
                Dim taskId As Integer = Task.WaitAny(tasklist.ToArray)
                If tasklist(taskId).IsFaulted Then Throw tasklist(taskId).Exception
                tasklist(taskId).Dispose()
                tasklist.Remove(tasklist(taskId))

                taskCount += 1
                Form_SplashNew.SetSplashStatus("Loading station modules " & Format(taskCount / modulefiles.Count, "##0%"))

                ' taskCount is incremented first, so it walks 1 to Count, which matches the
                ' 1-based indexing of the VB Collection.
                Dim f As data_File = modulefiles(taskCount)
                ' f is declared inside the loop and also passed as the task state, so each task
                ' gets its own file rather than the loop's last value.
                Dim newTask As New Task(Sub(params As Object) load_Station_Module(params(0), ruleModule, stat), New data_File() {f})
                newTask.Start()
                tasklist.Add(newTask)

            End While

            ' Waits for the final threadsMax tasks still running, then disposes them. Modules are
            ' therefore complete when the function returns.
            If tasklist.Count > 0 Then
                Task.WaitAll(tasklist.ToArray)
                For Each runningTask As Task In tasklist
                    runningTask.Dispose()
                Next
                tasklist.Clear()
            End If
        Else

            ' Sequential path: same per-file work on the calling thread, in file order.
            For Each f As data_File In modulefiles
                load_Station_Module(f, ruleModule, stat)
            Next

        End If


        ' end load module

        loadtimer.Stop()


        If stat IsNot Nothing Then
            For Each node As xml_node In stat.Nodes

            Next
        End If


        Return True

    End Function
    ''' <summary>
    ''' Recomputes parts for one module already parsed. It leaves unchanged any module without a
    ''' ware by its name, or without "properties.build.sets". A build balance is added only when a
    ''' build set refers to "factory" or "headquarters_player". For a defence module, that balance
    ''' is also dropped when SetDefenceParts finds no parts.
    ''' </summary>
    Public Sub set_Module(ByRef buildmodule As xml_node)

        If buildmodule Is Nothing Then Exit Sub

        Dim buildable As Boolean = False ' not compatible
        If module_ware.GetWareByRef(buildmodule("name")) Is Nothing Then Exit Sub

        ' build sets
        If buildmodule("properties.build.sets") Is Nothing Then Exit Sub
        For Each myset As xml_node In buildmodule("properties.build.sets").Nodes
            ' One matching set is enough, so the loop stops at the first.
            If myset("ref") = "factory" Or myset("ref") = "headquarters_player" Then
                buildable = True
                Exit For
            End If
        Next

        ' manage defence and turret for some object type on validy check
        Dim ufoType As String
        ufoType = buildmodule("class")
        ' Dock areas and piers get dock parts only here, while load_Station_Module gives them
        ' defence parts too. Every class except dockarea and pier gets SetDefenceParts.
        Select Case ufoType
            Case "defencemodule"
                If SetDefenceParts(buildmodule) = 0 Then buildable = False
            Case "dockarea", "pier"
                SetDockParts(buildmodule)
            Case Else
                SetDefenceParts(buildmodule)
        End Select

        ' build cost
        If buildable = True Then
            ' SetBuildBalance replaces any buildbalance already under "calculator".
            SetBuildBalance(buildmodule)
        End If


    End Sub

    ''' <summary>
    ''' Parses one macro file and registers each module in it. Connection modules are ignored.
    ''' Production data is normalised first, so the class switch sees "production". Modules without
    ''' a matching ware are dropped. Buildable ones, meaning those whose ware has tags, go into
    ''' Buildmodules; the rest go into Macros.
    ''' </summary>
    Private Sub load_Station_Module(ByVal file As data_File, fileRules As xml_rules, Optional stat As xml_node = Nothing)

        If file Is Nothing Or fileRules Is Nothing Then Return

        Dim fileData As String = Nothing
        Dim patchId As String = Nothing

        ' The lock covers file reading and the extension lookup. Parsing happens outside it, so
        ' tasks overlap only in parse_xml_data and the per-module work.
        SyncLock mSyncLock

            fileData = data_GetData(file, True)
            If fileData Is Nothing Then Exit Sub
            ' Only files stored under an extensions folder are tagged. When several extension
            ' folders occur in the path, the last match in ext.Extensions sets patchId.
            If file.Storage.Contains("\extensions\") Then
                If ext.Extensions IsNot Nothing Then
                    For Each extension As ext.Extension In ext.Extensions
                        If file.Storage.Contains(extension.Folder) Then
                            patchId = extension.Id
                        End If

                    Next
                End If
            End If

        End SyncLock

        Dim module_parse As Collection

        ' Each returned node is one macro with its Collector paths gathered as child nodes.
        module_parse = parse_xml_data(fileData, fileRules, Nothing)
        For Each buildmodule As xml_node In module_parse

            ' do not read connection module
            If buildmodule("class") = "connectionmodule" Then Continue For

            ' The macro name is the key used for the ware lookup, Buildmodules, Macros and the
            ' statistics.
            Dim ModuleMacro As String = buildmodule("name")

            SyncLock mSyncLock
                ' Must run before the class test below: it can turn a "products" module into class
                ' "production" with a production queue. It reads the shared Wares and Defaults,
                ' hence the lock.
                update_module_products(buildmodule)
            End SyncLock

            ' The ware registered under this macro is the source of build cost, tags and
            ' production time. Modules without one never reach any collection.
            Dim ufo As xml_node = module_ware.GetWareByRef(ModuleMacro)
            If ufo Is Nothing Then
                Continue For
            End If

            ' Marks modules that came from an extension folder. The file's PatchId branch further
            ' down can overwrite this value.
            If patchId IsNot Nothing Then
                buildmodule("patch") = patchId
            End If

            ' determine cost
            Dim ufoDefault As xml_node = Nothing
            ' Build cost comes from the ware's "default" method. Each child groups build
            ' resources, and each grandchild names one ware and amount.
            If ufo.Nodes.Contains("default") Then
                ufoDefault = ufo.Nodes("default")
            End If
            If ufoDefault IsNot Nothing Then
                ' The result is a "buildcost" child with one "ware" node per resource, keyed by
                ' ware id, plus the build "time".
                Dim costnode As New xml_node("buildcost")
                For Each ufoBuildResource As xml_node In ufoDefault.Nodes
                    For Each buildware As xml_node In ufoBuildResource.Nodes
                        Dim buildwareID As String = buildware("ware")
                        Dim buildwareRauA As xml_node = module_ware.GetWare(buildwareID)

                        Dim priceNode As New xml_node("ware")
                        priceNode("id") = buildwareID
                        priceNode("name") = module_translate.Languages.GetText(buildwareRauA("name"))
                        priceNode("amount") = buildware("amount")
                        SyncLock mSyncLock
                            ' Every attribute of the resource ware's price node is copied with a
                            ' "price_" prefix, for example min becomes price_min. Those price
                            ' nodes are shared between tasks, hence the lock.
                            For Each attr As xml_attribute In buildwareRauA("price").Attributes
                                priceNode("price_" & attr.Name) = attr.Value
                            Next
                        End SyncLock
                        ' The key is the ware id, so the same ware listed twice under one method
                        ' makes Collection.Add throw.
                        costnode.Nodes.Add(priceNode, buildwareID, Nothing, Nothing)
                    Next
                Next
                costnode("time") = ufoDefault("time")
                buildmodule.Nodes.Add(costnode)
            End If

            ' is it hidden
            Dim hiddenModule As Boolean = False
            ' A ware with any tags counts as buildable. It is hidden when the tags contain
            ' noblueprint or noplayerblueprint. A ware without tags is neither, and ends up in
            ' Macros.
            Dim buildableModule As Boolean = False

            Dim ModuleTags As String
            ModuleTags = ufo("tags")
            If ModuleTags IsNot Nothing Then
                buildableModule = True
                ' String.Contains is used, so the tag test matches substrings of the tag text.
                If ModuleTags.Contains("noblueprint") Or ModuleTags.Contains("noplayerblueprint") Then
                    hiddenModule = True
                Else
                    hiddenModule = False
                End If
            End If

            ' test production line 
            Select Case buildmodule("class")
                ' Production modules register themselves as producers in two places. First, the
                ' ware's own "factories" list, from the space-separated
                ' "properties.production.wares". Second, the "factories" list of the matching
                ' production method of each ware in the production queue.
                Case "production"
                    SetDefenceParts(buildmodule)
                    Dim wareids As String = buildmodule("properties.production.wares")
                    If wareids IsNot Nothing Then
                        ' For example, wares "energycells silicon" appends this module's name,
                        ' after a space, to the factories of both wares. Ids missing from Wares
                        ' are skipped.
                        SyncLock mSyncLock
                        For Each wareid As String In wareids.Split(" "c)
                            Dim ufoWare As xml_node = Wares(wareid)
                            If ufoWare IsNot Nothing Then
                                If ufoWare("factories") Is Nothing Then
                                    ufoWare("factories") = buildmodule("name")
                                Else
                                    ufoWare("factories") &= " " & buildmodule("name")
                                End If
                            End If
                        Next
                        'prod_spp_demeter_01_production.properties.production.wares                            'prod_spp_demeter_01_production.properties.production
                        Dim wareNode As xml_node = buildmodule("properties.production")
                        ' Children of the production node are either flat entries with ware and
                        ' method attributes, or queue nodes whose children carry them. The two
                        ' branches below handle the two shapes alike.
                        If wareNode IsNot Nothing Then
                            For Each xnode As xml_node In wareNode.Nodes
                                ' Flat entry: an absent method means "default". An unknown method
                                ' falls back to the ware's default method, and the module name is
                                ' added once to that method's factories list.
                                If xnode.Nodes.Count = 0 Then
                                    Dim methodId As String = xnode("method")
                                    Dim wareId As String = xnode("ware")
                                    If methodId Is Nothing Then methodId = "default"
                                    If wareId IsNot Nothing Then
                                        Dim ware As xml_node = module_ware.GetWare(wareId)
                                        Dim waremethod As xml_node = Nothing
                                        If ware.Nodes.Contains(methodId) Then
                                            waremethod = ware.Nodes(methodId)
                                        Else
                                            waremethod = ware.Nodes("default")
                                        End If
                                        If waremethod IsNot Nothing Then
                                            ' The presence test is a substring match on the
                                            ' space-separated list. Trim removes the leading space
                                            ' when the list was empty.
                                            If waremethod("factories") IsNot Nothing AndAlso waremethod("factories").Contains(buildmodule("name")) Then
                                                ' already exist
                                            Else ' not already detected
                                                waremethod("factories") = (waremethod("factories") & " " & buildmodule("name")).trim
                                            End If
                                        End If
                                    End If
                                Else
                                    'prod_spp_demeter_01_production.properties.production.queue.ware
                                    'prod_spp_demeter_01_production.properties.production.queue.method
                                    For Each inxnode As xml_node In xnode.Nodes
                                        ' Queue entry: same method fallback and factories update
                                        ' as the flat branch, applied to each queued ware.
                                        Dim methodId As String = inxnode("method")
                                        Dim wareId As String = inxnode("ware")
                                        If methodId Is Nothing Then methodId = "default"
                                        If wareId IsNot Nothing Then
                                            Dim ware As xml_node = module_ware.GetWare(wareId)
                                            Dim waremethod As xml_node = Nothing
                                            If ware.Nodes.Contains(methodId) Then
                                                waremethod = ware.Nodes(methodId)
                                            Else
                                                waremethod = ware.Nodes("default")
                                            End If
                                            If waremethod IsNot Nothing Then
                                                If waremethod("factories") IsNot Nothing AndAlso waremethod("factories").Contains(buildmodule("name")) Then
                                                    ' already exist
                                                Else ' not already detected
                                                    waremethod("factories") = (waremethod("factories") & " " & buildmodule("name")).trim
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                        End SyncLock
                    End If

                Case "defencemodule"
                    SetDefenceParts(buildmodule)

                Case "dockarea", "pier"
                    SetDockParts(buildmodule)
                    SetDefenceParts(buildmodule)

                Case "habitation"

                    ' Creating the group under the lock keeps two tasks from both adding the
                    ' "habitations" key.
                    Dim habitationGroup As Collection
                    SyncLock mSyncLock
                        If BuildGroups.Contains("habitations") = False Then BuildGroups.Add(New Collection, "habitations")
                        habitationGroup = BuildGroups("habitations")
                    End SyncLock  ' add empty storages unit group

                    Dim habitationRace As String = buildmodule("properties.workforce.race")
                    Dim habitationCapacity As Integer = buildmodule("properties.workforce.capacity")

                    ' Defence parts are set before the capacity test. A zero capacity, which
                    ' includes an absent one, leaves the module out of the habitation lists. The
                    ' Continue For also skips the build balance and Buildmodules registration
                    ' further down.
                    SetDefenceParts(buildmodule)

                    ' check if the group exist
                    If habitationCapacity = 0 Then Continue For

                    ' VB Collection keys are case-insensitive, so races differing only in case
                    ' share one list.
                    SyncLock mSyncLock
                    If habitationGroup.Contains(habitationRace) = False Then
                        habitationGroup.Add(New Collection, habitationRace)
                    End If
                    Dim habitation As Collection = habitationGroup(habitationRace)

                    Dim hab As New xml_node("habitation")
                    hab("id") = buildmodule("name")
                    hab("race") = habitationRace
                    hab("capacity") = habitationCapacity
                    ' Unkeyed add, so several modules with the same capacity can coexist here.
                    ' GetHabitations keeps only the first one per capacity.
                    habitation.Add(hab)
                    End SyncLock


                ' Storages are grouped first by maker race, then by the cargo tags string, such as
                ' a whole "container" or "liquid solid" value. storages_group separately keeps
                ' each race name once.
                Case "storage"
                    Dim storageGroup As Collection
                    Dim storageGroup_group As Collection
                    SyncLock mSyncLock
                        If BuildGroups.Contains("storages") = False Then BuildGroups.Add(New Collection, "storages")
                        storageGroup = BuildGroups("storages")

                        If BuildGroups.Contains("storages_group") = False Then BuildGroups.Add(New Collection, "storages_group")
                        storageGroup_group = BuildGroups("storages_group")

                    End SyncLock  ' add empty storages unit group

                    ' The Integer conversion of "properties.cargo.max" gives 0 when it is absent,
                    ' which the test below treats as no storage.
                    Dim storageRace As String = buildmodule("properties.identification.makerrace")
                    Dim storagemKapacity As Integer = buildmodule("properties.cargo.max")
                    Dim storageCargoType As String = buildmodule("properties.cargo.tags")

                    ' Called before the skip test, so storage modules without capacity or cargo
                    ' tags still get defence parts but are not registered anywhere.
                    SetDefenceParts(buildmodule)

                    ' check if the group exist
                    If storagemKapacity = 0 Or storageCargoType Is Nothing Then Continue For

                    ' Modules without a maker race are grouped under "other", which is the race
                    ' callers must pass to GetStorages for them.
                    If storageRace Is Nothing Then storageRace = "other"

                    SyncLock mSyncLock
                    If storageGroup.Contains(storageRace) = False Then
                        storageGroup.Add(New Collection, storageRace)
                    End If
                    If storageGroup_group.Contains(storageRace) = False Then
                        storageGroup_group.Add(storageRace, storageRace)
                    End If

                    Dim storages As Collection = storageGroup(storageRace)

                    ' The transport key is the whole tags string. Two modules with the same tags
                    ' in a different order land in different lists.
                    If storages.Contains(storageCargoType) = False Then
                        storages.Add(New Collection, storageCargoType)
                    End If
                    Dim storage_unit As Collection = storages(storageCargoType)
                    Dim store As New xml_node("storage")
                    store("id") = buildmodule("name")
                    store("race") = storageRace
                    store("capacity") = storagemKapacity
                    store("transport") = storageCargoType
                    storage_unit.Add(store)
                    End SyncLock

                Case Else
                    SetDefenceParts(buildmodule)

            End Select

            ' build balance
            If buildableModule Or hiddenModule Then
                ' Only tagged wares get here, because hiddenModule is set only when tags exist.
                ' Hidden modules are still added to Buildmodules but carry hidden = True and count
                ' in the "hidden" statistic.
                If hiddenModule Then buildmodule("hidden") = True
                SetBuildBalance(buildmodule)
                GetComponentMilitary(buildmodule("component.ref"))

                SyncLock mSyncLock
                    ' Added under the macro name. A macro defined in two loaded files would throw
                    ' here, inside the lock.
                    Buildmodules.Add(buildmodule, ModuleMacro)

                    ' module statistics
                    If stat IsNot Nothing Then
                        ' Counters are created at 0 on first sight of a class, then incremented.
                        ' "hidden" grows only for hidden modules, so it is always at most
                        ' "counter".
                        Dim node_id As String = buildmodule("class")
                        Dim buildmodulename As xml_node
                        If stat.Nodes.Contains(node_id) = False Then
                            buildmodulename = New xml_node(node_id)
                            buildmodulename("counter") = 0
                            buildmodulename("hidden") = 0
                            stat.Nodes.Add(buildmodulename, node_id)
                        Else
                            buildmodulename = stat.Nodes(node_id)
                        End If

                        buildmodulename("counter") += 1
                        If hiddenModule Then buildmodulename("hidden") += 1
                    End If

                    ' patch
                    If file.PatchId <> "" Then
                        ' Only visible buildable modules are counted against their extension's
                        ' "modules" total. That is also the only case where file.PatchId replaces
                        ' the folder-derived patch value.
                        If buildableModule = True And hiddenModule = False Then
                            If ext.Extensions.Contains(file.PatchId) Then
                                With CType(ext.Extensions(file.PatchId).Data, xml_node)
                                    .Item("modules") += 1
                                End With
                                buildmodule("patch") = file.PatchId
                            End If
                        End If
                    End If

                End SyncLock
            Else
                ' Untagged modules are kept only as plain macros for later GetMacro-style lookups.
                ' The first definition wins, so later duplicates are ignored. The index is locked
                ' as main.data_GetIndexFiles locks it while other tasks look files up in it.
                SyncLock Macros
                    ' added macro to library
                    If Macros.Contains(ModuleMacro) = False Then Macros.Add(buildmodule, ModuleMacro)
                End SyncLock
            End If


        Next


    End Sub
    ''' <summary>
    ''' Converts the two production layouts into the one the rest of the module reads:
    ''' "properties.production" with a "wares" list and "queue" children, with the class set to
    ''' "production". Below data version 9 the product comes from the Defaults rule for the module's
    ''' class. From 9 on, it comes from the macro's own "properties.products".
    ''' </summary>
    Private Sub update_module_products(ByRef buildmodule As xml_node)

        If buildmodule Is Nothing Then Exit Sub


        ' Older data: the class default supplies a single product ware. A production node is built
        ' only when that ware exists and has production data.
        If distVersion < 9.0 Then
            If Defaults IsNot Nothing Then
                If Defaults.Contains(buildmodule("class")) Then
                    Dim defaultRUle As xml_node = Defaults(buildmodule("class"))
                    If defaultRUle("properties.product") IsNot Nothing Then
                        Dim defaultRuleProduct As xml_node = defaultRUle("properties.product")
                        If Wares.Contains(defaultRuleProduct("ware")) Then
                            Dim wareRuleProduct As xml_node = Wares(defaultRuleProduct("ware"))
                            If wareRuleProduct("production") IsNot Nothing Then
                                Dim newProduction As New xml_node("production")
                                newProduction("wares") = defaultRuleProduct("ware")
                                Dim newqueueProduction As New xml_node("queue")
                                newqueueProduction("ware") = defaultRuleProduct("ware")
                                ' A single production method on the ware is read directly into the
                                ' queue entry.
                                If TypeOf (wareRuleProduct("production")) Is xml_node Then
                                    newqueueProduction("method") = wareRuleProduct("production.method")
                                ElseIf TypeOf (wareRuleProduct("production")) Is Collection Then
                                    Stop
                                End If

                                ' The default rule's product amount, when present, becomes the
                                ' queue amount. GetModuleBalance and its siblings read it as a
                                ' multiplier.
                                If defaultRUle("properties.product.amount") IsNot Nothing Then newqueueProduction("amount") = defaultRUle("properties.product.amount")
                                newProduction.Nodes.Add(newqueueProduction)
                                buildmodule("properties").Nodes.Add(newProduction)
                                buildmodule("class") = "production"
                            End If
                        End If

                    End If
                End If
            End If
        Else
            ' Newer data: every product child becomes one queue entry keyed by ware name. It uses
            ' method "processing" for processingmodule and "default" otherwise, and keeps the
            ' product amount when given.
            If buildmodule("properties.products") IsNot Nothing Then
                Dim products As xml_node = buildmodule("properties.products")
                Dim newproduction As New xml_node("production")

                For Each prouct As xml_node In products.Nodes
                    Dim wareName As String = prouct("ware")
                    Dim wareamount As String = prouct("amount")
                    Dim warefacility As String = "default"
                    If buildmodule("class") = "processingmodule" Then
                        warefacility = "processing"
                    End If

                    ' Builds the space-separated ware list. For example, products A then B give
                    ' wares "A B" and queue children keyed A and B.
                    If newproduction("wares") Is Nothing Then
                        newproduction("wares") = wareName
                    Else
                        newproduction("wares") &= " " & wareName
                    End If

                    Dim newqueue As New xml_node("queue")
                    newqueue("ware") = wareName
                    newqueue("method") = warefacility
                    If wareamount IsNot Nothing Then newqueue("amount") = wareamount
                    ' The key is the ware name, so a ware listed twice under products makes
                    ' Collection.Add throw.
                    newproduction.Nodes.Add(newqueue, wareName)

                Next

                Dim newnode As xml_node
                newnode = buildmodule("properties")
                newnode.Nodes.Add(newproduction)
                ' The original products node is removed after conversion. A second call therefore
                ' finds no products and leaves the module unchanged.
                newnode.RemoveSubNodes({"products"}) ' clean unused node
                buildmodule("class") = "production"

            End If

        End If

    End Sub
    ''' <summary>
    ''' Parse and patch module cost calculator
    ''' </summary>
    ''' <param name="buildmodule"></param>
    Private Sub SetBuildBalance(ByRef buildmodule As xml_node)


        ' read ware production time
        Dim ufoWare As xml_node = module_ware.GetWareByRef(buildmodule("name"))

        ' Builds the module's build balance from the "production.primary" resources of the ware
        ' registered under the module's name. It adds one "ware" node per resource, keyed by ware
        ' id, and stores the whole set as "calculator.buildbalance" with the ware's production
        ' time. Modules whose name has no ware get nothing.
        If ufoWare IsNot Nothing Then
            Dim waresalesalecollection As New Collection

            If ufoWare("production.primary") IsNot Nothing Then
                ' Resources are inputs, so each amount goes to "credit" with debit 0. Min, average
                ' and max prices are copied once from the Wares entry.
                For Each resource As xml_node In ufoWare("production.primary").Nodes
                    Dim wareID As xml_node = Wares(resource("ware"))
                    Dim qte As Long = resource("amount")

                    ' Repeated resource ids are merged, so two entries of 10 and 5 for the same
                    ' ware give amount 15 and credit 15.
                    If waresalesalecollection.Contains(resource("ware")) = False Then
                        waresalesalecollection.Add(New xml_node("ware"), resource("ware"))
                    End If
                    With waresalesalecollection(resource("ware"))
                        If .Item("id") Is Nothing Then .Item("id") = resource("ware")
                        If .Item("name") Is Nothing Then .Item("name") = wareID("name")
                        If .Item("amount") Is Nothing Then .Item("amount") = 0.0
                        If .Item("price") Is Nothing Then .Item("price") = 0.0
                        If .Item("price_min") Is Nothing Then .Item("price_min") = wareID("price.min")
                        If .Item("price_average") Is Nothing Then .Item("price_average") = wareID("price.average")
                        If .Item("price_max") Is Nothing Then .Item("price_max") = wareID("price.max")
                        .Item("amount") += qte
                        .Item("debit") = 0
                        .Item("credit") += qte
                    End With
                Next
            End If

            Dim buildBalance As New xml_node("buildbalance")
            ' The module's build time, which GetBuildBalance hands back unchanged with the sorted
            ' wares.
            buildBalance("time") = ufoWare("production.time")
            buildBalance.Nodes = waresalesalecollection

            If buildmodule("calculator") Is Nothing Then buildmodule.Nodes.Add(New xml_node("calculator"))
            ' The calculator node is created on first use and shared with the docks and defences
            ' results. A second run on the same module replaces the earlier buildbalance.
            buildmodule("calculator").RemoveSubNodes("buildbalance")
            buildmodule("calculator").Nodes.add(buildBalance)

        End If

    End Sub
    ''' <summary>
    ''' Returns a sorted copy of the precomputed build balance. The clone keeps SortBalance from
    ''' reordering the node stored in the module.
    ''' </summary>
    Public Function GetBuildBalance(moduleMacro As xml_node, Optional sort As ui_draw.uiSortMethods = ui_draw.uiSortMethods.None) As xml_node

        If moduleMacro Is Nothing Then Return Nothing
        Dim buildbalance As xml_node = moduleMacro("calculator.buildbalance").Clone
        Dim col As Collection = buildbalance.Nodes
        SortBalance(col, sort)
        buildbalance.Nodes = col
        Return buildbalance

    End Function

    ''' <summary>
    ''' to calculate existing ware production capacity
    ''' </summary>
    ''' <param name="connection"></param>
    ''' <returns></returns>
    Public Function GetModuleHullState(connection As xml_node) As Single

        ' Gives a placed module's hull ratio for scaling production. It returns 1 when the
        ' connection is missing, has no "hull", or its macro cannot be found.
        If connection Is Nothing Then Return 1

        Dim value As Single = 1
        If connection("hull") IsNot Nothing Then
            ' determinate hull state

            Dim classRule As xml_node = GetMacro(connection("macro"))
            If classRule IsNot Nothing Then
                Dim hullMax As Double = classRule("properties.hull.max")
                ' Current hull divided by the macro's "properties.hull.max", rounded to 6
                ' decimals. For example, 45000 of 60000 gives 0.75.
                value = Math.Round(connection("hull") / hullMax, 6)
            End If
        End If
        Return value

    End Function
    ''' <summary>
    ''' to calculate produce ware with modulebased value
    ''' </summary>
    ''' <param name="fabric"></param>
    ''' <returns></returns>
    Public Function GetFabricWares(fabric As xml_node) As Collection

        ' Returns the ware method nodes a module produces, keyed by ware id, or Nothing when there
        ' are none. The argument can be either a macro or a placed connection; a connection
        ' without production data is resolved through its "macro" attribute.
        If fabric Is Nothing Then Return Nothing
        ' Placed connections carry only the macro reference, so their production data must come
        ' from the macro.
        If fabric("properties.production") Is Nothing AndAlso fabric("macro") IsNot Nothing Then
            fabric = GetMacro(fabric("macro"))
            If fabric Is Nothing Then Return Nothing
        End If
        Dim ware As New Collection

        Dim prodXnode As xml_node = fabric("properties.production")
        If prodXnode IsNot Nothing Then
            ' Three shapes are accepted. A production node with no children names one ware in
            ' "wares". A queue with no children names one ware. Otherwise each queue child names
            ' one ware. The method id selects the ware method through GetWareByMethod.
            If prodXnode.Nodes.Count = 0 Then
                ' single item
                Dim wareID As String = prodXnode("wares")
                If wareID Is Nothing Then Return Nothing
                Dim methodID As String = prodXnode("method")
                Dim waremethod As xml_node = GetWareByMethod(wareID, methodID)
                ware.Add(waremethod, wareID)
            Else
                Dim xQueueNode As xml_node = prodXnode("queue")
                If xQueueNode.Nodes.Count = 0 Then
                    ' single item
                    Dim wareID As String = xQueueNode("ware")
                    Dim methodID As String = xQueueNode("method")
                    Dim waremethod As xml_node = GetWareByMethod(wareID, methodID)
                    ware.Add(waremethod, wareID)
                Else
                    ' multiple item
                    For Each xnode As xml_node In xQueueNode.Nodes
                        Dim wareID As String = xnode("ware")
                        Dim methodID As String = xnode("method")
                        Dim waremethod As xml_node = GetWareByMethod(wareID, methodID)
                        ware.Add(waremethod, wareID)
                    Next
                End If
            End If
        End If
        ' Callers test for Nothing rather than an empty collection.
        If ware.Count = 0 Then ware = Nothing
        Return ware


    End Function
    ''' <summary>
    ''' Determine station fabric and associated balance for production line (basic and secondary)
    ''' </summary>
    ''' <param name="fabric"></param>
    ''' <param name="sort"></param>
    ''' <param name="time">value in second</param>
    ''' <returns></returns>
    Public Function GetModuleBalance(fabric As xml_node, sort As ui_draw.uiSortMethods, Optional time As Single = 0, Optional ByRef effect As Single = 0,
                                     Optional hullValue As Single = 1) As Collection

        ' param check
        Dim ware As Collection = GetFabricWares(fabric)

        ' Builds a signed per-ware balance for one module. Products are positive in amount and
        ' debit; primary and secondary inputs are negative in amount and credit. Each line's
        ' "price" is the average price times the signed amount. time rescales a full production
        ' cycle to that many seconds; with time 0 one cycle is shown.
        Dim production As New Collection

        ' The queue amount multiplies both products and inputs, for example 2 parallel lines
        ' double everything.
        Dim duplicate As Integer = 1
        If fabric("properties.production.queue.amount") IsNot Nothing Then
            duplicate = fabric("properties.production.queue.amount")
        End If

        If ware IsNot Nothing Then

            ' use time to determine production rest
            Dim modulelevelQTE As Single = 1
            Dim totaltime As Single = 0
            For Each subware As xml_node In ware
                totaltime += subware("production.time")
            Next
            If time > 0 Then
                ' Cycle scaling: with time 3600 and cycle times summing to 600, modulelevelQTE is
                ' 6.
                modulelevelQTE = time / totaltime
            End If

            ' effect is ByRef and replaced here. A caller passing 0.25 with hullValue 0.8 gets 1.2
            ' back, which is the factor applied to product amounts.
            effect = 1 + (effect * hullValue)

            For Each subware As xml_node In ware

                ' The product amount is truncated after the effect, then scaled. For example,
                ' amount 100 with effect 1.2 gives 120, times 6 cycles and 2 lines gives 1440.
                Dim times As Single = Fix(subware("production.amount") * effect) * modulelevelQTE * duplicate
                If Not production.Contains(subware("id")) Then
                    production.Add(New xml_node("ware"), subware("id"))
                End If
                With CType(production(subware("id")), xml_node)
                    If .Item("id") Is Nothing Then .Item("id") = subware("id")
                    If .Item("name") Is Nothing Then .Item("name") = subware("name")
                    If .Item("amount") Is Nothing Then .Item("amount") = 0.0
                    If .Item("price") Is Nothing Then .Item("price") = 0.0
                    .Item("amount") += times
                    .Item("debit") += times
                    .Item("credit") = 0
                    .Item("price") += Wares(subware("id"))("price.average") * times
                End With

                ' production primary resources
                If subware("production.primary") IsNot Nothing Then
                    For Each source As xml_node In subware("production.primary").Nodes
                        ' Inputs are rounded with Math.Round, which rounds halves to even. The
                        ' next line then adds one whenever the rounded value is below the
                        ' unduplicated need. For example, 5 × 0.5 rounds to 2, which is below 2.5,
                        ' so 3 is consumed.
                        Dim wareamount As Integer = Math.Round(source("amount") * modulelevelQTE * duplicate)
                        If wareamount < source("amount") * modulelevelQTE Then wareamount += 1
                        ' Inputs are stored negative, so the summed amount of a ware both made and
                        ' used is its net balance.
                        times = wareamount * -1

                        If Not production.Contains(source("ware")) Then
                            production.Add(New xml_node("ware"), source("ware"))
                        End If

                        With CType(production(source("ware")), xml_node)
                            If .Item("id") Is Nothing Then .Item("id") = source("ware")
                            If .Item("name") Is Nothing Then .Item("name") = Wares(source("ware"))("name")
                            If .Item("amount") Is Nothing Then .Item("amount") = 0.0
                            If .Item("price") Is Nothing Then .Item("price") = 0.0
                            .Item("amount") += times
                            .Item("debit") = 0
                            .Item("credit") += times
                            .Item("price") += Wares(source("ware"))("price.average") * times
                        End With

                    Next

                End If


                ' details affect
                If subware("production.secondary") IsNot Nothing Then
                    For Each source As xml_node In subware("production.secondary").Nodes

                        ' Secondary resources follow the same rounding and sign rules as primary
                        ' ones and merge into the same ware lines.
                        Dim wareamount As Integer = Math.Round(source("amount") * modulelevelQTE * duplicate)
                        If wareamount < source("amount") * modulelevelQTE Then wareamount += 1

                        times = wareamount * -1

                        If Not production.Contains(source("ware")) Then
                            production.Add(New xml_node("ware"), source("ware"))
                        End If

                        With CType(production(source("ware")), xml_node)
                            If .Item("id") Is Nothing Then .Item("id") = source("ware")
                            If .Item("name") Is Nothing Then .Item("name") = Wares(source("ware"))("name")
                            If .Item("amount") Is Nothing Then .Item("amount") = 0.0
                            If .Item("price") Is Nothing Then .Item("price") = 0.0
                            .Item("amount") += times
                            .Item("debit") = 0
                            .Item("credit") += times
                            .Item("price") += Wares(source("ware"))("price.average") * times
                        End With

                    Next

                End If

            Next

        End If

        SortBalance(production, sort)
        Return production

    End Function
    ''' <summary>
    ''' Station-aware version of GetModuleBalance for a placed module. The factor for each product
    ''' comes from GetFabricProductionEffects_New, which covers hull, workforce and sunlight. The
    ''' queue amount comes from the connection's macro. Sorting is skipped when sort is None.
    ''' </summary>
    Public Function GetProductionModuleBalance(station As xml_node, fabric As xml_node, Optional sort As ui_draw.uiSortMethods = ui_draw.uiSortMethods.None, Optional time As Single = 0) As Collection

        If station Is Nothing Or fabric Is Nothing Then Return Nothing

        Dim wareList As Collection = GetFabricWares(fabric)

        Dim production As New Collection

        If wareList IsNot Nothing Then

            ' fabric is a connection here, so the line multiplier must be read from its macro.
            Dim fabricClass As xml_node = GetMacro(fabric("macro"))
            Dim duplicate As Integer = 1
            If fabricClass IsNot Nothing AndAlso fabricClass("properties.production.queue.amount") IsNot Nothing Then
                duplicate = fabricClass("properties.production.queue.amount")
            End If

            Dim productionTimeLevel As Single = 1
            Dim moduleBonusLevel As Single = 1

            ' use time to determine production rest
            Dim totaltime As Single = 0
            For Each subware As xml_node In wareList
                totaltime += subware("production.time")
            Next
            If time > 0 Then
                ' Same cycle scaling as GetModuleBalance: time divided by the sum of the cycle
                ' times of all produced wares.
                productionTimeLevel = time / totaltime
            End If

            For Each subware As xml_node In wareList

                ' update fabric production times in according with bonus
                moduleBonusLevel = GetFabricProductionEffects_New(station, fabric, subware("id"))(0)
                ' Element 0 is the combined factor. GetFabricProductionEffects_New returns 0 there
                ' when the station or ware is not found, which zeroes that product.
                Dim times As Single = Fix(subware("production.amount") * moduleBonusLevel) * productionTimeLevel * duplicate
                Dim wareId As String = subware("id")

                ' add production item
                If Not production.Contains(wareId) Then
                    ' New product lines start with credit 0 and are then accumulated. Input lines
                    ' below start with debit 0 instead.
                    Dim newware As New xml_node("ware")
                    newware("id") = wareId
                    newware("name") = subware("name")
                    newware("credit") = 0
                    production.Add(newware, wareId)
                End If
                With CType(production(wareId), xml_node)
                    .Item("amount") += times
                    .Item("debit") += times
                    .Item("price") += GetWare(wareId)("price.average") * times
                End With

                ' production primary resources
                If subware("production.primary") IsNot Nothing Then
                    For Each source As xml_node In subware("production.primary").Nodes
                        ' Input quantities use the same round-half-to-even plus top-up rule as
                        ' GetModuleBalance, and are not scaled by the bonus factor.
                        Dim consumeamount As Integer = Math.Round(source("amount") * productionTimeLevel * duplicate)
                        If consumeamount < source("amount") * productionTimeLevel Then consumeamount += 1
                        times = consumeamount * -1
                        wareId = source("ware")

                        ' add production item
                        If Not production.Contains(wareId) Then
                            Dim newware As New xml_node("ware")
                            newware("id") = wareId
                            newware("name") = GetWare(wareId)("name")
                            newware("debit") = 0
                            production.Add(newware, wareId)
                        End If
                        With CType(production(wareId), xml_node)
                            .Item("amount") += times
                            .Item("credit") += times
                            .Item("price") += GetWare(wareId)("price.average") * times
                        End With

                    Next

                End If


                ' details affect
                If subware("production.secondary") IsNot Nothing Then
                    For Each source As xml_node In subware("production.secondary").Nodes

                        Dim consumeamount As Integer = Math.Round(source("amount") * productionTimeLevel * duplicate)
                        If consumeamount < source("amount") * productionTimeLevel Then consumeamount += 1
                        times = consumeamount * -1
                        wareId = source("ware")
                        ' add production item
                        If Not production.Contains(wareId) Then
                            Dim newware As New xml_node("ware")
                            newware("id") = wareId
                            newware("name") = Wares(wareId)("name")
                            newware("debit") = 0
                            production.Add(newware, wareId)
                        End If
                        With CType(production(wareId), xml_node)
                            .Item("amount") += times
                            .Item("credit") += times
                            .Item("price") += GetWare(wareId)("price.average") * times
                        End With

                    Next

                End If

            Next

        End If

        ' Unsorted output keeps the insertion order: each product followed by its inputs.
        If sort <> ui_draw.uiSortMethods.None Then SortBalance(production, sort)
        Return production

    End Function

    ''' <summary>
    ''' Return effect for module types and sunlight in a zone
    ''' </summary>
    ''' <returns></returns>
    Public Function GetFabricProductionEffects_New(station As xml_node, fabric As xml_node, wareId As String) As Single()

        ' Returns four values: the combined factor, the hull ratio, the workforce bonus and the
        ' sunlight factor. The last two are -1 when the ware has no such effect. The array starts
        ' as four zeros, which is what callers get on any early return.
        Dim output(3) As Single

        If station Is Nothing Or fabric Is Nothing Or wareId Is Nothing Then Return output

        ' get macro 
        Dim farbicMacro As Collection = GetFabricWares(fabric)
        ' Only wares this module actually produces are evaluated.
        If farbicMacro Is Nothing OrElse farbicMacro.Contains(wareId) = False Then Return output

        '  calculate the time to produce all components
        Dim hullvalue As Single = GetModuleHullState(fabric)
        ' -1 marks that no effect of that type is listed in the ware's production.effects, which
        ' GetFabricProductionInfo tests for.
        Dim workbonusEffect As Single = -1
        Dim sunlightEffect As Single = -1
        Dim effect As Single = 1

        Dim fabricBalance As xml_node = farbicMacro(wareId)

        If fabricBalance("production.effects") IsNot Nothing Then
            For Each effectNode As xml_node In fabricBalance("production.effects").nodes
                Select Case effectNode("type")
                    Case "work"
                        ' A station flagged workunused gets a 0 bonus. The workforce row is still
                        ' shown, with no gain.
                        If station("workunused") = 1 Then
                            workbonusEffect = 0
                        Else
                            ' An explicit station "bonus" overrides the workforce calculator.
                            ' Otherwise the bonus is the effect's "product" times the station's
                            ' workforce effect, both rounded to 6 decimals.
                            If station("bonus") IsNot Nothing Then
                                workbonusEffect = effectNode("product") * station("bonus")
                            Else
                                workbonusEffect = effectNode("product") * station("calculator.workforces.effect")
                                workbonusEffect = Math.Round(effectNode("product") * Math.Round(station("calculator.workforces.effect"), 6), 6)
                            End If
                        End If
                    Case "sunlight" ' most more effect
                        ' Sunlight applies from the sector above the station's zone. The parent's
                        ' class must occur in the text "zone virtualzone". A station without such
                        ' a parent is treated as sitting directly in a sector, with factor 1.
                        If station("parent") IsNot Nothing AndAlso TypeOf (station("parent")) Is xml_node AndAlso "zone virtualzone".Contains(station("parent")("class")) Then

                            Dim zoneparentstation As xml_node = station("parent")("parent")
                            If zoneparentstation IsNot Nothing Then
                                sunlightEffect = GetSectorSunlight(zoneparentstation)
                            End If
                        Else ' station direct in sector
                            sunlightEffect = 1
                        End If
                    Case Else

                End Select
            Next
        End If

        ' For example, hull 0.9 and work bonus 0.2 give 0.9 × 1.2 = 1.08. Sunlight 1.5 then makes
        ' it 1.62.
        effect = hullvalue * (1 + workbonusEffect)

        ' Without a workforce effect, the factor is the hull ratio alone.
        If workbonusEffect = -1 Then effect = hullvalue

        If sunlightEffect <> -1 Then
            effect *= sunlightEffect
        End If


        output = {effect, hullvalue, workbonusEffect, sunlightEffect}
        Return output

    End Function
    ''' <summary>
    ''' Fills two tooltip lists for one ware of a placed module. wareInfo holds hourly amounts and
    ''' the gain or loss from hull, workforce and sunlight. productionInfo holds those factors as
    ''' percentages. Both stay unchanged when the module is still being built, the ware is not
    ''' produced, or the cycle times sum to 0.
    ''' </summary>
    Public Sub GetFabricProductionInfo(station As xml_node, connection As xml_node, wareId As String, ByRef productionInfo As Collection, ByRef wareInfo As Collection)

        If connection("state") = "building" Or wareId Is Nothing Then Exit Sub

        Dim macroConnected As xml_node = GetMacro(connection("macro"))
        Dim farbicMacro As Collection = GetFabricWares(macroConnected)

        If farbicMacro Is Nothing Then Exit Sub
        If farbicMacro.Contains(wareId) = False Then Exit Sub

        '  calculate the time to produce all components
        Dim totalTime As Integer = 0
        ' Integer sum of the cycle times of every ware the module makes. The hourly rate below
        ' divides an hour by this, so a module making several wares runs each one fewer times.
        For Each ware As Object In farbicMacro
            totalTime += ware("production.time")
        Next

        ' detemine ware info
        Dim fabricBalance As xml_node = farbicMacro(wareId)
        ' Effects come back with -1 markers, which the next lines turn into presence flags and
        ' neutral factors: work 0 and sunlight 1.
        Dim effects() As Single = GetFabricProductionEffects_New(station, connection, wareId)

        ' determine general efficiency (usine fill to 100%)
        Dim hullvalue As Single = effects(1)
        Dim workbonusExist As Boolean = True
        Dim workbonusEffect As Single = effects(2)
        If workbonusEffect = -1 Then
            workbonusExist = False
            workbonusEffect = 0
        End If
        ' Turns the bonus into a multiplier, for example 0.2 becomes 1.2.
        workbonusEffect = +1 + workbonusEffect
        Dim sunlightExist As Boolean = True
        Dim sunlightEffect As Single = effects(3)
        If sunlightEffect = -1 Then
            sunlightExist = False
            sunlightEffect = 1
        End If

        ' result
        If totalTime <> 0 Then
            ' Cycles per hour, for example 3600 / 600 = 6.
            Dim warePerHour As Single = 60 * 60 / totalTime

            Dim duplicateFactory As Integer = 1
            If macroConnected("properties.production.queue.amount") IsNot Nothing Then
                duplicateFactory = macroConnected("properties.production.queue.amount")
            End If
            Dim wareamount As Integer = fabricBalance("production.amount") * duplicateFactory
            ' The result is truncated once. The penalties below are differences of successive
            ' truncated stages, so base plus the three differences always equals this final
            ' amount.
            Dim warefinalproduction As Integer = Fix(wareamount * hullvalue * workbonusEffect * sunlightEffect)
            ' For example, 100 units with hull 0.9, work 1.2 and sunlight 1.5 give hull -10,
            ' workforce +18 and sunlight +54, for a final 162. The tooltip shows each of these
            ' times 6 per hour.
            Dim hullPenality As Integer = Fix(wareamount * hullvalue) - wareamount
            Dim workforcePenality As Integer = Fix(wareamount * hullvalue * workbonusEffect) - Fix(wareamount * hullvalue)
            Dim sunlightPenality As Integer = warefinalproduction - Fix(wareamount * hullvalue * workbonusEffect)

            Dim hover As New ui_draw.ToolTipInfoString
            productionInfo = New Collection
            wareInfo = New Collection

            ' info about the production of ware
            hover = New ui_draw.ToolTipInfoString
            hover.IsGroupCaption = True
            ' Group heading built from the translated ware name and two translated labels.
            hover.Caption = module_translate.Languages.GetText(fabricBalance("name")) & " (" & module_translate.Languages.GetText("{1001,1613}") & " / " & module_translate.Languages.GetText("{1001,102}") & "):"
            hover.SignState = ui_draw.enumProductionSignState.Current_Credit
            wareInfo.Add(hover)

            hover = New ui_draw.ToolTipInfoString
            hover.IsGroupCaption = False
            hover.Caption = module_translate.Languages.GetText("{1001,1613}")
            ' Base hourly output before any factor, with group spacing that Trim cleans at the
            ' edges. For example, 100 × 6 shows 600.
            hover.Status = Format(Fix(wareamount * warePerHour), "### ### ### ##0").Trim
            hover.StatusColor = Color.Green
            hover.SignState = ui_draw.enumProductionSignState.None
            wareInfo.Add(hover)

            ' The hull row appears only when damage actually removes whole units.
            If hullPenality <> 0 Then
                hover = New ui_draw.ToolTipInfoString
                hover.IsGroupCaption = False
                hover.Caption = module_translate.Languages.GetText("{1001,1}")
                hover.Status = "-" & Format(Fix((0 - hullPenality) * warePerHour), "### ### ##0").Trim
                hover.StatusColor = Color.DarkRed
                hover.SignState = ui_draw.enumProductionSignState.None
                wareInfo.Add(hover)
            End If

            ' The workforce row appears whenever the ware has a work effect, showing "0" in black
            ' when it adds nothing.
            If workbonusExist = True Then
                hover = New ui_draw.ToolTipInfoString
                hover.IsGroupCaption = False
                hover.Caption = module_translate.Languages.GetText("{1001,9415}")
                If workforcePenality = 0 Then
                    hover.Status = "0"
                    hover.StatusColor = Color.Black
                Else
                    ' Workforce only adds output here, so non-zero values are printed with "+".
                    hover.Status = "+" & Format(Fix(workforcePenality * warePerHour), "### ### ##0").Trim
                    hover.StatusColor = Color.Green
                End If
                hover.SignState = ui_draw.enumProductionSignState.None
                wareInfo.Add(hover)
            End If

            If sunlightExist = True Then
                hover = New ui_draw.ToolTipInfoString
                hover.IsGroupCaption = False
                hover.Caption = module_translate.Languages.GetText("{1001,2412}")
                ' Sunlight can lower or raise output, so the sign and colour follow the sign of
                ' its difference.
                If sunlightPenality = 0 Then
                    hover.Status = "0"
                    hover.StatusColor = Color.Black
                ElseIf sunlightPenality < 0 Then
                    hover.Status = "-" & Format(Fix((0 - sunlightPenality) * warePerHour), "### ### ##0").Trim
                    hover.StatusColor = Color.DarkRed
                Else
                    hover.Status = "+" & Format(Fix(sunlightPenality * warePerHour), "### ### ##0").Trim
                    hover.StatusColor = Color.Green
                End If
                hover.SignState = ui_draw.enumProductionSignState.None
                wareInfo.Add(hover)
            End If

            If wareInfo.Count = 0 Then wareInfo = Nothing

            ' info about the module
            hover = New ui_draw.ToolTipInfoString
            hover.IsGroupCaption = True
            hover.Caption = module_translate.Languages.GetText(fabricBalance("name")) & " (" & module_translate.Languages.GetText("{1001,1602}") & "):"
            hover.SignState = ui_draw.enumProductionSignState.Current_Credit
            productionInfo.Add(hover)

            hover = New ui_draw.ToolTipInfoString
            hover.IsGroupCaption = False
            hover.Caption = module_translate.Languages.GetText("{1001,1}")
            ' Full hull shows "100% (×1)" in grey. For example, a 0.9 hull shows "-10% (×0.9)" in
            ' dark red.
            If hullvalue = 1 Then
                hover.Status = Format(hullvalue, "##0%").Trim & " (×" & Math.Round(hullvalue, 2) & ")"
                hover.StatusColor = Color.Gray
            Else
                hover.Status = "-" & Format(1 - hullvalue, "##0%").Trim & " (×" & Math.Round(hullvalue, 2) & ")"
                hover.StatusColor = Color.DarkRed
            End If
            hover.SignState = ui_draw.enumProductionSignState.None
            productionInfo.Add(hover)

            If workbonusExist Then
                hover = New ui_draw.ToolTipInfoString
                ' Filled share of the workforce, capped at 1 and forced to 0 when unused. It only
                ' picks the row colour; the percentage shown comes from the bonus itself.
                Dim workforceFactor As Single = station("workExist") / station("calculator.workforces.need")
                If workforceFactor > 1 Then
                    workforceFactor = 1
                End If
                If station("workunused") = 1 Then
                    workforceFactor = 0
                End If
                hover.IsGroupCaption = False
                hover.Caption = module_translate.Languages.GetText("{1001,9415}")
                ' For example, a bonus of 0.2 reads "+20% (×1.2)".
                hover.Status = "+" & Format(effects(2), "##0%").Trim & " (×" & Math.Round(1 + effects(2), 2) & ")"
                If workforceFactor = 0 Then

                    hover.StatusColor = Color.Black
                Else
                    hover.StatusColor = Color.Green
                End If
                hover.SignState = ui_draw.enumProductionSignState.None
                productionInfo.Add(hover)
            End If

            If sunlightExist = True Then
                hover = New ui_draw.ToolTipInfoString
                hover.IsGroupCaption = False
                hover.Caption = module_translate.Languages.GetText("{1001,2412}")
                ' Shows the distance from 1 as a percentage. For example, 1.5 reads 50%, and the
                ' Select adds the sign and colour: red "-" below 1, black "+" at exactly 1, green
                ' "+" above.
                hover.Status = Format(Math.Abs(effects(3) - 1), "##0%").Trim & " (×" & Math.Round(effects(3), 2) & ")"
                Select Case sunlightEffect
                    Case Is < 1
                        hover.StatusColor = Color.DarkRed
                        hover.Status = "-" & hover.Status
                    Case 1
                        hover.StatusColor = Color.Black
                        hover.Status = "+" & hover.Status
                    Case Else
                        hover.StatusColor = Color.Green
                        hover.Status = "+" & hover.Status
                End Select
                hover.SignState = ui_draw.enumProductionSignState.None
                productionInfo.Add(hover)
            End If

            If productionInfo.Count = 0 Then productionInfo = Nothing

        End If

    End Sub
    ''' <summary>
    ''' To construct borderm docksm defences and turrets of a module
    ''' </summary>
    ''' <param name="dockMacro"></param>
    ''' <returns></returns>
    Private Function SetDockParts(ByRef dockMacro As xml_node) As Integer

        ' Summarises a dock area or pier as dock entries by ship size and stores them as
        ' "calculator.docks". It returns how many entries were made, or 0 for Nothing. Entries are
        ' kept in a SortedList keyed "0" for storage and "1" to "4" for small to extra large, so
        ' the stored order runs from storage up to the largest dock.
        If dockMacro Is Nothing Then Return Nothing
        Dim newCollection As New SortedList(Of String, xml_node)
        Dim nodeparams As xml_node
        Dim xnode As xml_node
        ''' Storage infrastructures
        Dim buildstorage As Integer = dockMacro("properties.storage.unit")
        ' A storage unit count becomes a dock_xs entry whose volume is the unit count. GetDockInfo
        ' and GetDefenceInfo leave it out of their text.
        If buildstorage > 0 Then
            ' is already referenced
            If newCollection.ContainsKey("dock_xs") = False Then
                xnode = New xml_node("dock")
                xnode("id") = "dock_xs"
                xnode("name") = "{1001,1707}"
                xnode("shortname") = "{1001,52}"
                xnode("volume") = 0
                xnode("amount") = 0
                xnode("index") = "0"
                newCollection.Add(xnode("index"), xnode)
            Else
                xnode = newCollection("dock_xs")
            End If
            xnode("volume") += buildstorage
            xnode("amount") += 1
        End If

        ' Each connection that references a macro is read from its own macro file. Only the first
        ' parsed macro of the first matching file is used.
        If dockMacro("connections") IsNot Nothing Then
            ' process for connection with a component
            For Each child As xml_node In dockMacro("connections").Nodes
                If child("macro.ref") IsNot Nothing Then
                    Dim component As String = child("macro.ref")
                    If component IsNot Nothing Then

                        Dim moduleslib As Collection = main.data_GetMacroFiles(component)
                        If moduleslib IsNot Nothing Then

                            Dim ruleModule As New xml_rules("macro")
                            ruleModule.Collector = New String() {"connections"}

                            Dim module_parse As xml_node

                            ' Reads the file directly each time, so this step costs file access
                            ' per connection during loading.
                            module_parse = module_xml.parse_xml_data(data_GetData(moduleslib(1), True), ruleModule, Nothing)(1)

                            If module_parse("properties.docksize.tags") IsNot Nothing Then
                                Dim DocksizeTags() As String = module_parse("properties.docksize.tags").Split(" ")
                                Dim DockCapacity As Integer = module_parse("properties.dock.capacity")
                                Dim DockExternal As Boolean = module_parse("properties.dock.external")
                                For Each tag As String In DocksizeTags
                                    Dim tagName As String
                                    ' Only the four known dock size tags count. Any other tag is
                                    ' ignored, and one connection can add to several sizes if it
                                    ' lists several tags.
                                    Select Case tag
                                        Case "dock_s"
                                            tagName = "1"
                                        Case "dock_m"
                                            tagName = "2"
                                        Case "dock_l"
                                            tagName = "3"
                                        Case "dock_xl"
                                            tagName = "4"
                                        Case Else
                                            Continue For
                                    End Select

                                    ' is required to reference the docksize
                                    If newCollection.ContainsKey(tagName) = False Then
                                        ' Names and short names are translation ids that
                                        ' GetDockInfo translates when building its text.
                                        nodeparams = New xml_node("dock")
                                        nodeparams("id") = tag
                                        nodeparams("index") = tagName
                                        Select Case tag
                                            Case "dock_s"
                                                nodeparams("name") = "{1001,7953}"
                                                nodeparams("shortname") = "{1001,51}"
                                            Case "dock_m"
                                                nodeparams("name") = "{1001,7952}"
                                                nodeparams("shortname") = "{1001,50}"
                                            Case "dock_l"
                                                nodeparams("name") = "{1001,7951}"
                                                nodeparams("shortname") = "{1001,49}"
                                            Case "dock_xl"
                                                nodeparams("name") = "{1001,7950}"
                                                nodeparams("shortname") = "{1001,48}"
                                        End Select

                                        nodeparams("volume") = 0  ' sum of docksize by categories 
                                        nodeparams("amount") = 0    ' number of docks connections (multiplied by the capacity)
                                        newCollection.Add(tagName, nodeparams)
                                    Else
                                        nodeparams = newCollection(tagName)
                                    End If
                                    ' A large or extra-large dock without a stated capacity counts
                                    ' as one berth. Smaller sizes with capacity 0 add nothing to
                                    ' volume.
                                    If (tag = "dock_l" Or tag = "dock_xl") And DockCapacity = 0 Then DockCapacity = 1 ' xl and l dock always allow one
                                    nodeparams("volume") += DockCapacity

                                    ' update units counter
                                    If module_parse("name").Contains("storage") = False Then
                                        ' Volume sums berths, while amount counts connections.
                                        ' Macros whose name contains "storage" add volume but not
                                        ' to the count.
                                        nodeparams("amount") += 1
                                    End If

                                Next
                            End If
                        End If
                    End If
                End If
            Next
        End If
        ' Rekeyed by dock id, such as dock_m, for lookups by id; the SortedList order is kept.
        Dim sub_nodeparams As New xml_node("docks")
        For Each dock As KeyValuePair(Of String, xml_node) In newCollection
            sub_nodeparams.Nodes.Add(dock.Value, dock.Value("id"))
        Next

        If dockMacro("calculator") Is Nothing Then dockMacro.Nodes.Add(New xml_node("calculator"))
        ' Added with the key "docks". A second run on the same module replaces the earlier node.
        dockMacro("calculator").RemoveSubNodes("docks")
        dockMacro("calculator").Nodes.add(sub_nodeparams, "docks")

        Return sub_nodeparams.Nodes.Count

    End Function
    ''' <summary>
    ''' Returns a sorted copy of the stored dock entries, or Nothing when SetDockParts never ran on
    ''' this module.
    ''' </summary>
    Public Function GetDockParts(dockMacro As xml_node, Optional sort As ui_draw.uiSortMethods = ui_draw.uiSortMethods.None) As Collection

        If dockMacro Is Nothing Then Return Nothing
        If dockMacro("calculator.docks") Is Nothing Then Return Nothing
        Dim xnode As xml_node = dockMacro("calculator.docks").Clone
        Dim col As Collection = xnode.Nodes
        SortBalance(col, sort)
        xnode.Nodes = col
        Return xnode.Nodes

    End Function
    ''' <summary>
    ''' Builds a short text like "2×" plus a translated size for each dock size, comma separated.
    ''' Each volume is multiplied by amount, which is raised to at least 1. A ready parts list can
    ''' be passed as source; otherwise the entries come from the module named dockMacro.
    ''' </summary>
    Public Function GetDockInfo(dockMacro As String, Optional source As Collection = Nothing, Optional amount As Integer = 1) As String

        If amount <= 0 Then amount = 1
        If dockMacro Is Nothing And source Is Nothing Then Return module_translate.Languages.GetText("{1001,39}") ' noen

        Dim macrofile As Collection = Nothing
        If source IsNot Nothing Then
            macrofile = source
        Else
            ' An unknown macro name falls through to the "nothing" text below instead of failing.
            If Buildmodules.Contains(dockMacro) Then
                macrofile = GetDockParts(Buildmodules(dockMacro), ui_draw.uiSortMethods.None)
            End If
        End If

        If macrofile Is Nothing OrElse macrofile.Count = 0 Then Return module_translate.Languages.GetText("{1001,39}") ' aucun


        Dim infos As String = ""
        If macrofile IsNot Nothing Then
            For Each xml_macro As xml_node In macrofile
                ' The storage entry is not a dock and is never listed.
                If xml_macro("id") = "dock_xs" Then Continue For ' not print extra storage
                If infos.Length Then
                    infos &= ", "
                End If
                ' For example, a volume of 2 with amount 3 prints "6×" followed by the translated
                ' short name.
                infos &= xml_macro("volume") * amount & "×" & module_translate.Languages.GetText(xml_macro("shortname"))
            Next
        End If
        If infos.Length = 0 Then
            infos = module_translate.Languages.GetText("{1001,39}") ' aucun
        End If
        Return infos

    End Function
    ''' <summary>
    ''' Determine the number of singles units defence and trupplied in macro module as collection 
    ''' and groupe it by capacity
    ''' </summary>
    ''' <param name="defenceMacro"></param>
    ''' <returns></returns>
    Public Function SetDefenceParts(ByRef defenceMacro As xml_node) As Integer

        ' Counts a module's shield and turret slots by kind and size from its component file, plus
        ' a storage entry, and stores them as "calculator.defences". It returns the entry count; 0
        ' for Nothing, which set_Module uses to drop defence modules without parts from the build
        ' balance.
        If defenceMacro Is Nothing Then Return Nothing

        ' Keys are "0" for storage, "a" plus a size digit for shields, and "b" plus a size digit
        ' for turrets. The sorted order is therefore storage, then shields from small up, then
        ' turrets.
        Dim newCollection As New SortedList(Of String, xml_node)

        Dim xnode As xml_node
        Dim sub_nodeparams As xml_node

        ' create cargo group for storages infrastructures
        Dim buildstorage As Integer = defenceMacro("properties.storage.unit")
        If buildstorage > 0 Then
            ' is already referenced
            If newCollection.ContainsKey("dock_xs") = False Then
                xnode = New xml_node("dock")
                xnode("id") = "dock_xs"
                xnode("name") = "{1001,1707}"
                xnode("shortname") = "{1001,52}"
                xnode("volume") = 0
                xnode("amount") = 0
                xnode("index") = "0"
                newCollection.Add(xnode("index"), xnode)
            Else
                xnode = newCollection("dock_xs")
            End If
            xnode("volume") += buildstorage
            xnode("amount") += 1
        End If

        ' process for connection with a component
        If defenceMacro("component.ref") IsNot Nothing Then
            Dim component As String = defenceMacro("component.ref")


            If component IsNot Nothing Then

                Dim moduleslib As Collection = main.data_GetComponentFiles(component)
                If moduleslib IsNot Nothing Then

                    Dim rules As New xml_rules("component")
                    rules.Collector = New String() {"connections"}
                    rules.SkipNodes = New String() {".source", ".layers"}
                    ' Only the first component file is read, and its first parsed component
                    ' supplies the connections.
                    Dim component_parse As xml_node = module_xml.parse_xml_data(data_GetData(moduleslib(1), True), rules, Nothing)(1)

                    ' browse componenet to select shield
                    If component_parse("connections") IsNot Nothing Then
                        For Each child As xml_node In component_parse("connections").Nodes
                            Dim childtags As String = child("tags")
                            ' Only connections tagged shield or turret count. A connection tagged
                            ' both is treated as a shield, because that test comes first.
                            If childtags IsNot Nothing AndAlso (childtags.Contains("shield") = True Or childtags.Contains("turret") = True) Then

                                Dim targetTags As String = Nothing
                                Dim targetSize As String = Nothing
                                Dim targetSizeNumber As String = ""
                                Dim [namespace] As String = ""
                                Dim targetNameSpace As String = ""
                                Dim targetVolume As String = ""

                                ' The kind sets the key letter and the short name id. The size
                                ' tests below add the digit, the size word and the full name id.
                                If childtags.Contains("shield") Then
                                    targetTags = "shield"
                                    targetSizeNumber = "a"
                                    [namespace] = "{1001,2}"
                                ElseIf childtags.Contains("turret") Then
                                    targetTags = "turret"
                                    targetSizeNumber = "b"
                                    [namespace] = "{1001,1319}"
                                End If
                                ' The size tests are separate Ifs, so a tag string holding several
                                ' size words appends several digits, and the last size found sets
                                ' the name.
                                If childtags.Contains("small") Then
                                    targetSize = "small"
                                    targetVolume = "{1001,51}"
                                    targetSizeNumber &= "1"

                                    If targetTags = "shield" Then targetNameSpace = "{1001,8083}"
                                    If targetTags = "turret" Then targetNameSpace = "{1001,8079}"
                                End If
                                If childtags.Contains("medium") Then
                                    targetSize = "medium"
                                    targetVolume = "{1001,50}"
                                    targetSizeNumber &= "2"
                                    If targetTags = "shield" Then targetNameSpace = "{1001,8084}"
                                    If targetTags = "turret" Then targetNameSpace = "{1001,8080}"
                                End If
                                If childtags.Contains("large") Then
                                    targetSize = "large"
                                    targetVolume = "{1001,49}"
                                    targetSizeNumber &= "3"
                                    If targetTags = "shield" Then targetNameSpace = "{1001,8085}"
                                    If targetTags = "turret" Then targetNameSpace = "{1001,8081}"
                                End If
                                If childtags.Contains("extralarge") Then
                                    targetSize = "extralarge"
                                    targetVolume = "{1001,48}"
                                    targetSizeNumber &= "4"
                                    If targetTags = "shield" Then targetNameSpace = "{1001,8082}"
                                    If targetTags = "turret" Then targetNameSpace = "{1001,8076}"
                                End If


                                ' A connection without a recognised size word is not counted.
                                If targetTags IsNot Nothing And targetSize IsNot Nothing Then

                                    ' One entry per kind and size. Its "volume" holds the size's
                                    ' translation id rather than a number, and "amount" counts the
                                    ' slots.
                                    If newCollection.ContainsKey(targetSizeNumber) = False Then
                                        sub_nodeparams = New xml_node("defence")
                                        sub_nodeparams("id") = targetTags
                                        sub_nodeparams("tags") = targetSize
                                        sub_nodeparams("index") = targetSizeNumber
                                        sub_nodeparams("name") = targetNameSpace
                                        sub_nodeparams("shortname") = [namespace]
                                        sub_nodeparams("amount") = 0
                                        sub_nodeparams("volume") = targetVolume

                                        newCollection.Add(targetSizeNumber, sub_nodeparams)
                                    Else
                                        sub_nodeparams = newCollection(targetSizeNumber)
                                    End If
                                    sub_nodeparams("amount") += 1

                                End If

                            End If
                        Next

                    End If

                End If

            End If
        End If

        Dim productsnode As New xml_node("defences")
        For Each item As KeyValuePair(Of String, xml_node) In newCollection
            ' Entries are rekeyed by kind plus size id so one lookup covers one size. Storage
            ' keeps the plain dock_xs key.
            Dim itemID As String = item.Value("id") & " " & item.Value("volume")
            ' arrange dock storage area
            If item.Value("id") = "dock_xs" Then itemID = "dock_xs"
            productsnode.Nodes.Add(item.Value, itemID)

        Next

        If defenceMacro("calculator") Is Nothing Then defenceMacro.Nodes.Add(New xml_node("calculator"))
        ' Added with the key "defences". A second run on the same module replaces the earlier node.
        defenceMacro("calculator").RemoveSubNodes("defences")
        defenceMacro("calculator").Nodes.add(productsnode, "defences")


        ' A module with no storage and no shield or turret slots returns 0.
        Return productsnode.Nodes.Count

    End Function
    ''' <summary>
    ''' Returns a sorted copy of the stored defence entries, or Nothing when SetDefenceParts never
    ''' ran on this module.
    ''' </summary>
    Public Function GetDefenceParts(defenceMacro As xml_node, Optional sort As ui_draw.uiSortMethods = ui_draw.uiSortMethods.None) As Collection

        If defenceMacro Is Nothing Then Return Nothing
        If defenceMacro("calculator.defences") Is Nothing Then Return Nothing
        Dim xnode As xml_node = defenceMacro("calculator.defences").Clone
        Dim col As Collection = xnode.Nodes
        SortBalance(col, sort)
        xnode.Nodes = col
        Return xnode.Nodes

    End Function
    ''' <summary>
    ''' Builds text such as "4×" plus a shield label and "6×" plus a turret label. Counts are summed
    ''' across sizes for each short name and multiplied by amount, which is at least 1. Parts come
    ''' from source, from Buildmodules, or from any macro GetMacro can resolve.
    ''' </summary>
    Public Function GetDefenceInfo(defenceMacro As String, Optional source As Collection = Nothing, Optional amount As Integer = 1) As String


        If amount <= 0 Then amount = 1
        If defenceMacro Is Nothing And source Is Nothing Then Return module_translate.Languages.GetText("{1001,39}") ' aucun

        Dim macrofile As Collection = Nothing
        If source IsNot Nothing Then
            macrofile = source
        Else
            If Buildmodules.Contains(defenceMacro) Then
                macrofile = GetDefenceParts(Buildmodules(defenceMacro), ui_draw.uiSortMethods.None)
            Else
                ' Falls back to the general macro list, so non-buildable macros with defence parts
                ' can still be described.
                Dim macroFile2 As xml_node = main.GetMacro(defenceMacro)
                If macroFile2 Is Nothing Then Return module_translate.Languages.GetText("{1001,39}") ' aucun
                macrofile = GetDefenceParts(macroFile2, ui_draw.uiSortMethods.None)

            End If
        End If

        If macrofile Is Nothing OrElse macrofile.Count = 0 Then Return module_translate.Languages.GetText("{1001,39}") ' aucun

        ' grouping defence unit
        Dim defenceUnits As New Collection
        Dim enumParts As String = ""

        ' Sizes are merged by short name, so small and large turrets appear as one total.
        For Each sub_nodeparams As xml_node In macrofile
            If sub_nodeparams("id") = "dock_xs" Then Continue For ' not print extra storage
            Dim shortname As String = sub_nodeparams("shortname")
            If defenceUnits.Contains(shortname) = False Then
                defenceUnits.Add(New xml_node("defence"), shortname)
                defenceUnits(shortname)("shortname") = sub_nodeparams("shortname")
            End If
            If sub_nodeparams("id") = "dock_xs" Then
                defenceUnits(shortname)("amount") += sub_nodeparams("volume") ' storages
            Else
                defenceUnits(shortname)("amount") += sub_nodeparams("amount")
            End If
        Next

        For Each sub_nodeparams As xml_node In defenceUnits

            If enumParts.Length Then
                enumParts &= ", "
            End If
            ' For example, turrets of 2 small and 4 medium with amount 2 print "12×" followed by
            ' the translated turret label.
            enumParts &= sub_nodeparams("amount") * amount & "×" & module_translate.Languages.GetText(sub_nodeparams("shortname"))
        Next


        If enumParts.Length = 0 Then enumParts = module_translate.Languages.GetText("{1001,39}") ' aucun

        Return enumParts


    End Function
    ''' <summary>
    ''' Returns the largest radar range, never below the starting value. With a component list, only
    ''' radar components that are enabled count, unless withDisabled is set, and radarMacro is
    ''' ignored. Without a list, radarMacro's own range is used.
    ''' </summary>
    Public Function GetStationRadarInfo(radarMacro As String, components As Collection, Optional withDisabled As Boolean = False) As Integer

        Dim value As Integer = 40000 ' min
        If components IsNot Nothing Then
            For Each component As xml_node In components
                If component("class") = "radar" Then
                    If Not component("enabled") AndAlso Not withDisabled Then Continue For
                    Dim macroRadar As xml_node = GetMacro(component("macro"))
                    If macroRadar Is Nothing Then Continue For
                    Dim temp As Integer = macroRadar("properties.radar.range")
                    If temp > value Then value = temp
                End If
            Next
        ElseIf radarMacro IsNot Nothing Then
            ' Used when no component list is given, for example for a single module shown before
            ' it is placed.
            Dim macroRadar As xml_node = GetMacro(radarMacro)
            If macroRadar IsNot Nothing Then
                Dim temp As Integer = macroRadar("properties.radar.range")
                If temp > value Then value = temp
            End If
        End If
        Return value

    End Function

    ''' <summary>
    ''' Describes which ship sizes a build or equipment module serves. It joins a caption id with
    ''' one size id per recognised class, then translates the whole string in one GetText call.
    ''' Builder classes take precedence over equip classes.
    ''' </summary>
    Public Function GetBuildmoduleInfo(buildmoduleMacro As String) As String

        If buildmoduleMacro Is Nothing Then Return module_translate.Languages.GetText("{1001,39}") ' aucun
        If Buildmodules.Contains(buildmoduleMacro) = False Then Return module_translate.Languages.GetText("{1001,39}") ' aucun

        Dim buildmodule As xml_node = Buildmodules(buildmoduleMacro)
        Dim buildclass As String = Nothing
        If buildmodule("properties.builder.classes") IsNot Nothing Then
            buildclass = buildmodule("properties.builder.classes")
        ElseIf buildmodule("properties.equip.classes") IsNot Nothing Then
            buildclass = buildmodule("properties.equip.classes")
        End If
        ' The whole string, caption plus size ids, goes to a single GetText call, which is
        ' expected to translate every id in it.
        Dim infos As String = "{1001,6}:"
        If buildclass IsNot Nothing Then
            For Each shipsize As String In buildclass.Split(" "c)
                Select Case shipsize
                    Case "ship_s"
                        infos &= " {1001,51}" ' petit
                    Case "ship_m"
                        infos &= " {1001,50}" ' moyen
                    Case "ship_l"
                        infos &= " {1001,49}" ' grand
                    Case "ship_xl"
                        infos &= " {1001,48}" ' xlarge
                End Select
            Next
        End If

        Return module_translate.Languages.GetText(infos)

    End Function

    ''' <summary>
    ''' Return the iterative station module needed for habitation capacity by race  
    ''' </summary>
    ''' <param name="race"></param>
    ''' <returns></returns>
    Public Function GetHabitations(race As String) As Collection

        ' Returns a list of {macro id, capacity} pairs for one race, sorted by ascending capacity,
        ' or Nothing when the race has no habitation modules. Only one module per capacity is
        ' kept: the first one loaded.
        If BuildGroups Is Nothing OrElse BuildGroups.Contains("habitations") = False Then Return Nothing
        If Not BuildGroups("habitations").Contains(race) Then Return Nothing

        Dim habitations As Collection = BuildGroups("habitations")(race)

        ' make collection with key = capacité pour arrangement
        Dim list As New SortedList(Of Integer, Object())
        ' Deduplication must come first, because SortedList.Add throws on a repeated capacity key.
        habitations = NormalizeExpendingCollection(habitations, "capacity")

        For Each ware As xml_node In habitations
            Dim id As String = ware("id")
            Dim capacity As Integer = ware("capacity")
            ' Each item is an Object array: element 0 is the macro id and element 1 the capacity.
            list.Add(capacity, New Object() {id, capacity})
        Next

        If list.Count = 0 Then Return Nothing

        Dim temp As New Collection
        For Each lst In list
            temp.Add(lst.Value)
        Next

        Return temp

    End Function


    ''' <summary>
    ''' Return the iterative station module needed for storage capacity by race for a transports types 
    ''' </summary>
    ''' <param name="race"></param>
    ''' <param name="transport"></param>
    ''' <returns></returns>
    Public Function GetStorages(race As String, transport As String) As Collection

        ' Same result shape as GetHabitations for one race and one exact cargo tags string. It
        ' returns Nothing when either key is missing or no storage remains.
        If BuildGroups Is Nothing OrElse BuildGroups.Contains("storages") = False Then Return Nothing
        If Not BuildGroups("storages").Contains(race) Then Return Nothing
        Dim storages As Collection = BuildGroups("storages")(race)
        If Not storages.Contains(transport) Then Return Nothing
        storages = storages(transport)

        ' As with habitations, the first module loaded for a capacity wins, and the SortedList
        ' then orders by capacity.
        storages = NormalizeExpendingCollection(storages, "capacity")

        Dim list As New SortedList(Of Integer, Object())
        For Each ware As xml_node In storages
            Dim id As String = ware("id")
            Dim capacity As Integer = ware("capacity")
            list.Add(capacity, New Object() {id, capacity})
        Next
        If list.Count = 0 Then Return Nothing

        Dim temp As New Collection
        For Each lst In list
            temp.Add(lst.Value)
        Next
        Return temp

    End Function


    ''' <summary>
    ''' Return not doubled wares by ware_id
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="param"></param>
    ''' <returns></returns>
    Private Function NormalizeExpendingCollection(source As Collection, param As String) As Collection


        ' Keeps the first node for each distinct value of the named attribute, in the original
        ' order. Nodes without that attribute are dropped.
        If source Is Nothing Or param Is Nothing Then Return source

        Dim newsource As New Collection
        For Each ware As xml_node In source
            Dim id As String = ware(param)
            ' The attribute value, as a string, is the Collection key, so "5000" seen twice keeps
            ' only the first node.
            If id IsNot Nothing AndAlso Not newsource.Contains(id) Then
                newsource.Add(ware, id)
            End If
        Next

        Return newsource

    End Function

End Module
