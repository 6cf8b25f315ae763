' Builds the catalogue of station modules from game macro files and answers production, dock,
' defence, storage and habitation queries from it. load_Modules picks macro files by path and
' hands each one to load_Station_Module, either in turn or on a pool of tasks. That routine
' attaches a "buildcost" node and "calculator" summaries made by SetDockParts, SetDefenceParts and
' SetBuildBalance. It then files each section into Buildmodules or Macros and records habitation
' and storage entries in BuildGroups. The Get functions later read those summaries and the ware
' tables, either to sort copies for display or to compute per-hour balances and effect
' multipliers. Adds to Buildmodules, BuildGroups and Macros happen inside SyncLock on mSyncLock,
' and functions that read Buildmodules expect load_Modules to have run.
Imports System.IO

Module module_modules

    ''' <summary>
    ''' Module sections keyed by their macro name, filled by load_Station_Module only for sections
    ''' whose ware carries a "tags" value. Collection.Add rejects a repeated key, so two parsed
    ''' sections with the same name would raise an error during loading.
    ''' </summary>
    Public Buildmodules As Collection
    ''' <summary>
    ''' Grouping tables built during loading. "habitations" maps race to a list of habitation nodes.
    ''' "storages" maps race to cargo-tag string to a list of storage nodes. "storages_group" holds
    ''' each storage race once, keyed by itself. GetHabitations and GetStorages read these tables.
    ''' </summary>
    Public BuildGroups As Collection

    Public BuildmoduleSettingsFile As FileInfo = Nothing

    ''' <summary>
    ''' Shared lock object for every parse task started by load_Modules; each block that touches
    ''' shared collections, ware nodes or extension counters takes it.
    ''' </summary>
    Private mSyncLock As New Object

    '--- tool: find modules
    '    set threadsMax to 1 for non-parallel processing
    Public Function load_Modules(ByVal threadsMax As Integer) As Boolean

        ' Resets the shared collections, gathers the module macro files and parses each one
        ' through load_Station_Module with one set of parse rules and one statistics node. When
        ' threadsMax is above 1, at most threadsMax load tasks are alive at once and the method
        ' waits for all of them before it returns. Its only return statement gives True.
        Dim TimeStopWatch As New Stopwatch()
        TimeStopWatch.Start()

        '--- init global buildmodules collection
        If Buildmodules Is Nothing Then Buildmodules = New Collection
        ' Clearing instead of appending lets a second call rebuild the catalogue; keeping old
        ' entries would make Collection.Add fail on the repeated macro-name keys.
        Buildmodules.Clear()

        '--- init temporary buildsets collection
        If BuildGroups Is Nothing Then BuildGroups = New Collection
        ' BuildGroups is emptied for the same reason, so habitation and storage lists do not grow
        ' with each reload.
        BuildGroups.Clear()

        '--- get macro files that are modules
        Dim buildModuleFiles As Collection = get_modules_macro()
        ' The task count never exceeds the file count. For example, 3 files with threadsMax 8 run
        ' 3 tasks. With no files threadsMax becomes 0, the sequential branch runs and it loops
        ' over nothing.
        If buildModuleFiles.Count < threadsMax Then threadsMax = buildModuleFiles.Count

        Dim Tasks As New List(Of Task)
        Dim FileCount As Integer = 0

        '--- set parsing rules
        '    do not use split directive to keep data consistent for modification & saving!
        Dim rules As New xml_rules("macro")
        With rules
            .SkipNodes = {"properties.explosiondamage"}
            .Collector = {"properties.production", "properties.build.sets", "connections", "properties.production.queue"}
        End With

        ' Per-class counters filled by load_Station_Module under the lock: one child per module
        ' class, keyed by that class, holding "counter" and "hidden".
        Dim stat As New xml_node("statistics")

        Dim file As data_File


        '--- parse the files
        '    using multi-threading
        If threadsMax > 1 Then

            ' These first tasks have empty bodies and finish at once. Their only job is to give
            ' the first WaitAny calls something to return, so each pass of the loop below swaps
            ' one finished task for one file load and keeps at most threadsMax tasks in the list.
            For ThreadCount As Integer = 1 To threadsMax
                Dim thread As New Task(Sub(ByVal [params] As Object)

                                       End Sub, New Integer() {ThreadCount})
                thread.Start()
                Tasks.Add(thread)
            Next

            Dim CallBack As Task
            Dim index As Integer

            ' The loop runs once per file. FileCount is raised before the item is read, which fits
            ' the 1-based Collection. With 2 files, pass one loads item 1, pass two loads item 2
            ' and the loop ends.
            Do Until FileCount >= buildModuleFiles.Count

                ' Wait for any thread to be finished and get the index of the finished task so that our task list has always threadsMax elements to parse
                index = Task.WaitAny(Tasks.ToArray())

                ' Don't forget to dispose this task when finished
                Tasks(index).Dispose()

                ' Remove the task from the list of ongoing task
                Tasks.Remove(Tasks(index))

                ' increment our loaded file counter so that we know when to stop
                FileCount += 1

                ' The fraction is shown as a percentage. For example, 5 of 20 files gives 0.25,
                ' which formats as "25%".
                Form_SplashNew.SetSplashStatus("Loading station modules " & Format(FileCount / buildModuleFiles.Count, "##0%"))

                ' get File to load
                file = CType(buildModuleFiles.Item(FileCount), data_File)

                ' load the file using lambda to be able to use with only one parameter the dedicated load_Station_Module function
                CallBack = New Task(Sub(ByVal [parameters] As Object)
                                        ' The file reaches the task through its state array rather
                                        ' than through the shared variable file, which the next
                                        ' loop pass overwrites. Each task therefore parses the
                                        ' file that was current when it was created. rules and
                                        ' stat are shared by all tasks.
                                        load_Station_Module([parameters](0), rules, stat)
                                    End Sub, New data_File() {file})

                ' Start it
                CallBack.Start()

                ' add it to the tasks
                Tasks.Add(CallBack)

            Loop

            ' Make sure we are holding here that all reading files operations are finished
            If Tasks.Count > 0 Then

                ' wait for all tasks to be finished
                Task.WaitAll(Tasks.ToArray())

                ' Clean
                For Each curTask As Task In Tasks
                    ' After WaitAll, the tasks still in the list are the last loads; each is
                    ' disposed and the list is cleared.
                    curTask.Dispose()
                Next

                ' Clear List
                Tasks.Clear()

            End If

            ' Not multi threading
        Else

            '--- for each macro file
            For Each file In buildModuleFiles
                ' Single-threaded path: the same per-file routine and the same rules and stat
                ' nodes, run in file order.
                load_Station_Module(file, rules, stat)
            Next

        End If

        TimeStopWatch.Stop()

        '--- over statistics
        If Not stat Is Nothing Then
            For Each statNode As xml_node In stat.Nodes
            Next
        End If

        Return True

    End Function

    ''' <summary>
    ''' Scans data_Files and keeps those whose path holds "macro" and also one of the module folder
    ''' prefixes below. The prefixes use backslash separators, so only paths written that way match.
    ''' The result is an unkeyed Collection in data_Files order.
    ''' </summary>
    Private Function get_modules_macro() As Collection
        Dim buildModuleFiles As New Collection
        For Each file As data_File In data_Files
            If Not file.Path.Contains("macro") Then Continue For
            If file.Path.Contains("assets\structures\production\macros\prod_") Then buildModuleFiles.Add(file)
            If file.Path.Contains("assets\structures\processingmodule\macros\proc_") Then buildModuleFiles.Add(file)
            If file.Path.Contains("assets\structures\buildmodule\macros\buildmodule_") Then buildModuleFiles.Add(file)
            If file.Path.Contains("assets\structures\habitat\macros\hab_") Then buildModuleFiles.Add(file)
            If file.Path.Contains("assets\structures\landmarks\macros\landmarks_arg_antigone") Then buildModuleFiles.Add(file)
            If file.Path.Contains("assets\structures\welfare\macros\welfare_") Then buildModuleFiles.Add(file)
            If file.Path.Contains("assets\structures\storage\macros\storage_") Then buildModuleFiles.Add(file)
            If file.Path.Contains("assets\structures\dock\macros\dockarea_") Then buildModuleFiles.Add(file)
            If file.Path.Contains("assets\structures\dock\macros\pier_") Then buildModuleFiles.Add(file)
            If file.Path.Contains("assets\structures\defence\macros\defence_") Then buildModuleFiles.Add(file)
            If file.Path.Contains("assets\structures\radar\macros\radar_") Then buildModuleFiles.Add(file)
        Next
        Return buildModuleFiles
    End Function

    '--- set module costs, foreach ware add factory attribute, set default method
    Public Sub set_Module(ByRef buildmodule As xml_node)

        ' set_Module works only on modules that have a ware entry under their name and a
        ' "properties.build.sets" node; anything else leaves the module untouched.
        If buildmodule Is Nothing Then Exit Sub
        If module_ware.GetWareByRef(CStr(buildmodule.Data("name"))) Is Nothing Then Exit Sub
        If buildmodule.Data("properties.build.sets") Is Nothing Then Exit Sub

        '--- set modules that can not be build by player
        Dim moduleOnly As Boolean = False
        ' moduleOnly turns on when any build set refers to "factory" or "headquarters_player".
        ' Only then is a build balance stored at the end.
        For Each bmodule As xml_node In buildmodule.Data("properties.build.sets").Nodes
            If bmodule.Data("ref") = "factory" Or bmodule.Data("ref") = "headquarters_player" Then
                moduleOnly = True
                Exit For
            End If
        Next

        Select Case buildmodule.Data("class")

            '--- defence modules
            Case "defencemodule"
                ' For defence modules the build balance is dropped when SetDefenceParts produced
                ' no entries; its return value is the number of dock_xs and defence entries it
                ' stored.
                If SetDefenceParts(buildmodule) = 0 Then moduleOnly = False

            '--- dock modules
            Case "dockarea", "pier"
                ' Dock areas and piers get only a dock summary here, while load_Station_Module
                ' gives them both a dock and a defence summary.
                SetDockParts(buildmodule)

            '--- all other modules
            Case Else
                ' Every other class gets a defence summary, which also records the extra dock_xs
                ' storage entry if the macro has a storage unit.
                SetDefenceParts(buildmodule)

        End Select

        '--- set production check
        If moduleOnly Then SetBuildBalance(buildmodule)

    End Sub

    ''' <summary>
    ''' Reads one macro file, parses its sections with the shared rules and enriches each section
    ''' with build cost, class-specific summaries and ware cross-references. It then files the
    ''' section into Buildmodules, BuildGroups or Macros. Parsing and most enrichment run outside
    ''' the lock; shared collections are touched inside it.
    ''' </summary>
    Private Sub load_Station_Module(ByVal file As data_File, ByVal fileRules As xml_rules, Optional ByVal stat As xml_node = Nothing)

        If file Is Nothing Or fileRules Is Nothing Then Return

        '--- load module data
        Dim fileData As String = Nothing

        Dim patchId As String = Nothing

        ' Reading the file and scanning Extensions happen under the lock, so one task does them at
        ' a time. The heavier parse below runs outside the lock, which is where parallel tasks
        ' overlap.
        SyncLock mSyncLock

            fileData = data_GetData(file)
            ' Leaving the Sub from inside SyncLock still releases the lock, so a file with no data
            ' does not block the other tasks.
            If fileData Is Nothing Then Exit Sub

            If file.Storage.Contains("\extensions\") AndAlso Not Extensions Is Nothing Then
                For Each extensionItem As ext.Extension In Extensions
                    ' The loop does not stop at the first match, so when several extension folders
                    ' occur in the storage path, the last matching extension's Id is kept.
                    If file.Storage.Contains(extensionItem.Folder) Then patchId = extensionItem.Id
                Next
            End If

        End SyncLock

        '--- parse module macro(s)
        For Each fileSection As xml_node In parse_xml_data(fileData, fileRules, Nothing)

            '--- exceptions
            If fileSection.Data("class") = "connectionmodule" Then Continue For

            '--- module ware
            Dim moduleName As String = fileSection.Data("name")

            ' Update buildModule Data with Constructions ingredients.
            SyncLock mSyncLock

                '--- modify module properties
                update_module_products(fileSection)

            End SyncLock

            ' The section's ware is looked up only after update_module_products has run, which may
            ' already have changed the section's class to "production". A section without a ware
            ' entry is skipped whole and reaches neither Buildmodules nor Macros.
            Dim moduleWare As xml_node = module_ware.GetWareByRef(moduleName)
            If moduleWare Is Nothing Then Continue For

            '--- store extension id
            If Not patchId Is Nothing Then fileSection.Data("patch") = patchId

            '--- set module costs
            Dim buildCostNormalNode As xml_node = Nothing
            ' Build cost comes from the ware's "default" child. Its children hold entries with
            ' "ware" and "amount". Each becomes a "ware" node with a translated name and one
            ' price_ field per attribute of the cost ware's "price" node; for example, an
            ' attribute named min becomes price_min.
            If moduleWare.Nodes.Contains("default") Then buildCostNormalNode = CType(moduleWare.Nodes("default"), xml_node)
            If Not buildCostNormalNode Is Nothing Then
                Dim customCost As New xml_node("buildcost")
                For Each costNode As xml_node In buildCostNormalNode.Nodes
                    For Each buildCostNode As xml_node In costNode.Nodes
                        Dim buildCostId As String = buildCostNode.Data("ware")
                        Dim buildCostWare As xml_node = module_ware.GetWare(buildCostId)
                        Dim buildCostEntry As New xml_node("ware")
                        buildCostEntry.Data("id") = buildCostId
                        buildCostEntry.Data("name") = Languages.GetText(CStr(buildCostWare.Data("name")))
                        buildCostEntry.Data("amount") = buildCostNode.Data("amount")
                        SyncLock mSyncLock
                            For Each att As xml_attribute In buildCostWare.Data("price").Attributes
                                buildCostEntry.Data("price_" & att.Name) = att.Value
                            Next
                        End SyncLock
                        ' Cost entries are keyed by ware id, so a ware listed twice under the
                        ' default cost would make Add raise a duplicate-key error.
                        customCost.Nodes.Add(buildCostEntry, buildCostId)
                    Next
                Next
                ' The build time is copied from the default node itself, not from any of its
                ' children.
                customCost.Data("time") = buildCostNormalNode.Data("time")
                fileSection.Nodes.Add(customCost)
            End If

            '--- build options
            Dim noBuild As Boolean = False
            Dim noPlayerBuild As Boolean = False
            Dim moduleTags As String = CStr(moduleWare.Data("tags"))
            If Not moduleTags Is Nothing Then
                ' Any tags value at all sets noPlayerBuild, and only "noblueprint" or
                ' "noplayerblueprint" in it sets noBuild. So a ware with tags makes the section go
                ' to Buildmodules, and a ware without tags sends it to Macros.
                noPlayerBuild = True
                If moduleTags.Contains("noblueprint") Or moduleTags.Contains("noplayerblueprint") Then noBuild = True Else noBuild = False
            End If

            '--- sort by module type
            Select Case fileSection.Data("class")

                '--- item production modules
                Case "production"

                    '--- part name
                    SetDefenceParts(fileSection)

                    '--- wares for available factory modules
                    If Not fileSection.Data("properties.production.wares") Is Nothing Then
                        ' The space-separated ware list adds this module's name to each known
                        ' ware's "factories" string. For example, a first module gives "prod_a"
                        ' and a second gives "prod_a prod_b". The ware nodes are shared by every
                        ' task, hence the lock.
                        For Each ware_id As String In CType(fileSection.Data("properties.production.wares").Split(" "), String())
                            Dim wareXNode As xml_node = CType(Wares(ware_id), xml_node)
                            If wareXNode Is Nothing Then Continue For
                            SyncLock mSyncLock
                                If wareXNode.Data("factories") Is Nothing Then
                                    wareXNode.Data("factories") = fileSection.Data("name")
                                Else
                                    wareXNode.Data("factories") &= " " & fileSection.Data("name")
                                End If
                            End SyncLock
                        Next

                        '--- production options
                        Dim factories_production As Collection = fileSection.Data("properties.production").Nodes
                        ' Each production entry either carries ware and method itself, when it has
                        ' no children, or holds queue children that each carry their own. Both
                        ' shapes are handled the same way below.
                        If Not factories_production Is Nothing Then
                            For Each factory_production As xml_node In factories_production
                                If factory_production.Nodes.Count = 0 Then
                                    Dim prod_method As String = factory_production.Data("method")
                                    Dim prod_ware As String = factory_production.Data("ware")
                                    ' A missing method means "default". Further down, a method
                                    ' name the ware does not have also falls back to the ware's
                                    ' "default" child.
                                    If prod_method Is Nothing Then prod_method = "default"
                                    If Not prod_ware Is Nothing Then
                                        Dim ware As xml_node = module_ware.GetWare(prod_ware)
                                        Dim method As xml_node = Nothing
                                        If ware.Nodes.Contains(prod_method) Then
                                            method = ware.Nodes(prod_method)
                                        Else
                                            method = ware.Nodes("default")
                                        End If
                                        If Not method Is Nothing Then
                                            ' The module name is added once. Trim drops the
                                            ' leading space left when "factories" was empty. The
                                            ' presence test is a substring match on the whole
                                            ' string.
                                            If method.Data("factories") Is Nothing OrElse Not method.Data("factories").Contains(fileSection.Data("name")) Then method.Data("factories") = (method.Data("factories") & " " & fileSection.Data("name")).trim
                                        End If
                                    End If
                                Else
                                    ' Queue form: the same method lookup and factories update as
                                    ' above, run for every queue child.
                                    For Each factory_production_queue As xml_node In factory_production.Nodes
                                        Dim prod_method As String = factory_production_queue.Data("method")
                                        Dim prod_ware As String = factory_production_queue.Data("ware")
                                        If prod_method Is Nothing Then prod_method = "default"
                                        If Not prod_ware Is Nothing Then
                                            Dim ware As xml_node = module_ware.GetWare(prod_ware)
                                            Dim method As xml_node = Nothing
                                            If ware.Nodes.Contains(prod_method) Then
                                                method = ware.Nodes(prod_method)
                                            Else
                                                method = ware.Nodes("default")
                                            End If
                                            If Not method Is Nothing Then
                                                If method.Data("factories") Is Nothing OrElse Not method.Data("factories").Contains(fileSection.Data("name")) Then method.Data("factories") = (method.Data("factories") & " " & fileSection.Data("name")).trim
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If

                    '--- defence modules
                Case "defencemodule"

                    '--- set defences
                    SetDefenceParts(fileSection)

                    '--- dock modules
                Case "dockarea", "pier"

                    '--- set docks
                    SetDockParts(fileSection)

                    '--- set defences
                    SetDefenceParts(fileSection)

                    '--- habitation modules
                Case "habitation"
                    ' The habitation list for all races is created on first use under the lock, so
                    ' two tasks cannot both add the "habitations" key.
                    Dim habGroup As Collection
                    SyncLock mSyncLock
                        If Not BuildGroups.Contains("habitations") Then BuildGroups.Add(New Collection, "habitations")
                        habGroup = CType(BuildGroups("habitations"), Collection)
                    End SyncLock
                    Dim habRace As String = fileSection.Data("properties.workforce.race")
                    ' A missing capacity converts to 0. Such a section leaves this iteration at
                    ' the next check, which skips Buildmodules and Macros as well as the
                    ' habitation list.
                    Dim habCapacity As Integer = fileSection.Data("properties.workforce.capacity")
                    SetDefenceParts(fileSection)
                    If habCapacity = 0 Then Continue For
                    SyncLock mSyncLock
                        ' Habitations are grouped by workforce race. Entries inside a race are
                        ' unkeyed, so several modules of the same race and capacity can coexist
                        ' until GetHabitations removes repeats.
                        If Not habGroup.Contains(habRace) Then habGroup.Add(New Collection, habRace)
                        Dim habBuildGroup As Collection = CType(habGroup(habRace), Collection)
                        Dim habBuildModule As New xml_node("habitation")
                        habBuildModule.Data("id") = fileSection.Data("name")
                        habBuildModule.Data("race") = habRace
                        habBuildModule.Data("capacity") = habCapacity
                        habBuildGroup.Add(habBuildModule)
                    End SyncLock

                    '--- storage modules
                Case "storage"
                    Dim storageGroup As Collection
                    Dim storageGroupGroup As Collection
                    SyncLock mSyncLock
                        ' Both storage tables are created on first use under the lock: "storages"
                        ' for the nested lists and "storages_group" for the set of races seen.
                        If Not BuildGroups.Contains("storages") Then BuildGroups.Add(New Collection, "storages")
                        storageGroup = CType(BuildGroups("storages"), Collection)
                        If Not BuildGroups.Contains("storages_group") Then BuildGroups.Add(New Collection, "storages_group")
                        storageGroupGroup = CType(BuildGroups("storages_group"), Collection)
                    End SyncLock
                    Dim storageRace As String = CStr(fileSection.Data("properties.identification.makerrace"))
                    Dim storageCapacity As Integer = fileSection.Data("properties.cargo.max")
                    Dim storageTransport As String = CStr(fileSection.Data("properties.cargo.tags"))
                    SetDefenceParts(fileSection)
                    ' Sections with zero or missing cargo capacity, or without cargo tags, leave
                    ' the loop here and are not registered anywhere. A section with no maker race
                    ' is filed under "other".
                    If storageCapacity = 0 Or storageTransport Is Nothing Then Continue For
                    If storageRace Is Nothing Then storageRace = "other"

                    SyncLock mSyncLock
                        If Not storageGroup.Contains(storageRace) Then storageGroup.Add(New Collection, storageRace)
                        If Not storageGroupGroup.Contains(storageRace) Then storageGroupGroup.Add(storageRace, storageRace)

                        Dim storageEntryGroup As Collection = CType(storageGroup.Item(storageRace), Collection)
                        ' The second level is keyed by the whole cargo tags string as written, not
                        ' by single tags. GetStorages must receive the same string to find the
                        ' list.
                        If Not storageEntryGroup.Contains(storageTransport) Then storageEntryGroup.Add(New Collection, storageTransport)
                        Dim storageEntry As Collection = CType(storageEntryGroup.Item(storageTransport), Collection)
                        Dim storageBuildModule As New xml_node("storage")
                        storageBuildModule.Data("id") = fileSection.Data("name")
                        storageBuildModule.Data("race") = storageRace
                        storageBuildModule.Data("capacity") = storageCapacity
                        storageBuildModule.Data("transport") = storageTransport
                        storageEntry.Add(storageBuildModule)
                    End SyncLock

                    '--- all other modules
                Case Else

                    '--- set defences
                    SetDefenceParts(fileSection)

            End Select

            '--- load into buildmodules
            If noPlayerBuild Or noBuild Then

                ' noBuild sections are still registered but marked hidden, and the statistics
                ' count them separately.
                If noBuild Then fileSection.Data("hidden") = True
                ' Every section that reaches Buildmodules gets a build balance, whatever its
                ' class.
                SetBuildBalance(fileSection)

                '--- store component if new
                GetComponentMilitary(CStr(fileSection.Data("component.ref")))

                SyncLock mSyncLock

                    ' Keyed by macro name so that GetDockInfo, GetDefenceInfo and
                    ' GetBuildmoduleInfo can fetch a module by name.
                    Buildmodules.Add(fileSection, moduleName)

                    '--- over statistics
                    If Not stat Is Nothing Then
                        Dim moduleClass As String = CStr(fileSection.Data("class"))
                        Dim statGroupNode As xml_node
                        ' The first section of a class creates its counter node with both counts
                        ' at 0; later sections of that class only increment them.
                        If Not stat.Nodes.Contains(moduleClass) Then
                            statGroupNode = New xml_node(moduleClass)
                            statGroupNode.Data("counter") = 0
                            statGroupNode.Data("hidden") = 0
                            stat.Nodes.Add(statGroupNode, moduleClass)
                        Else
                            statGroupNode = CType(stat.Nodes(moduleClass), xml_node)
                        End If
                        statGroupNode.Data("counter") += 1
                        If noBuild Then statGroupNode.Data("hidden") += 1

                    End If

                    '--- mark module as extension or patch
                    If file.PatchId <> "" AndAlso (noPlayerBuild And Not noBuild) AndAlso Extensions.Contains(file.PatchId) Then

                        ' Only player-buildable modules from a file with a PatchId that Extensions
                        ' knows raise that extension's "modules" count. The section's "patch" is
                        ' then set to the file's PatchId, replacing any patchId stored earlier.
                        Dim extensionData As xml_node = Extensions(file.PatchId).Data
                        extensionData.Data("modules") += 1

                        fileSection.Data("patch") = file.PatchId

                    End If

                    ' Continue For leaves the SyncLock, releasing it, and skips the Macros
                    ' registration below. This method therefore puts a section in at most one of
                    ' Buildmodules and Macros.
                    Continue For

                End SyncLock

            End If

            SyncLock mSyncLock
                ' Unlike Buildmodules, Macros keeps the first section registered under a name and
                ' ignores later ones silently.
                If Not Macros.Contains(moduleName) Then
                    Macros.Add(fileSection, moduleName)
                End If
            End SyncLock

        Next

    End Sub

    ''' <summary>
    ''' Turns a section into a production module when Defaults has an entry for its class whose
    ''' "properties.product" ware exists in Wares and has production data. The added "production"
    ''' node lists that ware, and its queue holds the ware, the production method when the ware's
    ''' production is one node, and the default amount if present.
    ''' </summary>
    Private Sub update_module_products(ByRef buildmodule As xml_node)

        If buildmodule Is Nothing Then Exit Sub
        If Defaults Is Nothing Then Exit Sub
        If Not Defaults.Contains(CStr(buildmodule.Data("class"))) Then Exit Sub

        ' Defaults is keyed by module class, so every section of one class gets the same default
        ' product.
        Dim default_module As xml_node = CType(Defaults(buildmodule.Data("class")), xml_node)

        ' Get Default Product
        If Not default_module.Data("properties.product") Is Nothing Then

            Dim default_product As xml_node = CType(default_module.Data("properties.product"), xml_node)

            ' Check Product Data
            If Not Wares.Contains(CStr(default_product.Data("ware"))) Then Exit Sub

            Dim default_product_data As xml_node = CType(Wares(default_product.Data("ware")), xml_node)

            ' Use Default production Data
            If Not default_product_data.Data("production") Is Nothing Then

                ' Create production container
                Dim Container As New xml_node("production")
                Container.Data("wares") = default_product.Data("ware")

                ' Create Queue
                Dim Queue As New xml_node("queue")
                Queue.Data("ware") = default_product.Data("ware")
                If TypeOf default_product_data.Data("production") Is xml_node Then
                    Queue.Data("method") = default_product_data.Data("production.method")
                ElseIf TypeOf default_product_data.Data("production") Is Collection Then
                    Stop
                End If

                ' Set Default Ammount
                If Not default_module.Data("properties.product.amount") Is Nothing Then
                    Queue.Data("amount") = default_module.Data("properties.product.amount")
                End If

                ' Add Queue
                Container.Nodes.Add(Queue)

                ' Add Container
                buildmodule.Data("properties").Nodes.Add(Container)
                ' The class is rewritten after the production node is added, so the Select in
                ' load_Station_Module then takes its "production" branch for this section.
                buildmodule.Data("class") = "production"

            End If

        End If

    End Sub

    ''' <summary>
    ''' Stores a "buildbalance" node under the module's "calculator" child. It sums the module
    ''' ware's primary production inputs per ware id as positive amount and credit, with debit 0 and
    ''' min, average and max prices copied from the ware. For example, two entries of one ware with
    ''' amounts 100 and 50 give amount 150 and credit 150. Modules without a ware entry are left
    ''' unchanged.
    ''' </summary>
    Private Sub SetBuildBalance(ByRef buildmodule As xml_node)

        Dim fileWareNode As xml_node = module_ware.GetWareByRef(CStr(buildmodule.Data("name")))
        If fileWareNode Is Nothing Then Exit Sub

        Dim buildBalance As Collection = New Collection
        Dim buildBalanceNode As xml_node
        If Not fileWareNode.Data("production.primary") Is Nothing Then
            For Each factory_product As xml_node In fileWareNode.Data("production.primary").Nodes
                Dim ware As xml_node = CType(Wares(factory_product.Data("ware")), xml_node)
                Dim amount As Long = CLng(factory_product.Data("amount"))
                ' Inputs are keyed by ware id, so repeated entries of one ware merge into a single
                ' node instead of being listed twice.
                If Not buildBalance.Contains(CStr(factory_product.Data("ware"))) Then buildBalance.Add(New xml_node("ware"), CStr(factory_product.Data("ware")))
                Dim product As Object = buildBalance.Item(factory_product.Data("ware"))
                If product("id") Is Nothing Then product("id") = factory_product.Data("ware")
                If product("name") Is Nothing Then product("name") = ware.Data("name")
                If product("amount") Is Nothing Then product("amount") = 0.0
                If product("price") Is Nothing Then product("price") = 0.0
                If product("price_min") Is Nothing Then product("price_min") = ware.Data("price.min")
                If product("price_average") Is Nothing Then product("price_average") = ware.Data("price.average")
                If product("price_max") Is Nothing Then product("price_max") = ware.Data("price.max")
                product("amount") += amount
                product("debit") = 0
                product("credit") += amount
            Next
        End If

        buildBalanceNode = New xml_node("buildbalance")
        ' The balance also takes the ware's production time, read from the same production data as
        ' the inputs.
        buildBalanceNode.Data("time") = fileWareNode.Data("production.time")
        buildBalanceNode.Nodes = buildBalance

        '--- store production costs
        If buildmodule("calculator") Is Nothing Then buildmodule.Nodes.Add(New xml_node("calculator"))
        buildmodule.Data("calculator").Nodes.Add(buildBalanceNode)

    End Sub

    ''' <summary>
    ''' Returns the stored build balance with its input list sorted. The sorting is applied to the
    ''' collection of the node returned by Clone, and that sorted collection is put back on the
    ''' clone before it is returned.
    ''' </summary>
    Public Function GetBuildBalance(ByVal moduleMacro As xml_node, ByVal sort As ui_draw.uiSortMethods) As xml_node

        If moduleMacro Is Nothing Then Return Nothing

        '--- get production costs
        Dim buildBalanceNode As xml_node = CType(moduleMacro.Data("calculator.buildbalance").Clone, xml_node)
        Dim buildBalanceCollection As Collection = buildBalanceNode.Nodes
        SortBalance(buildBalanceCollection, sort)
        buildBalanceNode.Nodes = buildBalanceCollection
        Return buildBalanceNode

    End Function

    ''' <summary>
    ''' Gives the fraction of a module's full hull that a station connection currently has, rounded
    ''' to 6 decimals; for example, hull 7500 of a macro maximum of 10000 gives 0.75. It returns 1
    ''' when the connection is missing, has no hull value, or its macro cannot be found.
    ''' </summary>
    Public Function GetModuleHullState(ByVal connection As xml_node) As Single

        If connection Is Nothing Then Return 1

        '--- calculate effect of hull to production
        Dim hullState As Single = 1
        If Not connection.Data("hull") Is Nothing Then
            Dim buildModule As xml_node = GetMacro(CStr(connection.Data("macro")))
            If Not buildModule Is Nothing Then
                Dim buildModuleHull As Double = CDbl(buildModule.Data("properties.hull.max"))
                hullState = Math.Round(connection.Data("hull") / buildModuleHull, 6)
            End If
        End If

        Return hullState

    End Function


    ''' <summary>
    ''' Returns the wares a module produces, keyed by ware id, each resolved by GetWareByMethod for
    ''' its method. The argument may be the module macro itself or a connection whose "macro" points
    ''' to it. Three layouts are read: the production node alone, one queue, or a queue with several
    ''' children.
    ''' </summary>
    Public Function GetFabricWares(ByVal fabric As xml_node) As Collection

        If fabric Is Nothing Then Return Nothing

        '--- get macro if required
        If fabric.Data("properties.production") Is Nothing Then
            If fabric.Data("macro") Is Nothing Then Return Nothing
            ' A connection without production data is swapped for the macro named by its "macro"
            ' value, so callers may pass either form.
            fabric = GetMacro(CStr(fabric.Data("macro")))
            If fabric Is Nothing Then Return Nothing
        End If

        '--- load production wares
        Dim moduleProduction As New Collection
        Dim prodNode As xml_node = CType(fabric.Data("properties.production"), xml_node)
        If Not prodNode Is Nothing Then
            If prodNode.Nodes.Count = 0 Then
                Dim wareId As String = CStr(prodNode.Data("wares"))
                ' In the single-node layout, a production node without "wares" makes the whole
                ' result Nothing.
                If wareId Is Nothing Then Return Nothing
                Dim methodId As String = CStr(prodNode.Data("method"))
                Dim wareNode As xml_node = GetWareByMethod(wareId, methodId)
                moduleProduction.Add(wareNode, wareId)
            Else
                Dim queueNode As xml_node = CType(prodNode.Data("queue"), xml_node)
                If queueNode.Nodes.Count = 0 Then
                    Dim wareId As String = CStr(queueNode.Data("ware"))
                    Dim methodId As String = CStr(queueNode.Data("method"))
                    Dim wareNode As xml_node = GetWareByMethod(wareId, methodId)
                    moduleProduction.Add(wareNode, wareId)
                Else
                    For Each wareNodeQueue As xml_node In queueNode.Nodes
                        Dim wareId As String = CStr(wareNodeQueue.Data("ware"))
                        Dim methodId As String = CStr(wareNodeQueue.Data("method"))
                        Dim wareNode As xml_node = GetWareByMethod(wareId, methodId)
                        moduleProduction.Add(wareNode, wareId)
                    Next
                End If
            End If
        End If
        ' An empty result becomes Nothing, so callers need only one test to know the module
        ' produces nothing.
        If moduleProduction.Count = 0 Then moduleProduction = Nothing

        Return moduleProduction

    End Function


    Public Function GetModuleBalance(ByVal fabric As xml_node, ByVal sort As ui_draw.uiSortMethods, Optional ByVal time As Single = 0, Optional ByRef effect As Single = 0, Optional ByVal hullValue As Single = 1) As Collection

        ' Builds a signed per-ware balance for one module. Products are added as positive amounts
        ' and debit. Primary and secondary inputs are added as negative amounts and credit. Each
        ' ware's price total is its average price times that amount.
        Dim ModuleProduction As Collection = GetFabricWares(fabric)

        '--- load production wares
        Dim moduleBalance As New Collection

        Dim ProductionUnit As Integer = 1

        ' The queue amount multiplies every product and input amount; without it one unit per
        ' cycle is assumed.
        If Not fabric("properties.production.queue.amount") Is Nothing Then
            ProductionUnit = fabric("properties.production.queue.amount")
        End If

        ' Store Data in those variables
        Dim productBatches As Single
        Dim ProductionTime As Single


        If ModuleProduction IsNot Nothing Then

            productBatches = 1
            ProductionTime = 0

            For Each wareNode As xml_node In ModuleProduction
                ' ProductionTime is the sum of all products' cycle times, so a module making
                ' several wares spreads the given time over one full round of them.
                ProductionTime += wareNode.Data("production.time")
            Next

            '--- calculate production amount per 1 hour
            If time > 0 Then productBatches = time / ProductionTime

            '--- add effect of hull to production
            effect = 1 + effect * hullValue
            ' effect is passed ByRef and overwritten above with 1 + effect × hullValue, so the
            ' caller receives the multiplier actually used. For example, effect 0.5 and hullValue
            ' 0.8 give 1.4. With one ware of time 600, amount 20, time 3600 and unit 1, batches
            ' are 6 and the product adds Fix(20 × 1.4) × 6 = 168.
            For Each wareNode As xml_node In ModuleProduction
                '--- add production amount
                Dim productWareAmount As Single = Fix(wareNode.Data("production.amount") * effect) * productBatches * ProductionUnit
                '--- store production products
                If Not moduleBalance.Contains(CStr(wareNode.Data("id"))) Then moduleBalance.Add(New xml_node("ware"), CStr(wareNode.Data("id")))
                Dim moduleBalanceWareNode As xml_node = CType(moduleBalance.Item(wareNode.Data("id")), xml_node)
                If moduleBalanceWareNode.Data("id") Is Nothing Then moduleBalanceWareNode.Data("id") = wareNode.Data("id")
                If moduleBalanceWareNode.Data("name") Is Nothing Then moduleBalanceWareNode.Data("name") = wareNode.Data("name")
                If moduleBalanceWareNode.Data("amount") Is Nothing Then moduleBalanceWareNode.Data("amount") = 0.0
                If moduleBalanceWareNode.Data("price") Is Nothing Then moduleBalanceWareNode.Data("price") = 0.0
                moduleBalanceWareNode.Data("amount") += productWareAmount
                moduleBalanceWareNode.Data("debit") += productWareAmount
                moduleBalanceWareNode.Data("credit") = 0
                ' The price adds average price times amount, so produced wares raise the total
                ' value and consumed wares lower it.
                moduleBalanceWareNode.Data("price") += Wares(wareNode.Data("id"))("price.average") * productWareAmount

                '--- add product ressources (batch cost)
                If Not wareNode.Data("production.primary") Is Nothing Then
                    For Each productConsumptionNode As xml_node In wareNode.Data("production.primary").Nodes
                        ' Inputs are rounded and then raised by 1 if still below amount × batches.
                        ' For example, amount 10 with batches 0.25 gives Math.Round(2.5) = 2,
                        ' which is below 2.5, so 3 is used. The comparison leaves out
                        ' ProductionUnit.
                        Dim productBatchAmount As Integer = Math.Round(productConsumptionNode.Data("amount") * productBatches * ProductionUnit)
                        If productBatchAmount < productConsumptionNode.Data("amount") * productBatches Then productBatchAmount += 1
                        Dim productBatchAmountUsed As Single = -productBatchAmount
                        If Not moduleBalance.Contains(CStr(productConsumptionNode.Data("ware"))) Then moduleBalance.Add(New xml_node("ware"), CStr(productConsumptionNode.Data("ware")))
                        moduleBalanceWareNode = CType(moduleBalance.Item(productConsumptionNode.Data("ware")), xml_node)
                        If moduleBalanceWareNode.Data("id") Is Nothing Then moduleBalanceWareNode.Data("id") = productConsumptionNode.Data("ware")
                        If moduleBalanceWareNode.Data("name") Is Nothing Then moduleBalanceWareNode.Data("name") = Wares(productConsumptionNode.Data("ware"))("name")
                        If moduleBalanceWareNode.Data("amount") Is Nothing Then moduleBalanceWareNode.Data("amount") = 0.0
                        If moduleBalanceWareNode.Data("price") Is Nothing Then moduleBalanceWareNode.Data("price") = 0.0
                        moduleBalanceWareNode.Data("amount") += productBatchAmountUsed
                        ' Inputs get debit 0 and add their negative amount to credit, the reverse
                        ' of products, which get credit 0 and positive debit.
                        moduleBalanceWareNode.Data("debit") = 0
                        moduleBalanceWareNode.Data("credit") += productBatchAmountUsed
                        moduleBalanceWareNode.Data("price") += Wares(productConsumptionNode.Data("ware"))("price.average") * productBatchAmountUsed
                    Next
                End If

                '--- add product ressources (extra consumption)
                If Not wareNode.Data("production.secondary") Is Nothing Then
                    ' Secondary inputs follow the same rounding and sign rules as primary ones and
                    ' add into the same per-ware nodes.
                    For Each productConsumptionNode As xml_node In wareNode.Data("production.secondary").Nodes
                        Dim productBatchAmount As Integer = Math.Round(productConsumptionNode.Data("amount") * productBatches * ProductionUnit)
                        If productBatchAmount < productConsumptionNode.Data("amount") * productBatches Then productBatchAmount += 1
                        Dim productBatchAmountUsed As Single = -productBatchAmount
                        If Not moduleBalance.Contains(CStr(productConsumptionNode.Data("ware"))) Then moduleBalance.Add(New xml_node("ware"), CStr(productConsumptionNode.Data("ware")))
                        moduleBalanceWareNode = CType(moduleBalance.Item(productConsumptionNode.Data("ware")), xml_node)
                        If moduleBalanceWareNode.Data("id") Is Nothing Then moduleBalanceWareNode.Data("id") = productConsumptionNode.Data("ware")
                        If moduleBalanceWareNode.Data("name") Is Nothing Then moduleBalanceWareNode.Data("name") = Wares(productConsumptionNode.Data("ware"))("name")
                        If moduleBalanceWareNode.Data("amount") Is Nothing Then moduleBalanceWareNode.Data("amount") = 0.0
                        If moduleBalanceWareNode.Data("price") Is Nothing Then moduleBalanceWareNode.Data("price") = 0.0
                        moduleBalanceWareNode.Data("amount") += productBatchAmountUsed
                        moduleBalanceWareNode.Data("debit") = 0
                        moduleBalanceWareNode.Data("credit") += productBatchAmountUsed
                        moduleBalanceWareNode.Data("price") += Wares(productConsumptionNode.Data("ware"))("price.average") * productBatchAmountUsed
                    Next
                End If
            Next

        End If

        '--- sort module balance
        SortBalance(moduleBalance, sort)

        Return moduleBalance

    End Function

    ''' <summary>
    ''' Like GetModuleBalance, but fabric is a station connection: each product's multiplier comes
    ''' from GetFabricProductionEffects_New for that station. The queue amount is read from the
    ''' macro named by the connection. New nodes start with the opposite debit or credit set to 0.
    ''' Returns Nothing when station or connection is missing, and an empty collection when nothing
    ''' is produced.
    ''' </summary>
    Public Function GetProductionModuleBalance(ByVal station As xml_node, ByVal fabric As xml_node, ByVal sort As ui_draw.uiSortMethods, Optional ByVal time As Single = 0) As Collection

        If station Is Nothing Or fabric Is Nothing Then Return Nothing

        Dim ModuleProduction As Collection = GetFabricWares(fabric)

        '--- load production wares
        Dim moduleBalance As New Collection

        If ModuleProduction IsNot Nothing Then

            Dim fabricMacro As xml_node = GetMacro(CStr(fabric("macro")))
            Dim ProductionUnit As Integer = 1
            If Not fabricMacro Is Nothing AndAlso Not fabricMacro("properties.production.queue.amount") Is Nothing Then
                ProductionUnit = fabricMacro("properties.production.queue.amount")
            End If

            ' Store Data in those variables
            Dim productBatches As Single = 1
            ' productEffect is replaced for each product, so wares of one module can have
            ' different multipliers when their effect lists differ.
            Dim productEffect As Single = 1
            Dim ProductionTime As Single = 0

            ' Get Production Time
            For Each wareNode As xml_node In ModuleProduction
                ' All products' cycle times are summed. For example, wares of 300 and 600 give
                ' 900, so a time of 3600 yields 4 batches of each ware.
                ProductionTime += wareNode.Data("production.time")
            Next

            '--- calculate production amount per 1 hour
            If time > 0 Then productBatches = time / ProductionTime

            '--- for each product
            For Each wareNode As xml_node In ModuleProduction

                '--- get product effect
                productEffect = GetFabricProductionEffects_New(station, fabric, CStr(wareNode.Data("id")))(0)

                '--- add production amount
                Dim productWareAmount As Single = Fix(wareNode.Data("production.amount") * productEffect) * productBatches * ProductionUnit

                '--- store production products
                Dim productWareId As String = CStr(wareNode.Data("id"))
                ' Each product id gets one node; later products with the same id add into it
                ' instead of creating a second entry.
                If Not moduleBalance.Contains(productWareId) Then
                    Dim newWareNode As New xml_node("ware")
                    newWareNode.Data("id") = productWareId
                    newWareNode.Data("name") = wareNode.Data("name")
                    newWareNode.Data("credit") = 0
                    moduleBalance.Add(newWareNode, productWareId)
                End If
                Dim moduleBalanceWareNode As xml_node = CType(moduleBalance.Item(productWareId), xml_node)
                moduleBalanceWareNode.Data("amount") += productWareAmount
                moduleBalanceWareNode.Data("debit") += productWareAmount
                ' Prices come from module_ware.GetWare rather than Wares, and are average price
                ' times the signed amount, as in GetModuleBalance.
                moduleBalanceWareNode.Data("price") += module_ware.GetWare(productWareId).Data("price.average") * productWareAmount

                '--- add product ressources (batch cost)
                If Not wareNode.Data("production.primary") Is Nothing Then
                    For Each productConsumptionNode As xml_node In wareNode.Data("production.primary").Nodes
                        ' The same round-then-raise rule as GetModuleBalance, and here too the
                        ' check leaves out ProductionUnit.
                        Dim productBatchAmount As Integer = Math.Round(productConsumptionNode.Data("amount") * productBatches * ProductionUnit)
                        If productBatchAmount < productConsumptionNode.Data("amount") * productBatches Then productBatchAmount += 1
                        Dim productBatchAmountUsed As Single = -productBatchAmount
                        Dim productBatchWareId As String = CStr(productConsumptionNode.Data("ware"))
                        If Not moduleBalance.Contains(productBatchWareId) Then
                            Dim newWareNode As New xml_node("ware")
                            newWareNode.Data("id") = productBatchWareId
                            newWareNode.Data("name") = module_ware.GetWare(productBatchWareId).Data("name")
                            newWareNode.Data("debit") = 0
                            moduleBalance.Add(newWareNode, productBatchWareId)
                        End If
                        moduleBalanceWareNode = CType(moduleBalance.Item(productBatchWareId), xml_node)
                        moduleBalanceWareNode.Data("amount") += productBatchAmountUsed
                        moduleBalanceWareNode.Data("credit") += productBatchAmountUsed
                        moduleBalanceWareNode.Data("price") += module_ware.GetWare(productBatchWareId).Data("price.average") * productBatchAmountUsed
                    Next
                End If

                '--- add product ressources (extra consumption)
                If Not wareNode.Data("production.secondary") Is Nothing Then
                    ' Secondary inputs use the same rules; their names come from Wares while their
                    ' prices come from module_ware.GetWare.
                    For Each productConsumptionNode As xml_node In wareNode.Data("production.secondary").Nodes
                        Dim productBatchAmount As Integer = Math.Round(productConsumptionNode.Data("amount") * productBatches * ProductionUnit)
                        If productBatchAmount < productConsumptionNode.Data("amount") * productBatches Then productBatchAmount += 1
                        Dim productBatchAmountUsed As Single = -productBatchAmount
                        Dim productBatchWareId As String = CStr(productConsumptionNode.Data("ware"))
                        If Not moduleBalance.Contains(productBatchWareId) Then
                            Dim newWareNode As New xml_node("ware")
                            newWareNode.Data("id") = productBatchWareId
                            newWareNode.Data("name") = Wares(productBatchWareId)("name")
                            newWareNode.Data("debit") = 0
                            moduleBalance.Add(newWareNode, productBatchWareId)
                        End If
                        moduleBalanceWareNode = CType(moduleBalance.Item(productBatchWareId), xml_node)
                        moduleBalanceWareNode.Data("amount") += productBatchAmountUsed
                        moduleBalanceWareNode.Data("credit") += productBatchAmountUsed
                        moduleBalanceWareNode.Data("price") += module_ware.GetWare(productBatchWareId).Data("price.average") * productBatchAmountUsed
                    Next
                End If

            Next

        End If

        '--- sort module balance
        If sort <> ui_draw.uiSortMethods.None Then SortBalance(moduleBalance, sort)

        Return moduleBalance

    End Function

    ''' <summary>
    ''' Returns four values: total multiplier, hull state, work effect and sunlight factor. All four
    ''' stay 0 when an argument is missing or the module does not make wareId. Work and sunlight
    ''' keep -1 when the ware has no such effect, and callers test for that value to hide those
    ''' lines.
    ''' </summary>
    Public Function GetFabricProductionEffects_New(ByVal station As xml_node, ByVal fabric As xml_node, ByVal wareId As String) As Single()

        Dim fabricEffects As Single() = New Single(3) {}

        If station Is Nothing Or fabric Is Nothing Or wareId Is Nothing Then Return fabricEffects

        Dim productionWares As Collection = GetFabricWares(fabric)
        If productionWares Is Nothing OrElse productionWares.Contains(wareId) = False Then Return fabricEffects

        '--- get hull state of module
        Dim hullState As Single = GetModuleHullState(fabric)

        '--- calculate effects and additional ingredients
        Dim SunLightAmount As Single = -1
        Dim WorkAmount As Single = -1
        Dim TotalBonus As Single = 1

        Dim fabricWare As xml_node = CType(productionWares.Item(wareId), xml_node)
        If Not fabricWare.Data("production.effects") Is Nothing Then

            ' Only "work" and "sunlight" effect types are read; any other type leaves the result
            ' unchanged.
            For Each effect As xml_node In fabricWare.Data("production.effects").nodes
                Select Case effect.Data("type")

                    '--- work effect
                    Case "work"
                        ' Unused workforce forces the work effect to 0. A station "bonus" value is
                        ' preferred. Otherwise the ware's product factor is multiplied by the
                        ' station's workforce effect, both rounded to 6 decimals.
                        If station.Data("workunused") = 1 Then
                            WorkAmount = 0
                        ElseIf Not station.Data("bonus") Is Nothing Then
                            WorkAmount = effect.Data("product") * station.Data("bonus")
                        Else
                            WorkAmount = effect.Data("product") * station.Data("calculator.workforces.effect")
                            WorkAmount = Math.Round(effect.Data("product") * Math.Round(station.Data("calculator.workforces.effect"), 6), 6)
                        End If


                        '--- sun light effect
                    Case "sunlight"

                        ' The class test is a substring check against "zone virtualzone". Only
                        ' stations whose parent passes it take sunlight from the parent's parent
                        ' sector, and if that sector is Nothing the factor stays -1. Every other
                        ' station gets factor 1.
                        If Not station.Data("parent") Is Nothing AndAlso TypeOf station.Data("parent") Is xml_node AndAlso "zone virtualzone".Contains(CStr(station.Data("parent")("class"))) Then
                            Dim Ssect As xml_node = station.Data("parent")("parent")
                            If Ssect IsNot Nothing Then
                                SunLightAmount = module_map.GetSectorSunlight(Ssect)
                            End If
                        Else
                            SunLightAmount = 1
                        End If

                End Select
            Next
        End If

        ' Hull scales the work bonus. For example, hull 0.8 and work 0.3 give 0.8 × 1.3 = 1.04.
        TotalBonus = hullState * (1 + WorkAmount)

        ' Safety
        If WorkAmount = -1 Then
            ' With no work effect the -1 value must not enter the product, since 1 + -1 would zero
            ' the output; hull state alone is used.
            TotalBonus = hullState
        End If

        ' Add Sunlight
        If SunLightAmount <> -1 Then
            ' Sunlight multiplies last. Continuing the example, factor 1.5 turns 1.04 into 1.56.
            TotalBonus *= SunLightAmount
        End If

        Return New Single() {TotalBonus, hullState, WorkAmount, SunLightAmount}

    End Function

    '--- get product as formated string (with multi line support)
    Public Sub GetFabricProductionInfo(ByVal station As xml_node, ByVal connection As xml_node, ByVal wareId As String, ByRef productionInfo As Collection, ByRef wareInfo As Collection)

        '--- exceptions
        If connection.Data("state") = "building" Or wareId Is Nothing Then Exit Sub
        ' The module macro comes from the connection's "macro", and the ware must be one it
        ' produces. On any early exit the ByRef collections keep whatever the caller passed in,
        ' since they are only replaced further down.
        Dim module_macro As xml_node = GetMacro(CStr(connection.Data("macro")))
        Dim moduleProduction As Collection = GetFabricWares(module_macro)
        If moduleProduction Is Nothing Then Exit Sub
        If Not moduleProduction.Contains(wareId) Then Exit Sub

        '--- get production time
        Dim wareProdTime As Integer = 0
        For Each wareNode As Object In moduleProduction
            ' wareProdTime is the summed cycle time of all products, as in the balance functions;
            ' waresPerHour below turns one cycle's amounts into hourly amounts.
            wareProdTime += wareNode("production.time")
        Next

        '--- get production ware
        Dim productWareNode As xml_node = CType(moduleProduction.Item(wareId), xml_node)

        '--- get effects
        Dim effectsAmount As Single() = GetFabricProductionEffects_New(station, connection, wareId)
        Dim effectHull As Single = effectsAmount(1)
        Dim effectWorkExist As Boolean = True
        Dim effectWork As Single = effectsAmount(2)
        ' A missing work or sunlight effect (-1) becomes a neutral factor, 1 after the increment
        ' for work and 1 for sunlight, and is flagged so its lines are left out.
        If effectWork = -1 Then
            effectWorkExist = False
            effectWork = 0
        End If
        effectWork += 1
        Dim SunExist As Boolean = True
        Dim effectSun As Single = effectsAmount(3)
        If effectSun = -1 Then
            SunExist = False
            effectSun = 1
        End If

        If wareProdTime = 0 Then Exit Sub
        ' For example, a summed cycle time of 600 seconds gives 6 cycles per hour.
        Dim waresPerHour As Single = 3600 / wareProdTime

        '--- get production without work/sunlight bonus
        Dim ProdUnit As Integer = 1
        If Not module_macro.Data("properties.production.queue.amount") Is Nothing Then
            ProdUnit = module_macro.Data("properties.production.queue.amount")
        End If

        ' Output is split into base, hull loss, work gain and sunlight change, each the difference
        ' between truncated partial products. Base 100 with hull 0.8, work 1.3 and sun 1.5 gives
        ' total 156, hull -20, work 104 - 80 = 24 and sun 156 - 104 = 52, which add back to 156.
        Dim wareBaseAmount As Integer = productWareNode.Data("production.amount") * ProdUnit
        Dim wareTotalAmount As Integer = Fix(wareBaseAmount * effectHull * effectWork * effectSun)
        Dim wareHullAmount As Integer = Fix(wareBaseAmount * effectHull) - wareBaseAmount
        Dim wareWorkAmount As Integer = Fix(wareBaseAmount * effectHull * effectWork) - Fix(wareBaseAmount * effectHull)
        Dim wareSunAmount As Integer = wareTotalAmount - Fix(wareBaseAmount * effectHull * effectWork)

        '--- export wares production infos
        Dim wareInfoLine As ui_draw.ToolTipInfoString

        '--- set structure captions
        productionInfo = New Collection
        wareInfo = New Collection

        '--- set module name
        wareInfoLine = New ui_draw.ToolTipInfoString
        wareInfoLine.IsGroupCaption = True
        wareInfoLine.Caption = Languages.GetText(CStr(productWareNode.Data("name"))) & " (" & Languages.GetText("{1001,1613}") & " / " & Languages.GetText("{1001,102}") & "):"
        wareInfoLine.SignState = ui_draw.uiSignStates.Caption
        wareInfo.Add(wareInfoLine)

        '--- calculate production cycles per hour
        wareInfoLine = New ui_draw.ToolTipInfoString
        wareInfoLine.IsGroupCaption = False
        wareInfoLine.Caption = Languages.GetText("{1001,1613}")
        ' Every line is per hour: base amount times cycles per hour. For example, 100 × 6 shows
        ' 600. Trim removes the leading spaces the pattern leaves when the number has fewer digits
        ' than placeholders.
        wareInfoLine.Status = Format(Fix(wareBaseAmount * waresPerHour), "### ### ### ##0").Trim
        wareInfoLine.StatusColor = Color.Green
        wareInfoLine.SignState = ui_draw.uiSignStates.None
        wareInfo.Add(wareInfoLine)

        '--- calculate disabling
        If wareHullAmount <> 0 Then
            wareInfoLine = New ui_draw.ToolTipInfoString
            wareInfoLine.IsGroupCaption = False
            wareInfoLine.Caption = Languages.GetText("{1001,1}")
            wareInfoLine.Status = "-" & Format(Fix(-wareHullAmount * waresPerHour), "### ### ##0").Trim
            wareInfoLine.StatusColor = Color.DarkRed
            wareInfoLine.SignState = ui_draw.uiSignStates.None
            wareInfo.Add(wareInfoLine)
        End If

        '--- calculate working bonus
        If effectWorkExist = True Then
            wareInfoLine = New ui_draw.ToolTipInfoString
            wareInfoLine.IsGroupCaption = False
            wareInfoLine.Caption = Languages.GetText("{1001,9415}") ' Efficiency which represent the work 
            ' A zero work gain is shown in black, unlike the green used for positive gains.
            If wareWorkAmount = 0 Then
                wareInfoLine.Status = "0"
                wareInfoLine.StatusColor = Color.Black
            Else
                wareInfoLine.Status = "+" & Format(Fix(wareWorkAmount * waresPerHour), "### ### ##0").Trim
                wareInfoLine.StatusColor = Color.Green
            End If
            wareInfoLine.SignState = ui_draw.uiSignStates.None
            wareInfo.Add(wareInfoLine)
        End If

        '--- calculate sun light bonus
        If SunExist Then

            wareInfoLine = New ui_draw.ToolTipInfoString
            wareInfoLine.IsGroupCaption = False
            wareInfoLine.Caption = Languages.GetText("{1001,2412}") ' Sunlight
            ' The sunlight change may go either way, so the sign and colour follow its value: red
            ' with "-" below zero, green with "+" above.
            Select Case wareSunAmount
                Case 0
                    wareInfoLine.Status = "0"
                    wareInfoLine.StatusColor = Color.Black
                Case Is < 0
                    wareInfoLine.Status = "-" & Format(Fix(-wareSunAmount * waresPerHour), "### ### ##0").Trim
                    wareInfoLine.StatusColor = Color.DarkRed
                Case Else
                    wareInfoLine.Status = "+" & Format(Fix(wareSunAmount * waresPerHour), "### ### ##0").Trim
                    wareInfoLine.StatusColor = Color.Green
            End Select
            wareInfoLine.SignState = ui_draw.uiSignStates.None
            wareInfo.Add(wareInfoLine)

        End If
        If wareInfo.Count = 0 Then wareInfo = Nothing

        '--- set production captions
        wareInfoLine = New ui_draw.ToolTipInfoString
        wareInfoLine.IsGroupCaption = True
        wareInfoLine.Caption = Languages.GetText(CStr(productWareNode.Data("name"))) & " (" & Languages.GetText("{1001,1602}") & "):"
        wareInfoLine.SignState = ui_draw.uiSignStates.Caption
        productionInfo.Add(wareInfoLine)

        '--- base work time
        wareInfoLine = New ui_draw.ToolTipInfoString
        wareInfoLine.IsGroupCaption = False
        wareInfoLine.Caption = Languages.GetText("{1001,1}")
        ' The hull line shows the multiplier. Full hull shows in gray. Otherwise the shortfall is
        ' shown, so 0.75 prints "-25% (×0.75)" in red.
        If effectHull = 1 Then
            wareInfoLine.Status = Format(effectHull, "##0%").Trim & " (×" & Math.Round(effectHull, 2) & ")"
            wareInfoLine.StatusColor = Color.Gray
        Else
            wareInfoLine.Status = "-" & Format(1 - effectHull, "##0%").Trim & " (×" & Math.Round(effectHull, 2) & ")"
            wareInfoLine.StatusColor = Color.DarkRed
        End If
        wareInfoLine.SignState = ui_draw.uiSignStates.None
        productionInfo.Add(wareInfoLine)

        '--- work time bonus
        If effectWorkExist = True Then

            wareInfoLine = New ui_draw.ToolTipInfoString

            ' The workforce ratio, capped at 1 and set to 0 when the workforce is unused, only
            ' chooses between black and green; the shown percentage is the computed work effect.
            Dim workForce As Single = station.Data("workExist") / station.Data("calculator.workforces.need")
            If workForce > 1 Then
                workForce = 1
            End If
            If station.Data("workunused") = 1 Then
                workForce = 0
            End If

            wareInfoLine.IsGroupCaption = False
            wareInfoLine.Caption = Languages.GetText("{1001,9415}")
            ' The work effect prints as a percent and as a multiplier; for example, 0.3 shows
            ' "+30% (×1.3)".
            wareInfoLine.Status = "+" & Format(effectsAmount(2), "##0%").Trim & " (×" & Math.Round(1 + effectsAmount(2), 2) & ")"

            If workForce = 0 Then
                wareInfoLine.StatusColor = Color.Black
            Else
                wareInfoLine.StatusColor = Color.Green
            End If
            wareInfoLine.SignState = ui_draw.uiSignStates.None
            productionInfo.Add(wareInfoLine)
        End If

        '--- sun light time
        If SunExist Then

            wareInfoLine = New ui_draw.ToolTipInfoString

            wareInfoLine.IsGroupCaption = False
            wareInfoLine.Caption = Languages.GetText("{1001,2412}")
            ' The size of the sunlight change is formatted first and the sign is added by the
            ' Select. For example, 0.6 becomes "-40% (×0.6)" and 1.5 becomes "+50% (×1.5)".
            wareInfoLine.Status = Format(Math.Abs(effectsAmount(3) - 1), "##0%").Trim & " (×" & Math.Round(effectsAmount(3), 2) & ")"
            Select Case effectSun
                Case Is < 1
                    wareInfoLine.StatusColor = Color.DarkRed
                    wareInfoLine.Status = "-" & wareInfoLine.Status
                Case 1
                    wareInfoLine.StatusColor = Color.Black
                    wareInfoLine.Status = "+" & wareInfoLine.Status
                Case Else
                    wareInfoLine.StatusColor = Color.Green
                    wareInfoLine.Status = "+" & wareInfoLine.Status
            End Select
            wareInfoLine.SignState = ui_draw.uiSignStates.None
            productionInfo.Add(wareInfoLine)

        End If
        If productionInfo.Count = 0 Then productionInfo = Nothing

    End Sub


    '--- load dock/hangar infos from docking bay macro
    Private Function SetDockParts(ByRef dockMacro As xml_node) As Integer

        ' Builds a "docks" summary for a dock macro. An extra storage unit becomes a dock_xs
        ' entry. Each connected macro's size tags become s, m, l or xl entries whose volume sums
        ' the dock capacity. The summary is stored under "calculator" keyed "docks", and the
        ' function returns how many size entries it found.
        If dockMacro Is Nothing Then Return 0

        ' The SortedList is keyed by the size index "0" to "4", so the summary comes out ordered
        ' from xs up to xl.
        Dim dockSizes As New SortedList(Of String, xml_node)

        Dim extraStorageUnit As Integer = dockMacro.Data("properties.storage.unit")
        If extraStorageUnit > 0 Then
            Dim dockSize As xml_node
            If Not dockSizes.ContainsKey("dock_xs") Then
                dockSize = New xml_node("dock")
                dockSize.Data("id") = "dock_xs"
                dockSize.Data("name") = "{1001,1707}"
                dockSize.Data("shortname") = "{1001,52}"
                dockSize.Data("volume") = 0
                dockSize.Data("amount") = 0
                dockSize.Data("index") = "0"
                dockSizes.Add(CStr(dockSize.Data("index")), dockSize)
            Else
                dockSize = dockSizes.Item("dock_xs")
            End If
            dockSize.Data("volume") += extraStorageUnit
            dockSize.Data("amount") += 1
        End If

        ' Only connections with a "macro.ref" count. The first file found for that macro is read
        ' and parsed with connections collected, and its first section is used.
        If Not dockMacro.Data("connections") Is Nothing Then
            For Each dockConnection As xml_node In dockMacro.Data("connections").Nodes

                If Not dockConnection.Data("macro.ref") Is Nothing Then

                    Dim dockMacroRef As String = CStr(dockConnection.Data("macro.ref"))
                    If dockMacroRef Is Nothing Then Continue For

                    Dim modulesFiles As Collection = data_GetMacroFiles(dockMacroRef)
                    If modulesFiles Is Nothing Then Continue For

                    Dim rule As New xml_rules("macro")
                    rule.Collector = {"connections"}
                    Dim moduleMacro As xml_node = CType(parse_xml_data(data_GetData(CType(modulesFiles.Item(1), data_File)), rule, Nothing)(1), xml_node)

                    If Not moduleMacro.Data("properties.docksize.tags") Is Nothing Then

                        Dim dockVolume As Integer = moduleMacro.Data("properties.dock.capacity")
                        Dim dockMacro_sizeTags As String() = moduleMacro.Data("properties.docksize.tags").Split(" ")
                        Dim docksExternal As Boolean = moduleMacro.Data("properties.dock.external")

                        ' Size tags other than dock_s, dock_m, dock_l and dock_xl are skipped; one
                        ' macro with several tags adds its capacity to each of those sizes.
                        For Each dockMacro_sizeTag As String In dockMacro_sizeTags

                            Dim dockSizeIndex As String
                            Select Case dockMacro_sizeTag
                                Case "dock_s"
                                    dockSizeIndex = "1"
                                Case "dock_m"
                                    dockSizeIndex = "2"
                                Case "dock_l"
                                    dockSizeIndex = "3"
                                Case "dock_xl"
                                    dockSizeIndex = "4"
                                Case Else
                                    Continue For
                            End Select

                            Dim dockSize As xml_node
                            If Not dockSizes.ContainsKey(dockSizeIndex) Then
                                dockSize = New xml_node("dock")
                                dockSize.Data("id") = dockMacro_sizeTag
                                dockSize.Data("index") = dockSizeIndex
                                Select Case dockMacro_sizeTag
                                    Case "dock_s"
                                        dockSize.Data("name") = "{1001,7953}"
                                        dockSize.Data("shortname") = "{1001,51}"
                                    Case "dock_m"
                                        dockSize.Data("name") = "{1001,7952}"
                                        dockSize.Data("shortname") = "{1001,50}"
                                    Case "dock_l"
                                        dockSize.Data("name") = "{1001,7951}"
                                        dockSize.Data("shortname") = "{1001,49}"
                                    Case "dock_xl"
                                        dockSize.Data("name") = "{1001,7950}"
                                        dockSize.Data("shortname") = "{1001,48}"
                                End Select
                                dockSize.Data("volume") = 0
                                dockSize.Data("amount") = 0
                                dockSizes.Add(dockSizeIndex, dockSize)
                            Else
                                dockSize = dockSizes.Item(dockSizeIndex)
                            End If
                            ' Large and extra-large docks that report no capacity count as 1, so a
                            ' docking bay without a capacity value still appears in the totals.
                            If (dockMacro_sizeTag = "dock_l" Or dockMacro_sizeTag = "dock_xl") And dockVolume = 0 Then
                                ' Dockvolume is null
                                dockVolume = 1
                            End If
                            dockSize.Data("volume") += dockVolume
                            ' Macros whose name contains "storage" add volume but do not raise the
                            ' dock count.
                            If Not moduleMacro.Data("name").Contains("storage") Then
                                dockSize.Data("amount") += 1
                            End If
                        Next
                    End If
                End If

            Next
        End If

        ' The summary keys each entry by its dock id, in index order, so GetDockInfo lists sizes
        ' from small to large.
        Dim dockBalance As New xml_node("docks")
        For Each dockSize As KeyValuePair(Of String, xml_node) In dockSizes
            dockBalance.Nodes.Add(dockSize.Value, CStr(dockSize.Value.Data("id")))
        Next

        '--- store dock info
        If dockMacro("calculator") Is Nothing Then dockMacro.Nodes.Add(New xml_node("calculator"))
        dockMacro.Data("calculator").Nodes.add(dockBalance, "docks")
        Return dockBalance.Nodes.Count

    End Function

    ''' <summary>
    ''' Returns the dock entries from the stored "docks" summary, sorted on the clone returned by
    ''' Clone; returns Nothing for a missing macro or a module without a summary.
    ''' </summary>
    Public Function GetDockParts(ByVal dockMacro As xml_node, ByVal sort As ui_draw.uiSortMethods) As Collection

        '--- exceptions
        If dockMacro Is Nothing Then Return Nothing
        If dockMacro.Data("calculator.docks") Is Nothing Then Return Nothing

        '--- get docks
        Dim dockBalance As xml_node = CType(dockMacro.Data("calculator.docks").Clone, xml_node)
        Dim dockCollection As Collection = dockBalance.Nodes
        SortBalance(dockCollection, sort)
        dockBalance.Nodes = dockCollection
        Return dockBalance.Nodes

    End Function

    '--- get formated dock info
    Public Function GetDockInfo(ByVal dockMacro As String, Optional ByVal source As Collection = Nothing, Optional ByVal amount As Integer = 1) As String

        '--- exceptions
        If amount <= 0 Then amount = 1

        '--- get module dock info
        If dockMacro Is Nothing And source Is Nothing Then Return Languages.GetText("{1001,39}")

        ' A given source collection is used ahead of any lookup. Otherwise the summary is read
        ' from Buildmodules by macro name, and names not found there give the "none" text.
        Dim dockBalance As Collection = Nothing

        '--- defined source
        If Not source Is Nothing Then
            dockBalance = source

            '--- get module dock info
        ElseIf Buildmodules.Contains(dockMacro) Then
            Dim buildmodule As xml_node = CType(Buildmodules.Item(dockMacro), xml_node)
            dockBalance = GetDockParts(buildmodule, ui_draw.uiSortMethods.None)

        End If

        '--- set infos
        If dockBalance Is Nothing OrElse dockBalance.Count = 0 Then Return Languages.GetText("{1001,39}")
        Dim infoString As String = ""

        '--- get docks
        If Not dockBalance Is Nothing Then
            For Each dock As xml_node In dockBalance

                '--- ignore xs docks for smallest ships
                If dock.Data("id") = "dock_xs" Then Continue For

                If infoString.Length <> 0 Then infoString &= ", "
                ' Each size prints as volume times amount followed by its short name. For example,
                ' volume 4 with amount 2 gives "8×" plus the text for that id. dock_xs entries are
                ' left out of the text.
                infoString &= dock.Data("volume") * amount & "×" & Languages.GetText(CStr(dock.Data("shortname")))
            Next
        End If

        If infoString.Length = 0 Then infoString = Languages.GetText("{1001,39}")
        Return infoString

    End Function


    '--- load defence infos from component connections
    Public Function SetDefenceParts(ByRef defenceMacro As xml_node) As Integer

        ' Builds a "defences" summary stored under "calculator". It also counts a dock_xs entry
        ' for an extra storage unit, as SetDockParts does. It reads the module's component file
        ' and counts connections tagged shield or turret per size. The return value is the number
        ' of entries, which set_Module uses to decide whether defence modules get a build balance.
        If defenceMacro Is Nothing Then Return 0

        Dim defenceSizes As New SortedList(Of String, xml_node)

        Dim extraStorageUnit As Integer = defenceMacro.Data("properties.storage.unit")
        If extraStorageUnit > 0 Then
            Dim dockSize As xml_node
            If Not defenceSizes.ContainsKey("dock_xs") Then
                dockSize = New xml_node("dock")
                dockSize.Data("id") = "dock_xs"
                dockSize.Data("name") = "{1001,1707}"
                dockSize.Data("shortname") = "{1001,52}"
                dockSize.Data("volume") = 0
                dockSize.Data("amount") = 0
                dockSize.Data("index") = "0"
                defenceSizes.Add(CStr(dockSize.Data("index")), dockSize)
            Else
                dockSize = defenceSizes.Item("dock_xs")
            End If
            dockSize.Data("volume") += extraStorageUnit
            dockSize.Data("amount") += 1
        End If

        '--- get defences specified in component
        If Not defenceMacro.Data("component.ref") Is Nothing Then
            Dim componentRef As String = CStr(defenceMacro.Data("component.ref"))
            ' Both jumps go to skip_component, so the summary, even an empty one, is still stored
            ' when the component cannot be read.
            If componentRef Is Nothing Then GoTo skip_component
            Dim componentFiles As Collection = data_GetComponentFiles(componentRef)
            If componentFiles Is Nothing Then GoTo skip_component

            Dim rule As New xml_rules("component")
            rule.Collector = {"connections"}
            rule.SkipNodes = {".source", ".layers"}
            ' The component's first section is parsed with connections collected and with nodes
            ' matching ".source" and ".layers" skipped.
            Dim componentMacro As xml_node = CType(parse_xml_data(data_GetData(CType(componentFiles.Item(1), data_File)), rule, Nothing)(1), xml_node)

            If Not componentMacro.Data("connections") Is Nothing Then
                For Each connection As xml_node In componentMacro.Data("connections").Nodes
                    Dim connectionTags As String = CStr(connection.Data("tags"))
                    If connectionTags Is Nothing Then Continue For
                    If Not connectionTags.Contains("shield") And Not connectionTags.Contains("turret") Then Continue For
                    '--- set module parts
                    Dim defenceid As String = Nothing
                    Dim defencesize As String = Nothing
                    '--- set defence name/shortname
                    Dim defencename As String = ""
                    Dim defenceshortname As String = ""
                    Dim dockSizeIndex As String = ""
                    Dim defenceinfo As String = ""
                    ' Shield is tested first, so a connection tagged with both shield and turret
                    ' counts as a shield. The index starts with "a" for shields and "b" for
                    ' turrets, which keeps shields ahead in the SortedList.
                    If connectionTags.Contains("shield") Then
                        '--- defence ar/shieldgen on/off
                        defenceid = "shield"
                        dockSizeIndex = "a"
                        defenceshortname = "{1001,2}"
                    ElseIf connectionTags.Contains("turret") Then
                        '--- defence bt/beamturret on/off
                        defenceid = "turret"
                        dockSizeIndex = "b"
                        defenceshortname = "{1001,1319}"
                    End If
                    ' The size tests are independent substring checks, and "extralarge" contains
                    ' "large". An extralarge shield therefore runs both the large and the
                    ' extralarge blocks, ending with index "a34", size "extralarge" and the
                    ' extralarge names.
                    If connectionTags.Contains("small") Then
                        '--- defence xs
                        defencesize = "small"
                        defenceinfo = "{1001,51}"
                        dockSizeIndex &= "1"
                        If defenceid = "shield" Then defencename = "{1001,8083}"
                        If defenceid = "turret" Then defencename = "{1001,8079}"
                    End If
                    If connectionTags.Contains("medium") Then
                        '--- defence s
                        defencesize = "medium"
                        defenceinfo = "{1001,50}"
                        dockSizeIndex &= "2"
                        If defenceid = "shield" Then defencename = "{1001,8084}"
                        If defenceid = "turret" Then defencename = "{1001,8080}"
                    End If
                    If connectionTags.Contains("large") Then
                        '--- defence m
                        defencesize = "large"
                        defenceinfo = "{1001,49}"
                        dockSizeIndex &= "3"
                        If defenceid = "shield" Then defencename = "{1001,8085}"
                        If defenceid = "turret" Then defencename = "{1001,8081}"
                    End If
                    If connectionTags.Contains("extralarge") Then
                        '--- defence l
                        defencesize = "extralarge"
                        defenceinfo = "{1001,48}"
                        dockSizeIndex &= "4"
                        If defenceid = "shield" Then defencename = "{1001,8082}"
                        If defenceid = "turret" Then defencename = "{1001,8076}"
                    End If

                    ' Connections with no recognised size are not counted.
                    If defenceid Is Nothing Or defencesize Is Nothing Then Continue For

                    Dim dockSize As xml_node
                    If Not defenceSizes.ContainsKey(dockSizeIndex) Then
                        dockSize = New xml_node("defence")
                        dockSize.Data("id") = defenceid
                        dockSize.Data("tags") = defencesize
                        dockSize.Data("index") = dockSizeIndex
                        dockSize.Data("name") = defencename
                        dockSize.Data("shortname") = defenceshortname
                        dockSize.Data("amount") = 0
                        ' For defence entries "volume" holds the size text id, not a number; the
                        ' sort key below is built from it.
                        dockSize.Data("volume") = defenceinfo
                        defenceSizes.Add(dockSizeIndex, dockSize)
                    Else
                        dockSize = defenceSizes.Item(dockSizeIndex)
                    End If
                    dockSize.Data("amount") += 1

                Next
            End If
        End If
skip_component:

        Dim defenceBalance As New xml_node("defences")
        For Each dockSize As KeyValuePair(Of String, xml_node) In defenceSizes
            ' Keys join the id and the size text id, so each defence type and size gets one entry;
            ' dock_xs keeps its own fixed key.
            Dim SortKey As String = CStr(dockSize.Value.Data("id") & " " & dockSize.Value.Data("volume"))
            If dockSize.Value.Data("id") = "dock_xs" Then SortKey = "dock_xs"
            defenceBalance.Nodes.Add(dockSize.Value, SortKey)
        Next

        If defenceMacro("calculator") Is Nothing Then defenceMacro.Nodes.Add(New xml_node("calculator"))
        defenceMacro.Data("calculator").Nodes.add(defenceBalance, "defences")
        Return defenceBalance.Nodes.Count

    End Function

    ''' <summary>
    ''' Returns the defence entries from the stored summary, sorted on the clone returned by Clone;
    ''' returns Nothing when there is no macro or no summary.
    ''' </summary>
    Public Function GetDefenceParts(ByVal defenceMacro As xml_node, ByVal sort As ui_draw.uiSortMethods) As Collection

        '--- exceptions
        If defenceMacro Is Nothing Then Return Nothing
        If defenceMacro.Data("calculator.defences") Is Nothing Then Return Nothing

        '--- get defences
        Dim defenceBalance As xml_node = CType(defenceMacro.Data("calculator.defences").Clone, xml_node)
        Dim defenceCollection As Collection = defenceBalance.Nodes
        SortBalance(defenceCollection, sort)
        defenceBalance.Nodes = defenceCollection
        Return defenceBalance.Nodes

    End Function

    '--- get formated defence info
    Public Function GetDefenceInfo(ByVal defenceMacro As String, Optional ByVal source As Collection = Nothing, Optional ByVal amount As Integer = 1) As String

        If amount <= 0 Then amount = 1
        '--- get module defence info
        If defenceMacro Is Nothing And source Is Nothing Then Return Languages.GetText("{1001,39}")

        Dim defenceBalance As Collection

        '--- defined source
        If Not source Is Nothing Then
            defenceBalance = source

            '--- get module defences
        ElseIf Buildmodules.Contains(defenceMacro) Then
            Dim buildmodule As xml_node = CType(Buildmodules.Item(defenceMacro), xml_node)
            defenceBalance = GetDefenceParts(buildmodule, ui_draw.uiSortMethods.None)

        Else

            ' Unlike GetDockInfo, a name not found in Buildmodules is also looked up through
            ' GetMacro, so modules registered only in Macros still get defence text.
            Dim buildmacro As xml_node = GetMacro(defenceMacro)
            If buildmacro Is Nothing Then Return Languages.GetText("{1001,39}")
            defenceBalance = GetDefenceParts(buildmacro, ui_draw.uiSortMethods.None)

        End If

        '--- set infos
        If defenceBalance Is Nothing OrElse defenceBalance.Count = 0 Then Return Languages.GetText("{1001,39}")

        Dim defenceInfoCollection As New Collection
        Dim defenceInfo As String = ""

        '--- sort defences
        For Each defence As xml_node In defenceBalance

            '--- ignore xs docks for smallest ships
            If defence.Data("id") = "dock_xs" Then Continue For

            ' Entries are merged by short name, so all sizes of one defence type add into one
            ' count. For example, 2 small and 3 large turrets print as a single "5×" turret item.
            Dim defenceInfoNode As String = CStr(defence.Data("shortname"))
            If Not defenceInfoCollection.Contains(defenceInfoNode) Then
                defenceInfoCollection.Add(New xml_node("defence"), defenceInfoNode)
                defenceInfoCollection.Item(defenceInfoNode)("shortname") = defence.Data("shortname")
            End If
            If defence.Data("id") = "dock_xs" Then
                defenceInfoCollection.Item(defenceInfoNode)("amount") += defence.Data("volume")
            Else
                defenceInfoCollection.Item(defenceInfoNode)("amount") += defence.Data("amount")
            End If
        Next

        '--- export defence info string
        For Each defence As xml_node In defenceInfoCollection
            If defenceInfo.Length <> 0 Then defenceInfo &= ", "
            ' Each merged count is multiplied by amount, the number of modules, so amount 2
            ' doubles every figure.
            defenceInfo &= (defence.Data("amount") * amount & "×" & Languages.GetText(CStr(defence.Data("shortname"))))
        Next

        '--- no defence available
        If defenceInfo.Length = 0 Then defenceInfo = Languages.GetText("{1001,39}")
        Return defenceInfo

    End Function

    '--- get formated radar info
    Public Function GetStationRadarInfo(ByVal radarMacro As String, ByVal components As Collection, Optional ByVal withDisabled As Boolean = False) As Integer
        ' Returns the largest radar range found, and never less than the starting value set here.
        ' Station components are used when given; otherwise the single radar macro is used.
        Dim radarMin As Integer = 40000
        If Not components Is Nothing Then
            '--- get radar info from station components
            For Each stationComponent As xml_node In components
                If stationComponent.Data("class") = "radar" Then
                    ' Disabled radar components count only when withDisabled is set.
                    If Not stationComponent.Data("enabled") AndAlso Not withDisabled Then Continue For
                    Dim stationRadarMacro As xml_node = GetMacro(CStr(stationComponent.Data("macro")))
                    If stationRadarMacro Is Nothing Then Continue For
                    Dim stationRadarRange As Integer = stationRadarMacro.Data("properties.radar.range")
                    If stationRadarRange > radarMin Then radarMin = stationRadarRange
                End If
            Next
        ElseIf Not radarMacro Is Nothing Then
            '--- get radar info from radar macro
            Dim stationRadarMacro As xml_node = GetMacro(radarMacro)
            If stationRadarMacro Is Nothing Then Return radarMin
            Dim stationRadarRange As Integer = stationRadarMacro.Data("properties.radar.range")
            If stationRadarRange > radarMin Then radarMin = stationRadarRange
        End If
        Return radarMin
    End Function

    '--- get formated build info
    Public Function GetBuildmoduleInfo(ByVal buildmoduleMacro As String) As String

        '--- get module build info
        If buildmoduleMacro Is Nothing Then Return Languages.GetText("{1001,39}")

        ' Only modules in Buildmodules are described; any other name, like a Nothing name, gives
        ' the "none" text.
        If Not Buildmodules.Contains(buildmoduleMacro) Then

            '--- no info
            Return Languages.GetText("{1001,39}")

        Else
            Dim buildmodule As xml_node = CType(Buildmodules.Item(buildmoduleMacro), xml_node)

            Dim buildClasses As String = Nothing
            ' Builder classes are preferred over equipment classes; each ship_s to ship_xl class
            ' adds its size text id after the caption id, and unknown classes add nothing.
            If Not buildmodule.Data("properties.builder.classes") Is Nothing Then
                buildClasses = CStr(buildmodule.Data("properties.builder.classes"))
            ElseIf Not buildmodule.Data("properties.equip.classes") Is Nothing Then
                buildClasses = CStr(buildmodule.Data("properties.equip.classes"))
            End If

            buildmoduleMacro = "{1001,6}:"
            If Not buildClasses Is Nothing Then
                For Each buildClass As String In buildClasses.Split(" ")
                    Select Case buildClass
                        Case "ship_s"
                            buildmoduleMacro &= " " & "{1001,51}"
                        Case "ship_m"
                            buildmoduleMacro &= " " & "{1001,50}"
                        Case "ship_l"
                            buildmoduleMacro &= " " & "{1001,49}"
                        Case "ship_xl"
                            buildmoduleMacro &= " " & "{1001,48}"
                    End Select
                Next
            End If
            ' The caption id and the size ids are joined into one string and handed to
            ' Languages.GetText in a single call.
            Return Languages.GetText(buildmoduleMacro)

        End If

    End Function

    ''' <summary>
    ''' Returns one {id, capacity} array per distinct capacity for the race, ordered by ascending
    ''' capacity, or Nothing when the race or the table is absent.
    ''' </summary>
    Public Function GetHabitations(ByVal race As String) As Collection

        If BuildGroups Is Nothing OrElse BuildGroups.Contains("habitations") = False Then Return Nothing

        If Not BuildGroups("habitations").Contains(race) Then Return Nothing

        '--- sort habitations by ascending capacity
        Dim habitationSort As Collection = CType(BuildGroups("habitations")(race), Collection)
        Dim habitationSortList As New SortedList(Of Integer, Object())
        ' Repeated capacities must be removed first because SortedList.Add rejects a duplicate
        ' key. For example, capacities 250, 500 and 250 keep the first 250 module and the 500
        ' module.
        habitationSort = NormalizeExpendingCollection(habitationSort, "capacity")
        For Each buildingModule As xml_node In habitationSort
            Dim moduleId As String = CStr(buildingModule.Data("id"))
            Dim capacity As Integer = CInt(buildingModule.Data("capacity"))
            habitationSortList.Add(capacity, {moduleId, capacity})
        Next

        '--- export sorted dictionary as sorted collection
        If habitationSortList.Count = 0 Then Return Nothing
        Dim habitationsCol As New Collection
        For Each item As KeyValuePair(Of Integer, Object()) In habitationSortList
            habitationsCol.Add(item.Value)
        Next

        Return habitationsCol

    End Function

    ''' <summary>
    ''' Works like GetHabitations, one level deeper: the list is chosen by race and then by the
    ''' exact cargo-tags string stored during loading.
    ''' </summary>
    Public Function GetStorages(ByVal race As String, ByVal transport As String) As Collection

        If BuildGroups Is Nothing OrElse BuildGroups.Contains("storages") = False Then Return Nothing

        If Not BuildGroups("storages").Contains(race) Then Return Nothing

        Dim storageGroup As Collection = CType(BuildGroups("storages")(race), Collection)
        If Not storageGroup.Contains(transport) Then Return Nothing

        storageGroup = CType(storageGroup(transport), Collection)
        ' Storage modules sharing a capacity are reduced to the first one before the SortedList is
        ' filled, for the same duplicate-key reason.
        storageGroup = NormalizeExpendingCollection(storageGroup, "capacity")
        Dim storageSortList As New SortedList(Of Integer, Object())
        For Each buildingModule As xml_node In storageGroup
            Dim moduleId As String = CStr(buildingModule.Data("id"))
            Dim capacity As Integer = CInt(buildingModule.Data("capacity"))
            storageSortList.Add(capacity, {moduleId, capacity})
        Next

        '--- export sorted dictionary as sorted collection
        If storageSortList.Count = 0 Then Return Nothing
        Dim storagesCol As New Collection
        For Each item As KeyValuePair(Of Integer, Object()) In storageSortList
            storagesCol.Add(item.Value)
        Next

        Return storagesCol

    End Function

    ''' <summary>
    ''' Keeps the first entry for each distinct value of param, in source order, keyed by that value
    ''' as a string; entries with no value are dropped, and missing arguments return source as is.
    ''' </summary>
    Private Function NormalizeExpendingCollection(ByVal source As Collection, ByVal param As String) As Collection

        If source Is Nothing Or param Is Nothing Then Return source

        '--- return unique entries
        Dim Unique As New Collection
        For Each entry As xml_node In source
            Dim value As String = CStr(entry.Data(param))
            If Not value Is Nothing AndAlso Not Unique.Contains(value) Then Unique.Add(entry, value)
        Next

        Return Unique

    End Function

End Module
