' Drives the main form's complex workflow: bar buttons create or open complexes, toggle import
' options and start or stop watching a game save file, and SetActiveComplex pushes the chosen
' complex into every list, property and map view. Long work runs on a background thread through
' OperationThread, which reads the shared fields taskOperation and taskOperationData and guards
' itself with taskOperationBlocked, so callers must fill those fields before starting the thread.
' Save-file watching feeds the same path: a change event arms a one-shot timer, and its tick
' queues an "import" operation for the watched file into the complex captured when watching began.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.IO.MemoryMappedFiles
Imports System.Security.Permissions
Imports System.IO.Compression

Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form

    Private Sub mComplexBar_ButtonClicked(buttonId As String, item As Object, button As Windows.Forms.MouseButtons) Handles mComplexBar.ButtonClicked
        ' The bar reports the clicked entry through item, so cases match on item, not on buttonId.
        Select Case item
            Case "complex_new"
                ' A new complex is built on the UI thread: the animator and status text show a
                ' wait state, and both are reset once the complex is active.
                Animator(ui_draw.AnimatorProcess.Wait, OperationStatus.Undefined)
                SetOperationInfo(Languages.GetText("{1001,7203}"), "", True)
                ' The new complex is a clone of the "complex" defaults node, so editing it leaves
                ' the defaults untouched; it is stored under its own "key" value.
                Dim newComplex As xml_node = ComplexClone(module_complex.ComplexDefaults("complex"))
                module_complex.Complexes.Add(newComplex, newComplex("key"))
                mComplexList.NeedUpdateGroups = True
                SetActiveComplex(newComplex)
                SetOperationInfo(Nothing, Nothing, False)
                Animator(ui_draw.AnimatorProcess.None, OperationStatus.Undefined)
                GC.Collect()
            Case "complex_open"
                ' A Nothing path means the browse dialog was dismissed, and nothing is queued.
                Dim file As String = module_complex.ComplexBrowseOpenFile()
                If file Is Nothing Then Exit Sub
                ' The shared fields are set before the thread starts because OperationThread reads
                ' them on entry and exits at once if taskOperationData is Nothing.
                taskOperationData = New String() {file}
                taskOperation = "load"
                taskOperationThread = New System.Threading.Thread(AddressOf OperationThread)
                ' The apartment state can only be set before Start, and the fixed en-us culture
                ' makes culture-sensitive parsing and formatting on that thread independent of the
                ' user's regional settings.
                taskOperationThread.SetApartmentState(System.Threading.ApartmentState.STA)
                taskOperationThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("en-us")
                taskOperationThread.Start()
            Case "button_import_equip"
                ' These four cases only set the import flags read elsewhere; mComplexBar.Update
                ' redraws the bar so it shows the new setting.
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
                Dim gameImporter As New GameImporter_Ships()
                ' A Nothing result means no save file was chosen, so no watcher is created.
                Dim file As String = gameImporter.ImportSaveGame(Nothing)
                If file IsNot Nothing Then
                    Dim fileInfo = New FileInfo(file)
                    ' The watcher filters on the exact file name in the file's directory, so only
                    ' changes to that one file raise events.
                    mFileWatcher = New FileSystemWatcher(fileInfo.DirectoryName, fileInfo.Name)

                    AddHandler mFileWatcher.Changed, AddressOf FileWatcher_OnChanged
                    AddHandler mFileWatcher.Renamed, AddressOf FileWatcher_OnChanged
                    AddHandler mFileWatcher.Deleted, AddressOf FileWatcher_OnDeleted
                    AddHandler mFileWatcher.Error, AddressOf FileWatcher_OnError

                    mFileWatcher.IncludeSubdirectories = False
                    mFileWatcher.EnableRaisingEvents = True
                    globalImportAuto = True
                    ' The complex active at this moment becomes the import target; later timer
                    ' ticks import into it even if another complex has been activated since.
                    FileWatcherComplex = mActiveComplex
                    FileWatcherFile = fileInfo.Name
                    mComplexBar.Update()
                End If
            Case "button_import_auto"
                ' Turning auto import off disposes the timer and watcher and clears the watched
                ' complex and file.
                FileWatcher_Release()
        End Select
    End Sub

    Private Sub mComplexList_GotFocus(sender As Object) Handles mComplexList.GotFocus
        Try
            ' sender is read late-bound; if it has no Scroll member the lookup throws and the
            ' active scroll is cleared instead.
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Makes complex the current one and refreshes every view. With component Nothing the complex
    ''' itself is selected; otherwise the component is selected and the station holding it is
    ''' recorded in "selected_station". Calls from a background thread are marshalled to the UI
    ''' thread through Invoke, passing only complex.
    ''' </summary>
    Private Sub SetActiveComplex(Optional ByVal complex As xml_node = Nothing, Optional ByVal complexUpdate As Boolean = False, Optional ByVal component As xml_node = Nothing, Optional ByVal updateMap As Boolean = True)
        If Me.InvokeRequired Then
            Me.Invoke(New UploadData(AddressOf SetActiveComplex), complex)
        Else
            If complex IsNot Nothing Then
                Me.Cursor = Cursors.WaitCursor
                ' The previous complex is deselected first so only one complex carries selected =
                ' True.
                If mActiveComplex IsNot Nothing Then
                    mActiveComplex("selected_station") = Nothing
                    mActiveComplex("selected") = False
                End If

                Dim galaxy As xml_node = module_map.Galaxy
                Dim item As xml_node = Nothing
                Dim itemKey As String = Nothing
                If complex IsNot Nothing Then
                    complex("selected") = True

                    ' A complex without a "universe" node gets a lazy copy of the global galaxy,
                    ' renamed "universe", tagged with the complex key and appended as the last
                    ' child, so the map always has a galaxy to show.
                    If complex("universe") Is Nothing Then
                        Dim clone As xml_node = module_map.CloneGalaxy(module_map.Galaxy, 0, True)
                        clone.Name = "universe"
                        clone("complex") = complex("key")
                        complex.Nodes.Add(clone, "universe", Nothing, complex.Nodes.Count)
                    End If

                    galaxy = complex("universe")
                    complex("selected_station") = Nothing
                    If component Is Nothing Then
                        complex("selected_station") = Nothing
                        item = complex
                        itemKey = complex("key")
                    Else
                        ' A station component records its own key; any other component records the
                        ' key of the player station whose entry in GetPlayerStations matches the
                        ' component's "parent". If no such station exists, selected_station stays
                        ' Nothing.
                        If component("class") = "station" Then
                            complex("selected_station") = component("key")
                        Else
                            Dim playerStations As Collection
                            playerStations = module_complex.GetPlayerStations(complex)
                            If playerStations.Contains(component("parent")) Then complex("selected_station") = playerStations.Item(component("parent"))("key")
                        End If
                        item = component
                        itemKey = component("key")
                        complex.Update(complexUpdate)
                    End If
                End If

                module_complex.Analyzer_Complex_Ships(complex, False)
                mActiveComplex = complex
                ' DoEvents between the heavy steps lets the form repaint and handle input during
                ' the switch.
                System.Windows.Forms.Application.DoEvents()

                Dim mapItem As xml_node = mMap.Item
                ' Even with updateMap False the map is reloaded when it shows another complex's
                ' galaxy; for example, if the map holds the universe of complex "A" and "B" is
                ' activated, updateMap becomes True and the map shows B's universe.
                If mapItem IsNot Nothing AndAlso Not mapItem("complex") = complex("key") Then updateMap = True
                If updateMap Then mMap.Item = galaxy
                module_map.GetGalaxyAnalyzerMining(galaxy)

                mComplexBar.Complex = mActiveComplex
                ' Only a complexUpdate request makes the list rebuild its groups.
                If complexUpdate Then mComplexList.NeedUpdateGroups = True
                System.Windows.Forms.Application.DoEvents()
                mComplexList.SelectedItemKey = itemKey

                mComplexProperties.Complex = mActiveComplex
                mComplexProperties.Item = item
                mBuildCosts.Item = item
                System.Windows.Forms.Application.DoEvents()

                mFactionList.Complex = complex
                mFactionProperties.Complex = complex

                mWareList.Player = complex("universe.player")
                mDiplomacyList.Complex = complex
                mDiplomacyProperties.Complex = complex
                Me.Cursor = Cursors.Default
            End If
        End If
    End Sub


