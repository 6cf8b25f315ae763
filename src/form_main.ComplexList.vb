Imports DDS
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar

Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Handles every button in the complex list. The buttonId picks the branch. The item is usually
    ''' an xml_node (complex, station or module), but group clearing passes an Object() array
    ''' instead. Each branch edits the node tree, recalculates stations before the complex, and then
    ''' points the side panels (properties, build costs, map, faction and diplomacy views) at a node
    ''' that still exists. Long work (saving, importing, expanding) is only prepared here and handed
    ''' to OperationThread on a new thread. Every path that leaves through Exit Select still reaches
    ''' the GC.Collect at the end.
    ''' </summary>
    Private Sub mComplexList_ButtonClicked(ByVal buttonId As String, ByVal item As Object, ByVal button As System.Windows.Forms.MouseButtons)
        Select Case buttonId
            Case "button_copy"
                ' Only the "station" class copies a whole station. Every other class reaching this
                ' button is treated as a single module copied into its own parent station.
                If item("class") = "station" Then
                    ' Looks up the complex that owns the source station. If the station belongs to
                    ' no complex, nothing is copied.
                    Dim complex As xml_node = GetComplexByStationKey(item("key"))
                    If complex Is Nothing Then
                        Exit Select
                    End If
                    mActiveComplex = complex

                    Dim stationCopy As xml_node = DirectCast(item, xml_node)
                    ' The copy is built on a fresh station node rather than a clone, so the copy
                    ' gets its own keys. Only modules, their sub-connections and workexist are
                    ' carried over from the source.
                    Dim station As xml_node = GetNewStation()

                    If stationCopy("connections") IsNot Nothing Then
                        For Each modulesCopy As xml_node In stationCopy("connections").Nodes
                            ' Each module is re-added from its macro, so the new module gets fresh
                            ' keys and computed data. Its child connections are copied separately
                            ' below.
                            Dim moduleBase As xml_node = StationAddConnection(station, modulesCopy("macro"), -1, False, True, True, 1)
                            Dim moduleBaseCon As xml_node = modulesCopy("connections")

                            If moduleBaseCon IsNot Nothing Then
                                Dim conNode As New xml_node("connections")
                                For Each x As xml_node In moduleBaseCon.Nodes
                                    Dim clone As xml_node = x.Clone(True, True)
                                    ' The state, hull and mode attributes are stripped so the copy
                                    ' does not inherit the runtime condition of the source module.
                                    clone.RemoveAttributes("state", "hull", "mode")
                                    ' Children are keyed by their "connection" attribute. If Nodes
                                    ' is a VB Collection, two children with the same connection
                                    ' value would make Add throw.
                                    conNode.Nodes.Add(clone, clone("connection"))
                                Next
                                moduleBase.Nodes.Add(conNode)
                            End If
                        Next
                    End If
                    ' Carrying workexist over gives the copy the same workforce value as the
                    ' source station.
                    If stationCopy("workexist") IsNot Nothing Then
                        station("workexist") = stationCopy("workexist")
                    End If
                    ' The station is attached before the complex Update, so the complex totals
                    ' include the copy.
                    ComplexAddStation(mActiveComplex, station)
                    mActiveComplex.Update(True)
                    mComplexBar.Complex = mActiveComplex
                    ' Opens the new station's group in the list and makes it the current item in
                    ' properties and build costs.
                    mComplexList.OpenStationGroup(station)

                    mComplexProperties.Item = station
                    mBuildCosts.Item = station
                Else
                    Dim moduleCopy As xml_node = DirectCast(item, xml_node)
                    ' For a module, the "parent" attribute holds the owning station's key. If that
                    ' station can no longer be found, the copy is abandoned.
                    Dim station As xml_node = ComplexGetStationByKey(moduleCopy("parent"))
                    If station Is Nothing Then
                        Exit Select
                    End If

                    ' Differs from the station copy above only in the second Boolean passed to
                    ' StationAddConnection. The sub-connections are copied the same way.
                    Dim contentBase As xml_node = StationAddConnection(station, moduleCopy("macro"), -1, True, True, True, 1)
                    Dim contentConnections As xml_node = moduleCopy("connections")
                    If contentConnections IsNot Nothing Then
                        Dim conNode As New xml_node("connections")
                        For Each x As xml_node In contentConnections.Nodes
                            Dim clone As xml_node = x.Clone(True, True)
                            clone.RemoveAttributes("state", "hull", "mode")
                            conNode.Nodes.Add(clone, clone("connection"))
                        Next
                        contentBase.Nodes.Add(conNode)
                    End If

                    ' The station is recalculated before its complex, because the complex Update
                    ' works from the station's results.
                    StationUpdate(station, True, True, True)
                    Dim ownerComplex As xml_node = GetComplexByStationKey(station("key"))
                    If ownerComplex IsNot Nothing Then ownerComplex.Update(True)

                    ' Refreshes the group signs for this station and redraws the list, properties
                    ' and build costs without changing their selected items.
                    mComplexList.UpdateStationGroupsSigns(station)
                    mComplexList.Update()
                    mComplexProperties.Update()
                    mBuildCosts.Update()
                End If
            Case "button_remove"
                If item Is Nothing Then
                    Exit Select
                End If

                If TypeOf item Is xml_node Then
                    Select Case item("class")
                        Case "complex"
                            'КОМПЛЕКС УДАЛЯЕТСЯ
                            Dim complexKey As String = item("key")
                            ' A file watcher bound to this complex is released first, so it cannot
                            ' react to a file of a complex that no longer exists.
                            If Not IsNothing(FileWatcherComplex) Then
                                If FileWatcherComplex("key") = complexKey Then
                                    FileWatcher_Release()
                                End If
                            End If
                            ' Complexes is keyed by the complex key. The Contains check keeps
                            ' Remove from failing when the key is absent.
                            If Complexes.Contains(complexKey) Then
                                Complexes.Remove(complexKey)
                            End If

                            ' Every panel that still references the removed complex is cleared or
                            ' redirected below. This keeps DisposeNode at the end from leaving any
                            ' view pointing at a disposed node.
                            mActiveComplex = Nothing

                            If mComplexList.SelectedItemKey = item("key") Then
                                mComplexList.SelectedItemKey = Nothing
                            End If
                            mComplexList.Update()

                            If mComplexBar.Complex IsNot Nothing AndAlso mComplexBar.Complex("key") = item("key") Then
                                mComplexBar.Complex = Nothing
                            End If

                            ' When properties show the complex itself, both Complex and Item are
                            ' cleared. Otherwise only an Item whose key matches the complex is
                            ' cleared.
                            If mComplexProperties.Complex IsNot Nothing AndAlso mComplexProperties.Complex("key") = item("key") Then
                                mComplexProperties.Complex = Nothing
                                mComplexProperties.Item = Nothing
                            ElseIf mComplexProperties.Item IsNot Nothing AndAlso mComplexProperties.Item("key") = item("key") Then
                                mComplexProperties.Item = Nothing
                            End If

                            mBuildCosts.Item = Nothing

                            ' A map showing this complex falls back to the Galaxy node.
                            If mMap.Item IsNot Nothing AndAlso mMap.Item("complex") = complexKey Then
                                mMap.Item = Galaxy
                            End If

                            If mFactionProperties.Complex IsNot Nothing AndAlso mFactionProperties.Complex("key") = complexKey Then
                                mFactionProperties.Complex = Nothing
                            End If
                            If mFactionList.Complex IsNot Nothing AndAlso mFactionList.Complex("key") = complexKey Then
                                mFactionList.Complex = Nothing
                            End If

                            If mDiplomacyProperties.Complex IsNot Nothing AndAlso mDiplomacyProperties.Complex("key") = complexKey Then
                                mDiplomacyProperties.Complex = Nothing
                            End If
                            ' This check is not tied to complexKey: any diplomacy item of class
                            ' "npc" is cleared whichever complex is removed.
                            If mDiplomacyProperties.DiplomacyItem IsNot Nothing AndAlso mDiplomacyProperties.DiplomacyItem("class") = "npc" Then
                                mDiplomacyProperties.DiplomacyItem = Nothing
                            End If
                            If mDiplomacyList.Complex IsNot Nothing AndAlso mDiplomacyList.Complex("key") = complexKey Then
                                mDiplomacyList.Complex = Nothing
                            End If

                            ' Disposal comes last, after every reference to the complex has been
                            ' dropped.
                            DisposeNode(item)
                        Case "station"
                            'СТАНЦИЯ УДАЛЯЕТСЯ
                            Dim complex As xml_node = GetComplexByStationKey(item("key"))
                            Dim station As xml_node = item
                            If complex Is Nothing Then
                                Exit Select
                            End If
                            Dim stationRemoved As Boolean = False
                            ' A String parent means the station sits directly in the complex's
                            ' "connections.stations" list under its key. An xml_node parent means
                            ' it is placed in a map zone, found through the chain station →
                            ' cluster → sector.
                            If TypeOf station("parent") Is String Then
                                With station
                                    If complex("connections.stations").Nodes.Contains(station("key")) Then
                                        complex("connections.stations").Nodes.Remove(station("key"))
                                        stationRemoved = True
                                    End If
                                End With
                            ElseIf TypeOf station("parent") Is xml_node Then
                                Dim cluster As xml_node = DirectCast(station("parent"), xml_node)
                                Dim sector As xml_node = DirectCast(cluster("parent"), xml_node)

                                If sector("connections.zones") IsNot Nothing Then
                                    ' A placed station counts as removed only if its cluster's
                                    ' name is listed in the sector's zones. If the sector has no
                                    ' zones, nothing is removed.
                                    stationRemoved = sector("connections.zones").Nodes.Contains(cluster("name"))
                                Else
                                    stationRemoved = False
                                End If

                                If stationRemoved Then

                                    ' The sector's cached map search and analyzer data are dropped
                                    ' along with the zone, so they are rebuilt without this
                                    ' station.
                                    If sector("map.search") IsNot Nothing Then sector("map").RemoveSubNodes("search")
                                    sector("connections.zones").Nodes.Remove(cluster("name"))

                                    If sector("analyzer") IsNot Nothing Then sector.RemoveSubNodes("analyzer")

                                    ' Two levels above the sector is the node whose cached
                                    ' "analyzer.stations" list must also be discarded.
                                    Dim analyzer As xml_node = sector("parent")("parent")
                                    If analyzer("analyzer.stations") IsNot Nothing Then
                                        analyzer("analyzer").RemoveSubNodes("stations")
                                    End If
                                End If
                            End If

                            ' If the station was not found in either place, the branch stops
                            ' before any selection or panel is touched and before the node is
                            ' disposed.
                            If Not stationRemoved Then Exit Select

                            If complex("selected_station") = station("key") Then
                                complex("selected_station") = Nothing
                            End If

                            ' Dropping the cached playerStationsCount makes it be recomputed on
                            ' the next complex update.
                            If complex("analyzer.playerStationsCount") IsNot Nothing Then
                                complex("analyzer").Attributes.Remove("playerStationsCount")
                            End If


                            mActiveComplex = complex

                            ' If properties show a production module of this station, or the
                            ' station itself, they switch to the complex so no removed node stays
                            ' on screen.
                            If mComplexProperties.Item IsNot Nothing Then
                                If mComplexProperties.Item("class") = "production" Then
                                    If mComplexProperties.Item("parent") = station("key") Then
                                        mComplexProperties.Item = mActiveComplex
                                    End If
                                ElseIf mComplexProperties.Item("key") = station("key") Then
                                    mComplexProperties.Item = mActiveComplex
                                End If
                            End If

                            ' SetComplexUpdate is called on the complex before its Update(True)
                            ' recalculation.
                            SetComplexUpdate(mActiveComplex, 3600.0F)
                            mActiveComplex.Update(True)

                            ' The list groups are flagged for rebuilding, because a whole station
                            ' left the complex.
                            mComplexList.NeedUpdateGroups = True

                            ' A selection on the removed station moves up to its complex.
                            If mComplexList.SelectedItemKey = station("key") Then
                                mComplexList.SelectedItemKey = complex("key")
                            End If
                            mComplexList.Update()

                            If mBuildCosts.Item IsNot Nothing AndAlso mBuildCosts.Item("key") = station("key") Then
                                mBuildCosts.Item = Nothing
                            End If

                            ' A map showing this complex is reset to the complex's universe node.
                            If mMap IsNot Nothing AndAlso mMap.Item IsNot Nothing Then
                                If mMap.Item("complex") = complex("key") Then
                                    mMap.Item = complex("universe")
                                End If
                            End If

                            DisposeNode(station)
                        Case "production", "habitation", "storage", "dock", "defencemodule", "buildmodule", "welfaremodule"
                            'МОДУЛЬ УДАЛЯЕТСЯ
                            Dim parentComplex As xml_node = Nothing
                            Dim parentStation As xml_node = Nothing
                            ' The search covers all player stations of all complexes and does not
                            ' stop at the first hit. If two stations shared the parent key, the
                            ' last one found would win.
                            For Each complex As xml_node In Complexes
                                For Each station As xml_node In GetPlayerStations(complex)
                                    If station("key") = item("parent") Then
                                        parentComplex = complex
                                        parentStation = station
                                    End If
                                Next
                            Next

                            If parentComplex IsNot Nothing And parentStation IsNot Nothing Then
                                Dim bIndex As Integer = 0
                                ' Connection nodes are indexed from 1, as in a VB Collection. A
                                ' bIndex left at 0 means the module is not in its parent station,
                                ' and the branch exits.
                                For bi As Integer = 1 To parentStation("connections").Nodes.Count
                                    If parentStation("connections").Nodes(bi)("key") = item("key") Then
                                        bIndex = bi
                                        Exit For
                                    End If
                                Next
                                If bIndex <= 0 Then Exit Select
                                ' The module node is kept after its removal from the collection,
                                ' so it can be disposed once the panels are updated.
                                Dim contentBase As xml_node = parentStation("connections").Nodes(bIndex)

                                'подсчет рабочей силы
                                parentStation("connections").Nodes.Remove(bIndex)

                                ' workexist becomes the station's workforce need minus the removed
                                ' module's workforce_max, floored at 0. Example: need 50, max 30
                                ' gives 20. Need 20, max 30 gives −10, clamped to 0.
                                Dim baseNeedWorkforce As Integer = parentStation("calculator.workforces.need")
                                Dim baseMaxWorkforce As Integer = item("workforce_max")
                                Dim baseDiffWorkforce As Integer = baseNeedWorkforce - baseMaxWorkforce
                                If baseDiffWorkforce < 0 Then
                                    baseDiffWorkforce = 0
                                End If
                                ' When the difference is 0 and the station still has habitation
                                ' modules, workexist is set to 10 instead of 0.
                                If baseDiffWorkforce = 0 Then
                                    'принудительно восполняем рабочую силу для станции
                                    If StationHasHabitations(parentStation) Then
                                        baseDiffWorkforce = 10
                                    End If
                                End If
                                parentStation("workexist") = baseDiffWorkforce

                                ' The parent station is recalculated with the module gone before
                                ' the active complex is updated.
                                StationUpdate(parentStation, True, True, True)

                                'обновление комплекса
                                parentComplex.Update(True)

                                ' Properties or a list selection on the removed module move to its
                                ' parent station.
                                If mComplexProperties.Item IsNot Nothing Then
                                    If mComplexProperties.Item("key") = item("key") Then
                                        mComplexProperties.Item = parentStation
                                    End If
                                End If
                                If mComplexList.SelectedItemKey IsNot Nothing Then
                                    If mComplexList.SelectedItemKey = item("key") Then
                                        mComplexList.SelectedItemKey = parentStation("key")
                                    End If
                                End If
                                mComplexList.Update()

                                ' Build costs showing the module are cleared. Otherwise they are
                                ' only refreshed for the current item.
                                If mBuildCosts.Item IsNot Nothing AndAlso mBuildCosts.Item("key") = item("key") Then
                                    mBuildCosts.Item = Nothing
                                Else
                                    mBuildCosts.Update()
                                End If

                                DisposeNode(contentBase)
                            End If
                    End Select
                ElseIf TypeOf item Is Object() Then
                    'ОЧИСТКА СПИСКА ГРУППИРОВКИ

                    Dim groupItem As xml_node = item(0).Tag
                    ' For group clearing, item(0).Tag is the group node and item(1) is the station
                    ' that owns the group.
                    Dim groupStation As xml_node = item(1)

                    ' These Returns leave the method directly, so the GC.Collect at the end is
                    ' skipped on these paths.
                    If groupItem Is Nothing Or groupStation Is Nothing Then Return
                    If groupStation("connections") Is Nothing Then Return

                    Dim groupItemId As String = groupItem("id")
                    Dim contentList As Microsoft.VisualBasic.Collection = groupStation("connections").Nodes
                    Dim contentRemoves As New Microsoft.VisualBasic.Collection
                    'создаем список на удаление
                    For Each contentBase As xml_node In contentList
                        ' Only modules marked virtual = 1 are cleared, so real modules in the same
                        ' group are kept.
                        If Not contentBase("virtual") = 1 Then Continue For

                        ' A module belongs to the group through its list_group attribute if it has
                        ' one, otherwise through its class. Either must equal the group's id.
                        If contentBase("list_group") IsNot Nothing Then
                            If contentBase("list_group") <> groupItemId Then Continue For
                        Else
                            If contentBase("class") <> groupItemId Then Continue For
                        End If

                        ' Matches are collected first and removed in a second loop, because
                        ' removing from a Collection while For Each enumerates it would break the
                        ' loop.
                        contentRemoves.Add(contentBase)
                    Next

                    'удаляем из списка
                    For Each contentBase As xml_node In contentRemoves
                        ' Each match is removed from the station's connections by its key and then
                        ' disposed.
                        contentList.Remove(contentBase("key"))
                        DisposeNode(contentBase)
                    Next

                    StationUpdate(groupStation, True, True, True)

                    'обновление списков
                    mComplexList.SelectedItemKey = groupStation("key")
                    mComplexList.Update()

                    'выравниваем данные на PROPERTIES BUILDCOST
                    mComplexProperties.Item = groupStation
                    mBuildCosts.Item = groupStation
                End If
            Case "button_add"
                If item Is Nothing Then Exit Select
                If item("class") = "complex" Then
                    'ДОБАВЛЯЕМ СТАНЦИЮ В ПУСТОЙ КОМПЛЕКС

                    If mActiveComplex IsNot Nothing Then
                        ' The previous active complex is deselected first, so only one complex is
                        ' marked selected at a time.
                        mActiveComplex("selected_station") = Nothing
                        mActiveComplex("selected") = False
                    End If
                    mActiveComplex = DirectCast(item, xml_node)
                    ' ComplexAddNewStation creates the station inside the complex. It then becomes
                    ' the open group and the current item, as with a copied station.
                    Dim station As xml_node = ComplexAddNewStation(mActiveComplex)
                    mActiveComplex.Update(True)
                    mComplexBar.Complex = mActiveComplex
                    mComplexList.OpenStationGroup(station)

                    mComplexProperties.Item = station
                    mBuildCosts.Item = station
                End If
            Case "button_save", "button_save_as"
                Dim item_station As xml_node = DirectCast(item, xml_node)
                Dim saveAs As Boolean = False
                If buttonId = "button_save_as" Then
                    saveAs = True
                End If
                ' isX4C is fixed to True here, so the name is steered toward the x4c extension.
                Dim isX4C As Boolean = True
                Dim filename As String = item_station("save_file")

                ' Replaces the last three characters with "x4c". Example: "plan.xml" (8
                ' characters) keeps Left 5, "plan.", and becomes "plan.x4c".
                If filename IsNot Nothing AndAlso filename.Contains(".xml") And isX4C Then
                    filename = Strings.Left(filename, filename.Length - 3) & "x4c"
                End If
                If filename IsNot Nothing AndAlso filename.Contains("x4c") And Not isX4C Then
                    filename = Strings.Left(filename, filename.Length - 3) & "xml"
                End If

                ' A save dialog is shown when the station has no save_file yet or when Save As was
                ' pressed. A cancelled dialog returns Nothing and ends the save.
                If filename Is Nothing Or saveAs Then
                    filename = ComplexBrowseSaveFile(item_station("name"))
                End If
                If filename Is Nothing Then Exit Select

                ' The save runs on OperationThread, which reads taskOperation and
                ' taskOperationData. The array order is filename, node, format flag.
                taskOperation = "save"
                taskOperationData = {filename, item, isX4C}
                taskOperationThread = New Thread(AddressOf OperationThread)
                ' The thread uses STA because Windows Forms components and dialogs need a
                ' single-threaded apartment. Its culture is en-us so numbers are written with a
                ' dot decimal separator whatever the user's locale.
                taskOperationThread.SetApartmentState(ApartmentState.STA)
                taskOperationThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo("en-us")
                taskOperationThread.Start()
            Case "button_import"
                Dim parent_station As xml_node = DirectCast(item, xml_node)
                Dim import As New GameImporter_Ships
                ' ImportSaveGame returns the chosen save-game file, or Nothing when the user
                ' cancels, and in that case no import thread starts.
                Dim filename As String = import.ImportSaveGame(Nothing)
                If filename Is Nothing Then Exit Select

                ' The import task receives the file name and the list node that was clicked.
                taskOperation = "import"
                taskOperationData = {filename, parent_station}
                taskOperationThread = New Thread(AddressOf OperationThread)
                taskOperationThread.SetApartmentState(ApartmentState.STA)
                taskOperationThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo("en-us")
                taskOperationThread.Start()
            Case "button_expand"
                Dim item_station As xml_node = DirectCast(item, xml_node)
                Dim sections As Boolean = True
                Dim modules As Boolean = True
                Dim wares As Boolean = True

                ' If StationHasExpanding reports nothing to expand, the dialog is never shown.
                If Not StationHasExpanding(item_station, sections, modules, wares, Nothing) Then Exit Select
                With form_StationExpanding
                    If .ShowDialog(item) = System.Windows.Forms.DialogResult.OK Then
                        ' Expandings is read only after OK. A Nothing result starts no task.
                        Dim expands As xml_node = .Expandings
                        If expands IsNot Nothing Then
                            Dim complex As xml_node = GetComplexByStationKey(item("key"))
                            taskOperation = "expanding"
                            ' The expanding task receives the owning complex, the station and the
                            ' chosen expansions, in that order.
                            taskOperationData = {complex, item, expands}
                            taskOperationThread = New Thread(AddressOf OperationThread)
                            taskOperationThread.SetApartmentState(ApartmentState.STA)
                            taskOperationThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo("en-us")
                            taskOperationThread.Start()
                        End If
                    End If
                End With

            Case "button_relocation"
                Dim moduleRelocate As xml_node = DirectCast(item, xml_node)
                Dim complexTarget As xml_node = Nothing
                ' A String parent is directly a key in Complexes. An xml_node parent is walked
                ' four levels up to the node that carries the "complex" key.
                If TypeOf moduleRelocate("parent") Is String Then
                    If Complexes.Contains(moduleRelocate("parent")) Then
                        complexTarget = DirectCast(Complexes(moduleRelocate("parent")), xml_node)
                    End If
                ElseIf TypeOf moduleRelocate("parent") Is xml_node Then
                    Dim complexId As String = moduleRelocate("parent")("parent")("parent")("parent")("complex")
                    If Complexes.Contains(complexId) Then
                        complexTarget = DirectCast(Complexes(complexId), xml_node)
                    End If
                End If
                If complexTarget Is Nothing Then Exit Select

                ' The map switches to the target complex's universe only when it shows a different
                ' complex. Then the node to relocate is handed to the map, and the map tab is
                ' opened.
                If mMap.Item("complex") <> complexTarget("key") Then
                    mMap.Item = complexTarget("universe")
                End If
                mMap.RelocatedStation = moduleRelocate

                Tab_Groups.SelectTab("tabMap")
            Case "button_plan_import"
                ' The dialog starts in the PlansPath setting, stored through GetSetting under the
                ' application's product name.
                Dim fd As New OpenFileDialog With {
                    .Title = Languages.GetText("{1001,7980}"),
                    .Filter = "XML File|*.xml",
                    .FilterIndex = 1,
                    .DefaultExt = "x4c",
                    .RestoreDirectory = True,
                    .InitialDirectory = GetSetting(Application.ProductName, "Settings", "PlansPath", Nothing)
                }
                If fd.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Exit Select
                Dim filename As String = fd.FileName
                Dim node As xml_node = Nothing
                ' ReadContructionPlans fills node. Any status other than Successfully, or an empty
                ' result, cancels the import.
                If ReadContructionPlans(filename, node) <> OperationStatus.Successfully Then Exit Select
                If node Is Nothing Then Exit Select

                Dim complex As xml_node = DirectCast(item, xml_node)

                ' Only a successful import re-activates the complex, so the views show the
                ' imported plans.
                If ImportConstructionPlans(node, complex) = OperationStatus.Successfully Then
                    SetActiveComplex(complex, True, Nothing, False)
                End If

                ' The parsed plan tree is disposed whether or not the import succeeded.
                DisposeNode(node)
            Case "button_plan_export"
                ' GetConstructionPlan builds a plan from the item. The user can edit it, or cancel
                ' the export, in the plan editor.
                Dim plan As xml_node = GetConstructionPlan(item)
                If plan Is Nothing Then Exit Select
                If form_ContructionPlanEditor.ShowDialog(plan) <> System.Windows.Forms.DialogResult.OK Then Exit Select

                ' The plan is wrapped in a "plans" root node before saving.
                Dim planBase As New xml_node("plans")
                planBase.Nodes.Add(plan)
                Dim planBaseDir As String = GetSetting(Application.ProductName, "Settings", "PlansPath", Nothing)
                ' PlansPath is written back only when NodeSave reports success.
                If NodeSave(planBase, Nothing, False, Languages.GetText("{1001,7969}"), planBaseDir, False) Then
                    SaveSetting(Application.ProductName, "Settings", "PlansPath", planBaseDir)
                End If
                DisposeNode(planBase)
        End Select

        ' Reached by every branch except the early Returns of group clearing. It forces a
        ' collection after nodes have been removed or disposed.
        GC.Collect()
    End Sub
End Class
