' Handles the button clicks raised by the complex list, and so edits the complex tree. It copies
' stations or modules, removes complexes, stations, modules or station links, adds stations, and
' imports or exports construction plans. Save, import and expansion work is handed to
' OperationThread through the shared taskOperation, taskOperationData and taskOperationThread
' fields. Most branches reset mActiveComplex and then re-point or refresh the complex bar, list,
' properties and build-cost panels. CloneFittings serves the copy branches, so that a duplicated
' module gets its own fitting nodes.
Imports System.Threading
Imports System.Globalization

Partial Public Class Form_Main
	Inherits Form

	''' <summary>
	''' item is an xml_node for every button except a link removal, where it is an Object array.
	''' Branches that leave through Exit Select still reach the GC.Collect at the end, but the
	''' link-removal guard leaves the whole sub with Exit Sub.
	''' </summary>
	Private Sub mComplexList_ButtonClicked(buttonId As String, item As Object, button As MouseButtons) Handles mComplexList.ButtonClicked

		Select Case buttonId

			Case "button_copy"
				' A station copy builds a fresh station in the same complex. Any other class is
				' treated as a module and duplicated inside its own parent station.
				If CStr(item("class")) = "station" Then
					Dim sourceComplex As xml_node = GetComplexByStationKey(item("key"))
					If sourceComplex Is Nothing Then Exit Select
					' mActiveComplex is switched to the source's complex so that ComplexAddStation
					' and the panel refresh below work on that complex.
					mActiveComplex = sourceComplex
					' Kopioidaan rakennus
					Dim sourceStation As xml_node = item
					' Luodaan pohja uudelle rakennukselle
					Dim targetStation As xml_node = GetNewStation()
					' kopioidaan kanavat
					If sourceStation("connections") IsNot Nothing Then
						' Each module is re-added to the new station by its macro only, and its
						' fittings are then attached as a cloned connections node, so the two
						' stations share no child nodes.
						For Each channel As xml_node In sourceStation.item("connections").Nodes
							Dim childNode As xml_node = StationAddConnection(targetStation, channel.item("macro"), -1, False, True, True, 1)
							Dim childNodeS As xml_node = channel.item("connections")
							If childNodeS IsNot Nothing Then childNode.Nodes.Add(CloneFittings(childNodeS))
						Next
					End If
					' The workexist value is carried over so the copy starts from the source
					' station's figure.
					If sourceStation("workexist") IsNot Nothing Then
						targetStation("workexist") = sourceStation("workexist")
					End If
					' liitetään uusi rakennus kompleksiin
					ComplexAddStation(mActiveComplex, targetStation)
					' The complex is recalculated before the bar, list, properties and build costs
					' are pointed at the new station, so they show its updated totals.
					mActiveComplex.Update(True)
					mComplexBar.Complex = mActiveComplex
					mComplexList.OpenStationGroup(targetStation)
					mComplexProperties.Item = targetStation
					mBuildCosts.Item = targetStation
				Else
					Dim sourceModule As xml_node = item
					' A module's parent attribute holds its station key. If that station cannot be
					' found, nothing is copied.
					Dim targetStation As xml_node = ComplexGetStationByKey(sourceModule.item("parent"))
					If targetStation Is Nothing Then Exit Select
					Dim targetModule As xml_node = StationAddConnection(targetStation, sourceModule.item("macro"), -1, True, True, True, 1)
					Dim sourceConnections As xml_node = sourceModule.item("connections")
					If sourceConnections IsNot Nothing Then targetModule.Nodes.Add(CloneFittings(sourceConnections))

					' The station is recalculated first, then its complex, and only then the list
					' signs and panels, so each view reads the updated figures.
					StationUpdate(targetStation, True, True, True)

					GetComplexByStationKey(targetStation("key")).Update(True)
					mComplexList.UpdateStationGroupsSigns(targetStation)
					mComplexList.Update()
					mComplexProperties.Update()
					mBuildCosts.Update()
				End If

			Case "button_remove"
				If item Is Nothing Then Exit Select
				If TypeOf item Is xml_node Then
					Select Case item("class")
						Case "complex"
							' The complex key is kept in k so that every view still showing this
							' complex can be detached before the node is disposed.
							Dim k As String = CType(item("key"), String)
							' Tarvittaessa suljetaan tiedosto jota tutkitaan
							If FileWatcherComplex IsNot Nothing Then
								' The file watcher is released when it is watching this complex,
								' before the complex leaves the Complexes collection.
								If FileWatcherComplex("key") = k Then
									FileWatcher_Release()
								End If
							End If
							If Complexes.Contains(k) Then Complexes.Remove(k)

							mActiveComplex = Nothing
							If mComplexList.SelectedItemKey = item("key") Then mComplexList.SelectedItemKey = Nothing
							mComplexList.Update()
							' Each panel is cleared only when it shows the removed complex, so
							' unrelated selections survive. The map falls back to Galaxy.
							If mComplexBar.Complex IsNot Nothing AndAlso mComplexBar.Complex("key") = item("key") Then
								mComplexBar.Complex = Nothing
							End If

							If mComplexProperties.Complex IsNot Nothing AndAlso mComplexProperties.Complex("key") = item("key") Then
								mComplexProperties.Complex = Nothing
								mComplexProperties.Item = Nothing
							ElseIf mComplexProperties.Item IsNot Nothing AndAlso mComplexProperties.Item("key") = item("key") Then
								mComplexProperties.Item = Nothing
							End If

							mBuildCosts.Item = Nothing

							If mMap.Item IsNot Nothing AndAlso mMap.Item("complex") = k Then mMap.Item = Galaxy

							If mFactionProperties.Complex IsNot Nothing AndAlso mFactionProperties.Complex("key") = k Then
								mFactionProperties.Complex = Nothing
							End If

							If mFactionList.Complex IsNot Nothing AndAlso mFactionList.Complex("key") = k Then
								mFactionList.Complex = Nothing
							End If

							If mDiplomacyProperties IsNot Nothing AndAlso mDiplomacyProperties.Complex IsNot Nothing AndAlso mDiplomacyProperties.Complex("key") = k Then
								mDiplomacyProperties.Complex = Nothing
							End If

							' The diplomacy item is cleared whenever its class is npc, whichever
							' complex it came from.
							If mDiplomacyProperties IsNot Nothing AndAlso mDiplomacyProperties.DiplomacyItem IsNot Nothing AndAlso mDiplomacyProperties.DiplomacyItem("class") = "npc" Then
								mDiplomacyProperties.DiplomacyItem = Nothing
							End If

							If mDiplomacyList IsNot Nothing AndAlso mDiplomacyList.Complex IsNot Nothing AndAlso mDiplomacyList.Complex("key") = k Then
								mDiplomacyList.Complex = Nothing
							End If

							' The node is disposed last, after no panel refers to it any more.
							DisposeNode(item)

						Case "station"
							' Etsitään rakennuksen kompleksi
							Dim complex As xml_node = GetComplexByStationKey(item("key"))
							Dim station As xml_node = item
							If complex Is Nothing Then Exit Select
							Dim result As Boolean = False
							' Poistetaan silta tai asema kompleksista
							If TypeOf station.item("parent") Is String Then
								If complex("connections.stations").Nodes.Contains(station.item("key")) Then
									complex("connections.stations").Nodes.Remove(station.item("key"))
									result = True
								End If
							ElseIf TypeOf station.item("parent") Is xml_node Then
								Dim js As xml_node = station.item("parent") ' jumpgate
								Dim sc As xml_node = js.item("parent")
								' A zone is keyed by its name, a tempzone (relocation, import, complex file) by its id.
								Dim zoneKey As String = If(js.item("name") = "tempzone", js.item("id"), js.item("name"))
								If sc("connections.zones") IsNot Nothing AndAlso sc("connections.zones").Nodes.Contains(zoneKey) Then
									sc("connections.zones").Nodes.Remove(zoneKey)
									' The sector's cached station list is dropped once its zone
									' set has changed.
									DropSectorStationsCache(sc)
									result = True
								End If
							End If

							' If the station was found in neither container, nothing else changes
							' and the node is not disposed.
							If Not result Then Exit Select

							If complex("selected_station") = station("key") Then complex("selected_station") = Nothing
							' The analyzer's stored playerStationsCount is removed, since the
							' station count has just changed.
							If complex("analyzer.playerStationsCount") IsNot Nothing Then complex("analyzer").Attributes.Remove("playerStationsCount")
							mActiveComplex = complex

							If mComplexProperties.Item IsNot Nothing Then
								' Production items are tied to their station through the parent
								' key, and other items through their own key. In both cases the
								' properties panel falls back to the complex.
								If CStr(mComplexProperties.Item("class")) = "production" Then
									If mComplexProperties.Item("parent") = station("key") Then
										mComplexProperties.Item = mActiveComplex
									End If
								Else
									If mComplexProperties.Item("key") = station("key") Then
										mComplexProperties.Item = mActiveComplex
									End If
								End If
							End If

							SetComplexUpdate(mActiveComplex, 3600)
							mActiveComplex.Update(True)
							mComplexList.NeedUpdateGroups = True
							' A list selection on the removed station moves to its complex.
							If mComplexList.SelectedItemKey = station("key") Then
								mComplexList.SelectedItemKey = CStr(complex("key"))
							End If
							mComplexList.Update()
							If mBuildCosts.Item IsNot Nothing AndAlso mBuildCosts.Item("key") = station("key") Then
								mBuildCosts.Item = Nothing
							End If

							If mMap IsNot Nothing Then
								If mMap.Item IsNot Nothing AndAlso mMap.Item("complex") = complex("key") Then
									mMap.Item = complex.item("universe")
								End If
							End If

							DisposeNode(station)
						Case "production", "habitation", "storage", "dock", "defencemodule", "buildmodule", "welfaremodule"
							' Poista rakennuksen moduuli
							' Etsitään tuon rakennuksen kompleksi ja itse rakennus
							Dim complex As xml_node = Nothing
							Dim station As xml_node = Nothing
							' Every player station of every complex is scanned without an early
							' exit, so if several match, the last match wins.
							For Each loopComplex As xml_node In Complexes
								For Each loopStation As xml_node In GetPlayerStations(loopComplex)
									If loopStation("key") = item("parent") Then
										complex = loopComplex
										station = loopStation
									End If
								Next
							Next
							If complex Is Nothing Or station Is Nothing Then Exit Select
							' Etsitään poistettava moduuli
							Dim removeIndex As Integer = 0
							' The Nodes collection is indexed from 1, so a removeIndex of 0 means
							' the module was not found in this station.
							For i As Integer = 1 To station.item("connections").Nodes.Count
								If station.item("connections").Nodes(i)("key") = item("key") Then
									removeIndex = i
									Exit For
								End If
							Next
							If removeIndex <= 0 Then Exit Select
							Dim childNode As xml_node = station.item("connections").Nodes(removeIndex)
							station.item("connections").Nodes.Remove(removeIndex)
							' The new workexist is the station's workforce need minus the module's
							' workforce_max, clamped at 0 and raised to 10 when it is 0 and the
							' station has habitations. For example, need 50 and max 20 give 30,
							' while need 15 and max 20 give -5, then 0, then 10 when habitations
							' exist.
							Dim workExist As Integer = station.item("calculator.workforces.need")
							Dim workChld As Integer = item("workforce_max")
							Dim workDifference As Integer = workExist - workChld
							If workDifference < 0 Then workDifference = 0
							If workDifference = 0 AndAlso StationHasHabitations(station) Then workDifference = 10
							station.item("workexist") = workDifference
							StationUpdate(station, True, True, True)

							complex.Update(True)

							If mComplexProperties.Item IsNot Nothing Then
								' Views that showed the removed module move their focus to its
								' parent station.
								If mComplexProperties.Item("key") = item("key") Then mComplexProperties.Item = station
							End If
							If mComplexList.SelectedItemKey IsNot Nothing AndAlso mComplexList.SelectedItemKey = item("key") Then
								mComplexList.SelectedItemKey = CStr(station("key"))
							End If
							mComplexList.Update()
							If mBuildCosts.Item IsNot Nothing AndAlso mBuildCosts.Item("key") = item("key") Then
								mBuildCosts.Item = Nothing
							Else
								mBuildCosts.Update()
							End If

							' The module node is disposed only after the views have let go of it.
							DisposeNode(childNode)
					End Select
				ElseIf TypeOf item Is Object() Then
					' The first element's Tag holds the linked station and the second element is
					' the station that owns the link connections.
					Dim station1 As xml_node = item(0).Tag
					Dim station2 As xml_node = item(1)
					If station1 Is Nothing Or station2 Is Nothing OrElse station2.item("connections") Is Nothing Then Exit Sub
					' Poistetaan linkki
					Dim linkedStationId As String = station1.item("id")
					Dim links As Collection = station2.item("connections").Nodes
					Dim removeLinks As New Collection
					For Each link As xml_node In links
						' Only virtual connections are considered. They match through list_group
						' when it is present, and otherwise through class, compared with the
						' linked station's id.
						If link("virtual") = 1 Then
							If link("list_group") IsNot Nothing Then
								If link("list_group") <> linkedStationId Then Continue For ' muu kuin poistettava
							ElseIf link("class") <> linkedStationId Then
								Continue For ' muu kuin poistettava
							End If
							removeLinks.Add(link)
						End If
					Next

					' Matches are gathered first and removed afterwards, so the links collection
					' is not changed while it is being enumerated.
					For Each link As xml_node In removeLinks
						links.Remove(link.Item("key"))
						DisposeNode(link)
					Next

					StationUpdate(station2, True, True, True)
					mComplexList.SelectedItemKey = station2("key")
					mComplexList.Update()
					mComplexProperties.Item = station2
					mBuildCosts.Item = station2
				End If

			Case "button_add"
				If item Is Nothing Then Exit Select
				If item("class") <> "complex" Then Exit Select
				If mActiveComplex IsNot Nothing Then
					' Vapautetaan aikaisempi valittu item.
					mActiveComplex("selected_station") = Nothing
					mActiveComplex("selected") = False
				End If
				mActiveComplex = item
				Dim addStation As xml_node = ComplexAddNewStation(mActiveComplex)
				mActiveComplex.Update(True)
				mComplexBar.Complex = mActiveComplex
				mComplexList.OpenStationGroup(addStation)
				mComplexProperties.Item = addStation
				mBuildCosts.Item = addStation

			Case "button_save", "button_save_as"
				Dim complex As xml_node = item
				Dim saveas As Boolean = False
				If buttonId = "button_save_as" Then saveas = True
				' old_xml is always True here, so a .xml save name has its last three characters
				' swapped, as "plan.xml" becomes "plan.x4c", and the second rewrite never runs.
				Dim old_xml As Boolean = True
				Dim file As String = complex("save_file")
				If file IsNot Nothing AndAlso file.Contains(".xml") And old_xml Then
					file = Strings.Left(file, file.Length - 3) & "x4c"
				End If
				If file IsNot Nothing AndAlso file.Contains("x4c") And Not old_xml Then
					file = Strings.Left(file, file.Length - 3) & "xml"
				End If

				' The file dialog opens when the complex has no save file yet or when Save As was
				' clicked. If no file is chosen, the save is abandoned.
				If file Is Nothing Or saveas Then
					file = ComplexBrowseSaveFile(complex.item("name"))
				End If
				If file Is Nothing Then Exit Select ' Ei valittu mihin tallennetaan,

				' The file, the complex and the format flag are handed to OperationThread through
				' the shared task fields. The thread runs in STA with en-US culture, so numbers
				' are written with a period as the decimal separator.
				taskOperation = "save"
				taskOperationData = {file, item, old_xml}
				taskOperationThread = New Thread(AddressOf OperationThread)
				taskOperationThread.SetApartmentState(ApartmentState.STA)
				taskOperationThread.CurrentCulture = CultureInfo.GetCultureInfo("en-us") ' force US for numbers
				taskOperationThread.Start()

			Case "button_import"
				Dim complex As xml_node = item
				' Tuodaan siirrot, joissa *.sav -tiedostot
				Dim gameImport_Ships As New GameImporter_Ships
				' ImportSaveGame returns Nothing when no save was chosen, and then no import
				' thread is started.
				Dim saveFile = gameImport_Ships.ImportSaveGame(Nothing)

				If saveFile Is Nothing Then Exit Select
				taskOperation = "import"
				taskOperationData = {saveFile, complex}
				taskOperationThread = New Thread(AddressOf OperationThread)
				taskOperationThread.SetApartmentState(ApartmentState.STA)
				taskOperationThread.CurrentCulture = CultureInfo.GetCultureInfo("en-us") ' force US for numbers
				taskOperationThread.Start()

			Case "button_expand"
				Dim station As xml_node = item
				Dim hasBuilding As Boolean = True
				Dim hasWharf As Boolean = True
				Dim hasSHipyard As Boolean = True
				' The expansion dialog opens only when StationHasExpanding reports that an
				' expansion is possible. A confirmed, non-empty result goes to the background
				' operation together with the station's complex.
				If StationHasExpanding(station, hasBuilding, hasWharf, hasSHipyard, Nothing) Then
					With form_StationExpanding
						If (.ShowDialog(item) = DialogResult.OK) Then
							Dim expandings As xml_node = .Expandings
							If Not expandings Is Nothing Then
								Dim complex As xml_node = GetComplexByStationKey(item("key"))
								taskOperation = "expanding"
								taskOperationData = {complex, item, expandings}
								taskOperationThread = New Thread(AddressOf OperationThread)
								taskOperationThread.SetApartmentState(ApartmentState.STA)
								taskOperationThread.CurrentCulture = CultureInfo.GetCultureInfo("en-us") ' force US for numbers
								taskOperationThread.Start()
							End If
						End If
					End With
				End If

			Case "button_relocation"
				Dim station As xml_node = item
				Dim complex As xml_node = Nothing
				' A String parent is a complex key. An xml_node parent is walked up four levels to
				' the node whose complex attribute holds the key.
				If TypeOf station.item("parent") Is String Then
					If Complexes.Contains(station.item("parent")) Then
						complex = Complexes(station.item("parent"))
					End If
				ElseIf TypeOf station.item("parent") Is xml_node Then
					Dim complexKey As String = station.item("parent")("parent")("parent")("parent")("complex")
					If Complexes.Contains(complexKey) Then
						complex = Complexes(complexKey)
					End If
				End If
				If complex Is Nothing Then Exit Select
				' The map switches to the complex's universe only when it is not already showing
				' that complex. The station is then marked as relocating and the map tab is
				' brought forward.
				If Not mMap.Item("complex") = complex("key") Then
					mMap.Item = complex.item("universe")
				End If
				mMap.RelocatedStation = station
				Tab_Groups.SelectTab("tabMap")

			Case "button_plan_import"
				Dim openFileDialog As New OpenFileDialog
				openFileDialog.Title = Languages.GetText("{1001,7980}") ' Import Construction Plans
				openFileDialog.Filter = "XML File|*.xml"
				openFileDialog.FilterIndex = 1
				openFileDialog.DefaultExt = "x4c"
				openFileDialog.RestoreDirectory = True
				' The dialog opens in the plans folder remembered in the application settings.
				openFileDialog.InitialDirectory = GetSetting(Application.ProductName, "Settings", "PlansPath", Nothing)
				If openFileDialog.ShowDialog = DialogResult.OK Then
					Dim file As String = openFileDialog.FileName
					Dim plans As xml_node = Nothing
					' The import stops when reading fails or yields no plans node.
					If ReadContructionPlans(file, plans) <> main.OperationStatus.Successfully OrElse plans Is Nothing Then
						Exit Select
					End If
					Dim station As xml_node = item
					Dim result As main.OperationStatus = ImportConstructionPlans(plans, station)
					If result = main.OperationStatus.Successfully Then
						' The station is activated only after a successful import, but the read
						' plans are disposed in either case.
						SetActiveComplex(station, True, Nothing, False)
					End If
					DisposeNode(plans)
				End If

			Case "button_plan_export"
				Dim plan As xml_node = GetConstructionPlan(item)
				If plan Is Nothing Then Exit Select
				With form_ContructionPlanEditor
					If (.ShowDialog(plan) = DialogResult.OK) Then
						' The edited plan is wrapped in a plans root for saving. The PlansPath
						' setting is written again only when NodeSave reports success.
						Dim plans As New xml_node("plans")
						plans.Nodes.Add(plan)
						Dim planPath As String = GetSetting(Application.ProductName, "Settings", "PlansPath", Nothing)
						If NodeSave(plans, Nothing, False, Languages.GetText("{1001,7969}"), planPath, False) Then
							SaveSetting(Application.ProductName, "Settings", "PlansPath", planPath)
						End If
						DisposeNode(plans)
					End If
				End With

		End Select

		' A full collection runs after every handled click, once the branches have disposed their
		' removed nodes.
		GC.Collect()

	End Sub

	''' <summary>
	''' A new "connections" node holding a clone of each of a module's fittings, keyed by its
	''' connection: the copies keep their layout but not the source's state, hull and mode values.
	''' </summary>
	Private Function CloneFittings(connections As xml_node) As xml_node
		' Each fitting is cloned and keyed by its connection attribute. The clones keep their
		' layout but drop the source's state, hull and mode values.
		Dim result As New xml_node("connections")
		For Each socket As xml_node In connections.Nodes
			Dim newSocket As xml_node = socket.Clone(True, True)
			newSocket.RemoveAttributes({"state", "hull", "mode"})
			result.Nodes.Add(newSocket, newSocket.item("connection"))
		Next
		Return result
	End Function

End Class