#Region "Complex Load/Save/Expand"

    Private Sub OperationThread()
        ' Only one operation runs at a time: if another holds taskOperationBlocked, or no data was
        ' supplied, the thread ends without touching the shared fields.
        If taskOperationBlocked Or taskOperationData Is Nothing Then Exit Sub
        taskOperationBlocked = True

        Dim operationResult As Boolean = False
        Select Case taskOperation
            Case "load"
                Dim file As String = taskOperationData(0)
                If file Is Nothing Then Exit Select
                Dim stopwatch As New Stopwatch
                Dim fileInfo As New FileInfo(file)
                Dim complex As xml_node = Nothing
                ' result starts as Canceled and is passed to ComplexLoad; whatever it holds
                ' afterwards is shown by the final Animator call.
                Dim result As OperationStatus = OperationStatus.Canceled

                Animator(ui_draw.AnimatorProcess.Processing, OperationStatus.Undefined)
                SetOperationInfo(Replace(Languages.GetText("{1001,7201}:"), "...", ""), fileInfo.Name, True)
                mComplexBar.IOBlocked = True
                ' While loading, the list marks the literal key "new_new" as in progress, since
                ' the loaded complex has no entry yet.
                mComplexList.ProcessingComplexKey = "new_new"

                stopwatch.Start()
                complex = module_complex.ComplexLoad(result, file)
                ' The status steps 0/4 to 4/4 follow the post-load passes: register the complex,
                ' analyse ships, update universe search data if a universe exists, update player
                ' stations, then rebuild list groups and activate it.
                If complex IsNot Nothing Then
                    SetOperationInfo(Replace(Languages.GetText("{1001,7201}:"), "...", ""), Replace(Languages.GetText("{1001,7230}"), "...", " 0/4"), True)
                    module_complex.Complexes.Add(complex, complex("key"))

                    SetOperationInfo(Replace(Languages.GetText("{1001,7201}:"), "...", ""), Replace(Languages.GetText("{1001,7230}"), "...", " 1/4"), True)
                    module_complex.Analyzer_Complex_Ships(complex, True)
                    If complex("universe") IsNot Nothing Then
                        SetOperationInfo(Replace(Languages.GetText("{1001,7201}:"), "...", ""), Replace(Languages.GetText("{1001,7230}"), "...", " 2/4"), True)
                        module_map.GalaxyUpdateSearchParams(complex("universe"), "")
                    End If

                    SetOperationInfo(Replace(Languages.GetText("{1001,7201}:"), "...", ""), Replace(Languages.GetText("{1001,7230}"), "...", " 3/4"), True)
                    module_complex.UpdatePlayerStations(complex, False)

                    SetOperationInfo(Replace(Languages.GetText("{1001,7201}:"), "...", ""), Replace(Languages.GetText("{1001,7230}"), "...", " 4/4"), True)
                    mComplexList.NeedUpdateGroups = True
                    Animator(ui_draw.AnimatorProcess.Wait, OperationStatus.Undefined)

                    SetActiveComplex(complex, True)
                    SetOperationInfo(Replace(Languages.GetText("{1001,7201}:"), "...", ""), fileInfo.Name, True)
                End If
                mComplexList.ProcessingComplexKey = Nothing
                mComplexBar.IOBlocked = False
                stopwatch.Stop()
                SetOperationInfo(Replace(Languages.GetText("{1001,7201}:"), "...", ""), fileInfo.Name, True)
                fileInfo = Nothing
                Animator(ui_draw.AnimatorProcess.Result, result)
                ' operationResult is set whether or not loading succeeded, so the window flashes
                ' after failed loads too.
                operationResult = True

            Case "save"
                ' Save data holds the path, the complex and the overwrite flag in slots 0 to 2.
                Dim file As String = taskOperationData(0)
                Dim complex As xml_node = taskOperationData(1)
                Dim overwrite As Boolean = taskOperationData(2)
                If file Is Nothing Then Exit Select
                Dim stopwatch As New Stopwatch
                Dim fileInfo As New FileInfo(file)
                Dim result As OperationStatus = OperationStatus.Undefined

                Animator(ui_draw.AnimatorProcess.Processing, OperationStatus.Undefined)
                SetOperationInfo(Replace(Languages.GetText("{1001,401}:"), "...", ""), fileInfo.Name, True)
                mComplexBar.IOBlocked = True
                mComplexList.ProcessingComplexKey = complex("key")

                stopwatch.Start()
                result = ComplexSave(complex, file, overwrite)
                ' Only a successful save calls complex.Update(False); the list is refreshed in
                ' every case.
                If result = OperationStatus.Successfully Then complex.Update(False)
                mComplexList.Update()
                mComplexList.ProcessingComplexKey = Nothing
                mComplexBar.IOBlocked = False
                stopwatch.Stop()
                SetOperationInfo(Replace(Languages.GetText("{1001,401}:"), "...", ""), fileInfo.Name, True)
                fileInfo = Nothing
                Animator(ui_draw.AnimatorProcess.Result, result)
                operationResult = True

            Case "import"
                Dim file As String = taskOperationData(0)
                Dim complex As xml_node = taskOperationData(1)
                If file Is Nothing Or complex Is Nothing Then Exit Select
                Dim stopwatch As New Stopwatch
                Dim result As OperationStatus = OperationStatus.Canceled

                mComplexList.ProcessingComplexKey = complex("key")
                Dim gameImporter As New GameImporter_Ships()
                AddHandler gameImporter.StatusUpdated, AddressOf StatusUpdated

                Dim fileInfo As New FileInfo(file)
                If fileInfo IsNot Nothing Then
                    Animator(ui_draw.AnimatorProcess.Processing, OperationStatus.Undefined)
                    SetOperationInfo(Languages.GetText("{1001,405}:"), fileInfo.Name, True)
                    mComplexBar.IOBlocked = True

                    stopwatch.Start()
                    ' The processor count is passed to ReadSaveGame with the path; a Nothing
                    ' galaxy skips the replacement and leaves the complex unchanged.
                    Dim file_galaxy As xml_node = gameImporter.ReadSaveGame(fileInfo.FullName, result, Environment.ProcessorCount)
                    If file_galaxy IsNot Nothing Then
                        SetOperationInfo(Languages.GetText("{1001,405}:"), Replace(Languages.GetText("{1001,7230}"), "...", " 0/3"), True)
                        file_galaxy.Name = "universe"

                        ' Virtual modules are transferred from the current universe into the
                        ' imported galaxy before the current one is detached, since afterwards it
                        ' is no longer under the complex.
                        gameImporter.TransferVirualModules(complex("universe"), file_galaxy)
                        Dim current_galaxy As xml_node = complex.Nodes.Item("universe")
                        If current_galaxy IsNot Nothing Then complex.Nodes.Remove("universe")

                        file_galaxy("complex") = complex("key")
                        ' The imported galaxy replaces the old universe under the same name and is
                        ' tagged with the complex key, which SetActiveComplex compares against the
                        ' map item.
                        complex.Nodes.Add(file_galaxy, "universe", Nothing, complex.Nodes.Count)

                        SetOperationInfo(Languages.GetText("{1001,405}:"), Replace(Languages.GetText("{1001,7230}"), "...", " 1/3"), True)
                        module_map.GalaxyUpdateSearchParams(file_galaxy, "")

                        SetOperationInfo(Languages.GetText("{1001,405}:"), Replace(Languages.GetText("{1001,7230}"), "...", " 2/3"), True)
                        module_complex.UpdatePlayerStations(complex, True)

                        SetOperationInfo(Languages.GetText("{1001,405}:"), Replace(Languages.GetText("{1001,7230}"), "...", " 3/3"), True)
                        ' After the universe is replaced, the save_file attribute is dropped from
                        ' the complex.
                        If complex("save_file") IsNot Nothing Then complex.Attributes.Remove("save_file")

                        Animator(ui_draw.AnimatorProcess.Wait, OperationStatus.Undefined)
                        module_complex.SetComplexUpdate(complex, 3600.0F)
                        complex.Update(True)
                        module_complex.Analyzer_Complex_Ships(complex, True)
                        mComplexList.NeedUpdateGroups = True
                        SetActiveComplex(complex, True)

                        ' The old galaxy is disposed only after SetActiveComplex has pointed the
                        ' map and views at the new universe, so no view is left holding the
                        ' disposed node.
                        If current_galaxy IsNot Nothing Then
                            module_xml.DisposeNode(current_galaxy)
                            current_galaxy = Nothing
                        End If
                    End If
                    stopwatch.Stop()
                End If
                gameImporter = Nothing
                mComplexList.ProcessingComplexKey = Nothing
                mComplexBar.IOBlocked = False
                Dim fileName As String = fileInfo.Name
                fileInfo = Nothing
                SetOperationInfo(Languages.GetText("{1001,405}:"), fileName, True)
                Animator(ui_draw.AnimatorProcess.Result, result)
                operationResult = True

            Case "expanding"
                ' Expanding data holds the complex, the selected station and the structure in
                ' slots 0 to 2.
                Dim activeComplex As xml_node = taskOperationData(0)
                Dim selectedStation As xml_node = taskOperationData(1)
                Dim [structure] As xml_node = taskOperationData(2)
                Dim titlePrefix As String = "{30188,24}"

                Animator(ui_draw.AnimatorProcess.Processing, OperationStatus.Undefined)
                SetOperationInfo(Languages.GetText(titlePrefix) & "...", "", True)
                mComplexBar.IOBlocked = True
                mComplexList.ProcessingComplexKey = activeComplex("key")
                mComplexList.ProcessingOperation = "expanding"

                Dim stopwatch As New Stopwatch
                stopwatch.Start()
                ' The station is expanded before the complex is updated, so the list, properties
                ' and build costs redraw from the expanded state; this case always reports
                ' success.
                module_Station.SetStationExpanding(selectedStation, [structure])
                Animator(ui_draw.AnimatorProcess.Wait, OperationStatus.Undefined)

                SetOperationInfo(Languages.GetText("{1001,7203}"), "", True)
                activeComplex.Update(True)
                mComplexList.Update()
                mComplexProperties.Update()
                mBuildCosts.Update()
                mComplexList.ProcessingComplexKey = Nothing
                mComplexList.ProcessingOperation = Nothing
                mComplexBar.IOBlocked = False

                stopwatch.Stop()
                Dim info As String = ""
                SetOperationInfo(Languages.GetText(titlePrefix), info, True)
                Animator(ui_draw.AnimatorProcess.Result, OperationStatus.Successfully)

        End Select

        ' Shared fields are cleared before taskOperationBlocked is released, so the next operation
        ' starts from empty state.
        taskOperation = Nothing
        taskOperationData = Nothing
        GC.Collect()
        taskOperationBlocked = False
        taskOperationThread = Nothing
        ' The window flashes only when a case ran past its early exits; a blocked or empty start
        ' leaves operationResult False.
        If operationResult Then WindowsApi.FlashWindow(Diagnostics.Process.GetCurrentProcess().MainWindowHandle, False, True, 5)
    End Sub
