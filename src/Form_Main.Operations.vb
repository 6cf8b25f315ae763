Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports X4Builder.ui_items
Imports X4Builder.ui_draw
Imports X4Builder.ui_page
Imports X4Builder.ui_bar
Imports X4Builder.module_complex
Imports X4Builder.module_map

Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form

#Region "object properties"

    ''' <summary>
    ''' Page and bar controls declared WithEvents so this form can handle their events;
    ''' SetActiveComplex pushes the active complex and the selected item into each of them.
    ''' </summary>
    Private WithEvents mComplexBar As bar_Complex
    Private WithEvents mComplexList As page_ComplexList
    Private WithEvents mComplexProperties As page_ComplexProperies
    Private WithEvents mBuildCosts As page_BuildCosts
    Private WithEvents mWareList As page_WareList
    Private WithEvents mFactionList As page_FactionList
    Private WithEvents mFactionProperties As page_FactionProperties
    Private WithEvents mDiplomacyList As page_DiplomacyList
    Private WithEvents mDiplomacyProperties As page_DiplomacyProperties
    Private WithEvents mMap As page_Map

    ''' <summary>
    ''' The complex currently shown. SetActiveComplex clears its "selected" and "selected_station"
    ''' attributes before switching, so only one complex carries "selected" = True at a time through
    ''' that path.
    ''' </summary>
    Public mActiveComplex As xml_node

#End Region

#Region "operation thread"

    ''' <summary>
    ''' A single background operation shared by the auto-import timer, the open button and the
    ''' callers of OperationThread. taskOperation picks the case and taskOperationData holds that
    ''' case's array; both must be set before the thread starts.
    ''' </summary>
    Private taskOperationThread As Threading.Thread
    Private taskOperation As String
    ''' <summary>
    ''' Set True for the whole run of OperationThread. While it is True, a new OperationThread
    ''' returns at once and the auto-import tick starts nothing, so that request is dropped, not
    ''' queued.
    ''' </summary>
    Private taskOperationBlocked As Boolean
    ''' <summary>
    ''' Layout depends on the operation: "load" {file}, "save" {file, complex, saveAs}, "import"
    ''' {save file, target complex}, "expanding" {complex, item, expansion}.
    ''' </summary>
    Private taskOperationData As Object

#End Region

#Region "File change"

    'declare
    Private mFileWatcher As IO.FileSystemWatcher
    ''' <summary>
    ''' The complex that automatic imports write into. It is captured when watching starts, so
    ''' changing the active complex later does not retarget the import.
    ''' </summary>
    Public FileWatcherComplex As xml_node
    Public FileWatcherFile As String
    ''' <summary>
    ''' Non-Nothing only while a change is waiting to be imported; it doubles as the flag that
    ''' collapses a burst of file events into one import.
    ''' </summary>
    Private mFileWatcherTimer As Threading.Timer
    Private mTimeStart As Single

    'Define the event handlers.
    Private Sub FileWatcher_OnChanged(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        ' A single save usually raises several Changed or Renamed events. Only the first one arms
        ' the timer while mFileWatcherTimer is Nothing, and later events inside the wait are
        ' ignored.
        If (e.ChangeType = IO.WatcherChangeTypes.Changed Or e.ChangeType = IO.WatcherChangeTypes.Renamed) AndAlso mFileWatcherTimer Is Nothing Then
            ' Created with the callback only, so it does not fire until Change sets a due time.
            mFileWatcherTimer = New Threading.Timer(AddressOf FileWatcherTimer_Tick)
            mTimeStart = (Now.Second + (Now.Millisecond / 1000))
            ' Due in 1000 ms with period 0, so the tick runs once, one second after the first
            ' event, giving the game time to finish writing.
            mFileWatcherTimer.Change(1000, 0)
        End If
    End Sub

    Private Sub FileWatcher_OnDeleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
    End Sub

    ''' <summary>
    ''' Any watcher error ends automatic import completely, including any pending timer; the user
    ''' must choose the save file again to resume.
    ''' </summary>
    Private Sub FileWatcher_OnError(ByVal sender As Object, ByVal e As System.IO.ErrorEventArgs)
        FileWatcher_Release()
        FileWatcher_PrintException(e.GetException)
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. It disposes the one-shot timer and, when no operation is
    ''' running and a target complex is set, starts an "import" on a new STA thread with the en-us
    ''' culture, the same way the open button starts a load.
    ''' </summary>
    Private Sub FileWatcherTimer_Tick()

        ' FileWatcher_Release may have disposed and cleared the timer in the meantime, and then
        ' nothing is imported.
        If mFileWatcherTimer IsNot Nothing Then
            Dim time = (Now.Second + (Now.Millisecond / 1000)) - mTimeStart
            mFileWatcherTimer.Dispose()

            'import
            If mFileWatcher IsNot Nothing And taskOperationBlocked = False And FileWatcherComplex IsNot Nothing Then
                ' The watcher's filter is the save file's bare name (set when watching began), so
                ' directory plus filter rebuilds the full path.
                Dim fileName = mFileWatcher.Filter
                taskOperation = "import"
                taskOperationData = {mFileWatcher.Path & "\" & fileName, FileWatcherComplex}
                taskOperationThread = New Thread(AddressOf OperationThread)
                taskOperationThread.SetApartmentState(ApartmentState.STA)
                taskOperationThread.CurrentCulture = CultureInfo.GetCultureInfo("en-us")
                taskOperationThread.Start()
            End If
        End If

        ' Cleared in every case so the next file change can arm a new timer.
        mFileWatcherTimer = Nothing
    End Sub

    Private Sub FileWatcher_PrintException(ex As Exception)
        If ex IsNot Nothing Then
            FileWatcher_PrintException(ex.InnerException)
        End If
    End Sub

    ''' <summary>
    ''' Disposes the timer, detaches all four handlers before disposing the watcher, and resets the
    ''' auto-import flag and target. It is called from the auto-import button and from the watcher's
    ''' Error event.
    ''' </summary>
    Private Sub FileWatcher_Release()
        If mFileWatcherTimer IsNot Nothing Then
            mFileWatcherTimer.Dispose()
            mFileWatcherTimer = Nothing
        End If

        If mFileWatcher IsNot Nothing Then
            RemoveHandler mFileWatcher.Changed, AddressOf FileWatcher_OnChanged
            RemoveHandler mFileWatcher.Renamed, AddressOf FileWatcher_OnChanged
            RemoveHandler mFileWatcher.Deleted, AddressOf FileWatcher_OnDeleted
            RemoveHandler mFileWatcher.Error, AddressOf FileWatcher_OnError
            mFileWatcher.Dispose()
            mFileWatcher = Nothing
        End If

        ' Reset together with the target complex and file name so the bar shows the non-auto
        ' button again on the Update below.
        globalImportAuto = False
        FileWatcherComplex = Nothing
        FileWatcherFile = Nothing

        'update gui
        mComplexBar.Update()
    End Sub

#End Region

#Region "methods"

    ''' <summary>
    ''' Scroll bar of the page that last gained focus, taken from the sender in
    ''' mComplexList_GotFocus.
    ''' </summary>
    Private mActiveScroll As myVScrollBar

    ''' <summary>
    ''' Makes complex the active one and selects component inside it, or the complex itself when
    ''' component is Nothing. It then pushes the selection to the map, bar, lists, properties and
    ''' cost pages. A Nothing complex does nothing. complexUpdate forwards to complex.Update and
    ''' marks list groups for rebuild; updateMap False keeps the map unless it shows another
    ''' complex.
    ''' </summary>
    Private Sub SetActiveComplex(Optional complex As xml_node = Nothing, Optional complexUpdate As Boolean = False, Optional component As xml_node = Nothing, Optional updateMap As Boolean = True)
        Dim tSelectedComponent As xml_node
        Dim tItemKey As String
        Dim tSelectedItem As xml_node
        Dim tMapItem As xml_node

        ' Calls from OperationThread arrive off the UI thread and are re-entered through Invoke.
        ' Only complex is passed on, so the re-entered call runs with the other parameters at
        ' their defaults.
        If Me.InvokeRequired = False Then
            If complex IsNot Nothing Then

                Cursor = Cursors.WaitCursor

                If mActiveComplex IsNot Nothing Then
                    'selected_station will be reduntant if i save it
                    mActiveComplex("selected_station") = Nothing
                    'selected will not be saved
                    mActiveComplex("selected") = False
                End If


                'select item
                tSelectedItem = module_map.Galaxy
                tSelectedComponent = Nothing
                tItemKey = Nothing

                If complex IsNot Nothing Then

                    complex("selected") = True

                    'create complex view
                    If complex("universe") Is Nothing Then
                        ' Each complex lazily gets its own "universe" copy of the galaxy, added as
                        ' its last child node; it is the map item for that complex and the place
                        ' imports replace later.
                        Dim tmp As xml_node = module_map.CloneGalaxy(module_map.Galaxy, 0, True)
                        tmp.Name = "universe"
                        ' Back-reference used further down to tell whether the map already shows
                        ' this complex's universe.
                        tmp("complex") = complex("key")
                        complex.Nodes.Add(tmp, "universe", , complex.Nodes.Count)
                    End If

                    'select corresponding item
                    tSelectedItem = complex("universe")

                    'select stations
                    complex("selected_station") = Nothing
                    ' No component means the complex itself is the selection and no station is
                    ' marked.
                    If component Is Nothing Then
                        complex("selected_station") = Nothing
                        tSelectedComponent = complex
                        tItemKey = complex("key")
                    Else
                        ' For a non-station component, its parent is looked up among the player
                        ' stations. If the parent is not one of them, selected_station stays
                        ' Nothing but the component is still selected.
                        If component("class") = "station" Then
                            complex("selected_station") = component("key")
                        Else
                            'search station from complex who is parent of selected component
                            Dim Stations = GetPlayerStations(complex)
                            If Stations.Contains(component("parent")) Then
                                complex("selected_station") = Stations(component("parent"))("key")
                            End If
                        End If
                        tSelectedComponent = component
                        tItemKey = component("key")
                        ' complex.Update runs only when a component was given; selecting the bare
                        ' complex skips it.
                        complex.Update(complexUpdate)
                    End If

                End If

                ' Runs before the complex becomes active and before the pages below read it.
                Analyzer_Complex_Ships(complex, False)

                'set active
                mActiveComplex = complex

                'sync
                Application.DoEvents()

                'update map
                tMapItem = mMap.Item
                ' Forces a map refresh whenever the map shows a universe of another complex. For
                ' example, map on the universe with complex "a" and activating "b" sets updateMap
                ' True even if the caller passed False.
                If tMapItem IsNot Nothing AndAlso Not tMapItem("complex") = complex("key") Then
                    updateMap = True
                End If

                If updateMap Then
                    mMap.Item = tSelectedItem
                End If
                ' Runs on the selected item whether or not the map was refreshed.
                GetGalaxyAnalyzerMining(tSelectedItem)

                'update gui - bar
                mComplexBar.Complex = mActiveComplex

                'update gui - list
                If complexUpdate Then mComplexList.NeedUpdateGroups = True
                ' Pumps pending messages between groups of page updates so the UI repaints during
                ' a long switch.
                Application.DoEvents()

                'update gui - others
                mComplexList.SelectedItemKey = tItemKey
                mComplexProperties.Complex = mActiveComplex
                mComplexProperties.Item = tSelectedComponent
                mBuildCosts.Item = tSelectedComponent
                Application.DoEvents()
                mFactionList.Complex = complex
                mFactionProperties.Complex = complex
                ' The ware list gets the "player" node inside this complex's universe, not the
                ' complex.
                mWareList.Player = complex("universe.player")
                ' The diplomacy pages stand only where the game folder has diplomacy.
                If mDiplomacyList IsNot Nothing Then
                    mDiplomacyList.Complex = complex
                    mDiplomacyProperties.Complex = complex
                End If

                Cursor = Cursors.Default
            End If
        Else
            ' UploadData must match this method's first parameter, since the array holds one
            ' argument.
            Invoke(New UploadData(AddressOf SetActiveComplex), {complex})
        End If
    End Sub

    ''' <summary>
    ''' Runs the operation named by taskOperationData and taskOperation on its own thread. It blocks
    ''' further operations, drives the animator and status text, updates the pages, then clears the
    ''' task fields and unblocks. Load, save and import flash the taskbar when they end; expanding
    ''' does not.
    ''' </summary>
    Private Sub OperationThread()

        ' Without data there is nothing to run, and the fields stay as they are.
        If taskOperationBlocked = False And taskOperationData IsNot Nothing Then

            'block operations
            taskOperationBlocked = True

            'task performing
            Dim callNotification As Boolean = False
            Select Case taskOperation

                Case "load"
                    ' The progress lines below replace the "..." of a text with a step counter. A
                    ' text ending in "..." shows " 0/4" through " 4/4" as the load advances.
                    Dim complexFile As String = taskOperationData(0)

                    If complexFile IsNot Nothing Then
                        Dim stopwatch As New Stopwatch
                        Dim file As New FileInfo(complexFile)
                        Dim status As OperationStatus

                        Animator(AnimatorProcess.Processing, OperationStatus.Undefined)
                        SetOperationInfo(Replace(languages.GetText("{1001,7201}:"), "...", ""), file.Name, True)

                        ' Bar file buttons stay blocked until the end of this case, whether or not
                        ' the load succeeded.
                        mComplexBar.IOBlocked = True

                        'set as saved
                        mComplexList.ProcessingComplexKey = "new_new"

                        'backup information
                        status = OperationStatus.Canceled
                        ' Status starts as Canceled. Whatever it holds after ComplexLoad is what
                        ' the animator reports at the end, also when no complex is returned.
                        stopwatch.Start()

                        'update complex
                        Dim tmpComplex = ComplexLoad(status, complexFile)

                        If tmpComplex IsNot Nothing Then

                            'add to kernel
                            SetOperationInfo(Replace(languages.GetText("{1001,7201}:"), "...", ""), Replace(languages.GetText("{1001,7230}"), "...", " 0/4"), True)
                            ' Added under its own "key"; the list groups are rebuilt further down.
                            Complexes.Add(tmpComplex, tmpComplex("key"))

                            'analyze ships
                            SetOperationInfo(Replace(languages.GetText("{1001,7201}:"), "...", ""), Replace(languages.GetText("{1001,7230}"), "...", " 1/4"), True)
                            Analyzer_Complex_Ships(tmpComplex, True)

                            'update local map
                            If tmpComplex("universe") IsNot Nothing Then
                                SetOperationInfo(Replace(languages.GetText("{1001,7201}:"), "...", ""), Replace(languages.GetText("{1001,7230}"), "...", " 2/4"), True)
                                GalaxyUpdateSearchParams(tmpComplex("universe"), "")
                            End If

                            'update global map
                            SetOperationInfo(Replace(languages.GetText("{1001,7201}:"), "...", ""), Replace(languages.GetText("{1001,7230}"), "...", " 3/4"), True)
                            UpdatePlayerStations(tmpComplex, False)

                            'update gui
                            SetOperationInfo(Replace(languages.GetText("{1001,7201}:"), "...", ""), Replace(languages.GetText("{1001,7230}"), "...", " 4/4"), True)
                            mComplexList.NeedUpdateGroups = True
                            Animator(AnimatorProcess.Wait, OperationStatus.Undefined)
                            ' Called from this worker thread, so it goes through Invoke as
                            ' described in SetActiveComplex.
                            SetActiveComplex(tmpComplex, True)
                            SetOperationInfo(Replace(languages.GetText("{1001,7201}:"), "...", ""), file.Name, True)

                        End If

                        mComplexList.ProcessingComplexKey = Nothing
                        mComplexBar.IOBlocked = False
                        stopwatch.Stop()
                        Dim fileName = file.Name : file = Nothing
                        SetOperationInfo(Replace(languages.GetText("{1001,7201}:"), "...", ""), fileName, True)
                        Animator(AnimatorProcess.Result, status)
                        callNotification = True
                    End If

                Case "save"
                    Dim complexFile As String = taskOperationData(0)
                    ' The complex passed in is saved, not necessarily the active one.
                    Dim complex As xml_node = taskOperationData(1)
                    Dim complexSaveAs As Boolean = taskOperationData(2)
                    If complexFile IsNot Nothing Then
                        Dim stopwatch As New Stopwatch
                        Dim file As New FileInfo(complexFile)
                        Dim status As OperationStatus = OperationStatus.Undefined

                        Animator(AnimatorProcess.Processing, OperationStatus.Undefined)
                        SetOperationInfo(Replace(languages.GetText("{1001,401}:"), "...", ""), file.Name, True)

                        mComplexBar.IOBlocked = True

                        'set as saved
                        mComplexList.ProcessingComplexKey = complex("key")

                        'backup information
                        stopwatch.Start()
                        status = ComplexSave(complex, complexFile, complexSaveAs)
                        ' The complex is updated only on success, but the list is refreshed either
                        ' way so the processing mark disappears.
                        If status = OperationStatus.Successfully Then
                            complex.Update(False)
                        End If
                        mComplexList.Update()
                        mComplexList.ProcessingComplexKey = Nothing
                        mComplexBar.IOBlocked = False
                        stopwatch.Stop()
                        Dim fileName = file.Name : file = Nothing
                        SetOperationInfo(Replace(languages.GetText("{1001,401}:"), "...", ""), fileName, True)
                        Animator(AnimatorProcess.Result, status)
                        callNotification = True
                    End If

                ' Replaces the target complex's universe with one read from a game save. Virtual
                ' modules from the old universe are carried into the new one, and the old universe
                ' is disposed only after the complex has been reactivated on the new one.
                Case "import"
                    Dim saveFile As String = taskOperationData(0)
                    Dim toComplex As xml_node = taskOperationData(1)

                    If saveFile IsNot Nothing And toComplex IsNot Nothing Then

                        Dim stopwatch As New Stopwatch
                        Dim status As OperationStatus = OperationStatus.Canceled

                        'set as saved
                        mComplexList.ProcessingComplexKey = toComplex("key")

                        'import
                        Dim game As New GameImporter_Ships
                        AddHandler game.StatusUpdated, AddressOf StatusUpdated

                        'set animator
                        Dim file As New FileInfo(saveFile)
                        ' file comes from New just above, so this branch always runs.
                        If file IsNot Nothing Then
                            Animator(AnimatorProcess.Processing, OperationStatus.Undefined)
                            SetOperationInfo(languages.GetText("{1001,405}:"), file.Name, True)

                            mComplexBar.IOBlocked = True

                            'backup information
                            stopwatch.Start()
                            Dim newComplexUniv As xml_node
                            Dim newComplexUnivOld As xml_node

                            ' The parse uses one worker per logical processor. On failure it
                            ' returns Nothing and nothing in the complex changes.
                            newComplexUniv = game.ReadSaveGame(file.FullName, status, System.Environment.ProcessorCount)

                            If newComplexUniv IsNot Nothing Then
                                SetOperationInfo(languages.GetText("{1001,405}:"), Replace(languages.GetText("{1001,7230}"), "...", " 0/3"), True)

                                'import into complex universe node
                                newComplexUniv.Name = "universe"
                                ' Must run before the old universe is removed, because it reads
                                ' modules from toComplex("universe").
                                game.TransferVirualModules(toComplex("universe"), newComplexUniv)
                                newComplexUnivOld = toComplex.Nodes("universe")
                                If newComplexUnivOld IsNot Nothing Then
                                    toComplex.Nodes.Remove("universe")
                                End If
                                ' Same back-reference as in SetActiveComplex, so the map
                                ' recognises this universe as belonging to the complex.
                                newComplexUniv("complex") = toComplex("key")
                                toComplex.Nodes.Add(newComplexUniv, "universe", , toComplex.Nodes.Count)

                                SetOperationInfo(languages.GetText("{1001,405}:"), Replace(languages.GetText("{1001,7230}"), "...", " 1/3"), True)
                                'update global map
                                GalaxyUpdateSearchParams(newComplexUniv, "")

                                SetOperationInfo(languages.GetText("{1001,405}:"), Replace(languages.GetText("{1001,7230}"), "...", " 2/3"), True)
                                'update player stations
                                UpdatePlayerStations(toComplex, True)

                                SetOperationInfo(languages.GetText("{1001,405}:"), Replace(languages.GetText("{1001,7230}"), "...", " 3/3"), True)
                                'update gui
                                If toComplex("save_file") IsNot Nothing Then
                                    ' The complex is dropped from being tied to a save file once
                                    ' its content comes from an import.
                                    toComplex.Attributes.Remove("save_file")
                                End If
                                Animator(AnimatorProcess.Wait, OperationStatus.Undefined)
                                Call SetComplexUpdate(toComplex, 3600)
                                toComplex.Update(True)
                                Analyzer_Complex_Ships(toComplex, True)
                                mComplexList.NeedUpdateGroups = True
                                SetActiveComplex(toComplex, True)

                                'remove old universe
                                If newComplexUnivOld IsNot Nothing Then
                                    ' Disposed last, after the pages have been pointed at the new
                                    ' universe by SetActiveComplex.
                                    DisposeNode(newComplexUnivOld)
                                    newComplexUnivOld = Nothing
                                End If
                            End If
                            stopwatch.Stop()
                        End If
                        game = Nothing
                        mComplexList.ProcessingComplexKey = Nothing
                        mComplexBar.IOBlocked = False
                        ' Read before file is cleared so the result line still shows the save's
                        ' name.
                        Dim fileName As String = file.Name : file = Nothing
                        SetOperationInfo(languages.GetText("{1001,405}:"), fileName, True)
                        Animator(AnimatorProcess.Result, status)
                        callNotification = True
                    End If

                ' Applies an expansion to a station item and refreshes the list, properties and
                ' cost pages. It always reports success and does not flash the taskbar.
                Case "expanding"
                    Dim tComplex As xml_node = taskOperationData(0)
                    Dim tItem As xml_node = taskOperationData(1)
                    Dim tExpanding As xml_node = taskOperationData(2)

                    'change name
                    Dim tText As String = "{30188,24}" 'Expanding

                    Animator(AnimatorProcess.Processing, OperationStatus.Undefined)
                    SetOperationInfo(languages.GetText(tText) + "...", "", True)
                    mComplexBar.IOBlocked = True

                    'set as saved
                    mComplexList.ProcessingComplexKey = tComplex("key")
                    ' Together with ProcessingComplexKey it tells the list which complex is busy
                    ' and why; both are cleared after the update.
                    mComplexList.ProcessingOperation = "expanding"

                    'backup information
                    Dim stopwatch As New Stopwatch
                    stopwatch.Start()
                    SetStationExpanding(tItem, tExpanding)

                    Animator(AnimatorProcess.Wait, OperationStatus.Undefined)
                    SetOperationInfo(languages.GetText("{1001,7203}"), "", True)

                    'update gui
                    tComplex.Update(True)
                    mComplexList.Update()
                    mComplexProperties.Update()
                    mBuildCosts.Update()

                    'free objects
                    mComplexList.ProcessingComplexKey = Nothing
                    mComplexList.ProcessingOperation = Nothing
                    mComplexBar.IOBlocked = False

                    stopwatch.Stop()
                    SetOperationInfo(languages.GetText(tText), "", True)
                    Animator(AnimatorProcess.Result, OperationStatus.Successfully)
            End Select

            'restart operations
            taskOperation = Nothing
            taskOperationData = Nothing
            ' Forces a collection after each operation so large trees dropped by load or import
            ' are freed before the next one.
            GC.Collect()
            ' Unblocked only after the task fields are cleared, so a new request cannot find old
            ' data.
            taskOperationBlocked = False
            taskOperationThread = Nothing

            'modify taskbar icon
            If callNotification Then
                Dim hw As IntPtr
                hw = Process.GetCurrentProcess().MainWindowHandle
                ' Flashes the taskbar entry five times to signal that a long load, save or import
                ' has finished.
                WindowsApi.FlashWindow(hw, False, True, 5)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Dispatches on item, not buttonId. New complexes run on the UI thread, opening goes through
    ''' OperationThread, and the import buttons toggle global flags or start and stop the save-file
    ''' watcher.
    ''' </summary>
    Private Sub mComplexBar_ButtonClicked(buttonId As String, item As Object, button As MouseButtons) Handles mComplexBar.ButtonClicked
        Select Case item
            Case "complex_new"
                'animator
                Animator(AnimatorProcess.Wait, OperationStatus.Undefined)
                SetOperationInfo(languages.GetText("{1001,7203}"), "", True)

                'add new complex
                Dim newComplex As xml_node = ComplexClone(ComplexDefaults("complex"))
                Complexes.Add(newComplex, newComplex("key"))
                mComplexList.NeedUpdateGroups = True
                SetActiveComplex(newComplex)

                'animator
                SetOperationInfo(Nothing, Nothing, False)
                Animator(AnimatorProcess.None, OperationStatus.Undefined)

                'dispose old complex
                GC.Collect()

            Case "complex_open"
                'import item
                Dim file As String = ComplexBrowseOpenFile()

                'import item
                If file IsNot Nothing Then
                    ' Data must be set before the thread starts, since OperationThread reads it at
                    ' once.
                    taskOperationData = {file}
                    taskOperation = "load"
                    taskOperationThread = New Thread(AddressOf OperationThread)
                    taskOperationThread.SetApartmentState(ApartmentState.STA)
                    taskOperationThread.CurrentCulture = CultureInfo.GetCultureInfo("en-us")
                    taskOperationThread.Start()
                End If

            ' Each button pair toggles one flag: clicking the button of one state sets the flag to
            ' the other state, and the bar Update redraws the opposite button.
            Case "button_import_equip"
                globalImportEquipments = False
                mComplexBar.Update()
            Case "button_import_no_equip"
                globalImportEquipments = True
                mComplexBar.Update()

            Case "button_import_ships"
                globalImportShips = False
                mComplexBar.Update()
            Case "button_import_no_ships"
                globalImportShips = True
                mComplexBar.Update()

            Case "button_import_no_auto"
                'find save file
                Dim game As New GameImporter_Ships
                ' Passing Nothing has the importer choose the save file; a Nothing result means
                ' nothing was chosen and watching does not start.
                Dim saveFile As String = game.ImportSaveGame(Nothing)
                If saveFile IsNot Nothing Then
                    'auto import complex
                    Dim file As New FileInfo(saveFile)
                    ' Watches only that file name in its folder. No import runs now; the first one
                    ' follows the next change to the file.
                    mFileWatcher = New FileSystemWatcher(file.DirectoryName, file.Name)
                    AddHandler mFileWatcher.Changed, AddressOf FileWatcher_OnChanged
                    AddHandler mFileWatcher.Renamed, AddressOf FileWatcher_OnChanged
                    AddHandler mFileWatcher.Deleted, AddressOf FileWatcher_OnDeleted
                    AddHandler mFileWatcher.Error, AddressOf FileWatcher_OnError
                    mFileWatcher.IncludeSubdirectories = False
                    mFileWatcher.EnableRaisingEvents = True
                    globalImportAuto = True
                    ' The target is fixed to the complex active now; later changes are imported
                    ' into it until FileWatcher_Release.
                    FileWatcherComplex = mActiveComplex
                    FileWatcherFile = file.Name
                    mComplexBar.Update()
                End If

            Case "button_import_auto"
                'release watcher
                FileWatcher_Release()

        End Select
    End Sub

    Private Sub mComplexList_GotFocus(sender As Object) Handles mComplexList.GotFocus, mComplexProperties.GotFocus, mModulesList.GotFocus, mWareList.GotFocus
        Try
            ' sender is late bound. A sender without a Scroll member throws, and the active scroll
            ' is then cleared.
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

#End Region

End Class