#End Region

#Region "Complex Missions"

#End Region

#Region "File Watcher"
    ''' <summary>
    ''' A watcher error stops auto import entirely; watching resumes only when the user starts it
    ''' again.
    ''' </summary>
    Private Sub FileWatcher_OnError(ByVal sender As Object, ByVal e As ErrorEventArgs)
        FileWatcher_Release()
        FileWatcher_PrintException(e.GetException())
    End Sub

    Private Sub FileWatcher_OnDeleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
    End Sub

    ''' <summary>
    ''' Runs on a timer thread about one second after the first change event. The import is queued
    ''' only if the watcher still exists, no operation is running and a target complex is set;
    ''' otherwise this change is dropped.
    ''' </summary>
    Private Sub FileWatcherTimer_Tick()
        If mFileWatcherTimer Is Nothing Then Exit Sub
        Dim secondsEnd As Single = Now.Second + Now.Millisecond / 1000
        Dim secondsDiff As Single = secondsEnd - mTimeStart

        mFileWatcherTimer.Dispose()
        If mFileWatcher IsNot Nothing And Not taskOperationBlocked And FileWatcherComplex IsNot Nothing Then
            Dim fileName As String = mFileWatcher.Filter
            taskOperation = "import"
            ' The import path is rebuilt from the watcher's directory and its file-name filter.
            taskOperationData = {mFileWatcher.Path & "\" & fileName, FileWatcherComplex}

            taskOperationThread = New System.Threading.Thread(AddressOf OperationThread)
            taskOperationThread.SetApartmentState(System.Threading.ApartmentState.STA)
            taskOperationThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("en-us")
            taskOperationThread.Start()
        End If
        ' Clearing the timer lets the next change event arm a new one-shot timer.
        mFileWatcherTimer = Nothing
    End Sub
    Private Sub FileWatcher_PrintException(ByVal ex As Exception)
        If ex Is Nothing Then Exit Sub
        ' Each exception in the InnerException chain is visited until a Nothing one ends the
        ' recursion.
        FileWatcher_PrintException(ex.InnerException)
    End Sub
    ''' <summary>
    ''' Safe to call repeatedly: each part checks for Nothing before disposing. Handlers are removed
    ''' before Dispose so the released watcher raises no more callbacks into the form.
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
        globalImportAuto = False
        FileWatcherComplex = Nothing
        FileWatcherFile = Nothing
        mComplexBar.Update()
    End Sub
#End Region

#Region "BuildCosts"


#End Region
#Region "File watcher"

    Private Sub FileWatcher_OnChanged(sender As Object, e As FileSystemEventArgs)
        ' The Changed and Renamed handlers both route here, and only those change types arm the
        ' timer.
        If e.ChangeType = IO.WatcherChangeTypes.Changed Or e.ChangeType = IO.WatcherChangeTypes.Renamed Then
            ' Debounce: while a timer is pending, further events are ignored, so several writes
            ' collapse into one import. For example, writes at 0 ms, 300 ms and 800 ms arm one
            ' timer at 0 ms that fires about 1000 ms later.
            If mFileWatcherTimer Is Nothing Then
                mFileWatcherTimer = New System.Threading.Timer(AddressOf FileWatcherTimer_Tick)
                mTimeStart = Now.Second + Now.Millisecond / 1000
                ' A due time of 1000 ms with period 0 makes the timer fire once.
                mFileWatcherTimer.Change(1000, 0)
            End If
        End If
    End Sub

#End Region

End Class
