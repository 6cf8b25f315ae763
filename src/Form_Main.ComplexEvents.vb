' Routes clicks and edits from the main form's complex views (the complex list, its property
' panel, the modules list, build costs and the map) to the right selection and recalculation. A
' click on a ware opens it on the wares tab, while a complex, station or module makes its owning
' complex active, and a sector or map object focuses the map on that sector. Edits recompute the
' touched station and complex first, then refresh the list signs, the property panel and build
' costs.
Imports System.Drawing.Drawing2D

Partial Public Class Form_Main
	Inherits System.Windows.Forms.Form

	Private Sub mComplexList_ItemClicked(item As Object) Handles mComplexList.ItemClicked, mComplexProperties.ItemClicked, mModulesList.ItemClicked, mBuildCosts.ItemClicked, mMap.ItemClicked
		If TypeOf item Is xml_node AndAlso item.Name = "ware" Then
			' Ware rows of the complex pages show the ware on the wares tab.
			mWareList.SetSelection(item("id"))
			mWareProperties.Ware = item
			Tab_Groups.SelectTab("tabWares")
		ElseIf TypeOf item Is xml_node Then
			Select Case item("class")
				Case "complex" : SetActiveComplex(item, False, Nothing, True)
				Case "station"
					Dim ownerComplex As xml_node = Nothing
					' A station whose parent is a key string is looked up by that key; otherwise
					' its own complex field gives the key.
					If TypeOf item("parent") Is String Then
						ownerComplex = Complexes(item("parent"))
					Else
						ownerComplex = Complexes(item("complex"))
					End If
					SetActiveComplex(ownerComplex, False, item, True)

				Case "sector"
					Dim Sector = CType(item, xml_node)
					' The sector's grandparent holds the key of the complex it belongs to.
					Dim ComplexKey As String = Sector("parent")("parent")("complex")

					Dim Complex As xml_node = Nothing
					If Complexes.Contains(ComplexKey) = True Then Complex = Complexes(ComplexKey)
					If Complex IsNot Nothing And mMap IsNot Nothing Then
						' The complex is only reactivated when it differs from the active one, so
						' the current selection survives a click within the same complex.
						If mActiveComplex Is Nothing OrElse Not mActiveComplex("key") = ComplexKey Then SetActiveComplex(Complex, False, Nothing, False)
						' The map is only reloaded with the complex's universe when it is showing
						' a different complex.
						If Not mMap.Item("complex") = Complex("key") Then mMap.Item = Complex("universe")
						mMap.ShowSector(Sector, True, Nothing, False)
						Me.Tab_Groups.SelectTab("tabMap")
					End If

				Case "map_object"
					Dim obj As xml_node = item("target")
					' Only objects sitting directly in a zone can be placed, because their
					' position is built from the zone's offset.
					If obj IsNot Nothing AndAlso TypeOf obj("parent") Is xml_node AndAlso obj("parent")("class").Contains("zone") Then
						Dim Zone As xml_node = obj("parent")
						Dim Sector = CType(Zone("parent"), xml_node)
						Dim ComplexKey As String = Sector("parent")("parent")("complex")
						Dim Complex As xml_node = Nothing
						If Complexes.Contains(ComplexKey) = True Then Complex = Complexes(ComplexKey)

						If Complex IsNot Nothing And mMap IsNot Nothing Then
							' The object's offset is relative to its zone, so the two are summed:
							' a zone at x 1000 with an object at x 250 gives 1250.
							Dim posx! = Zone("offset.position.x") + obj("offset.position.x")
							Dim posz! = Zone("offset.position.z") + obj("offset.position.z")
							Dim posy! = 10
							Dim RenderGrid As Boolean = True
							' Stations are drawn at height 5 with the grid turned off; every other
							' object uses height 10 and keeps the grid.
							If obj("class") = "station" Then
								RenderGrid = False
								posy = 5
							End If
							If mActiveComplex Is Nothing OrElse Not mActiveComplex("key") = ComplexKey Then SetActiveComplex(Complex, False, Nothing, False)
							If Not mMap.Item("complex") = Complex("key") Then mMap.Item = Complex("universe")

							mMap.ShowSector(Sector, True, Nothing, RenderGrid)
							' The second call passes the target as an array of x, z, height and
							' the object itself.
							mMap.ShowSector(Sector, True, {posx, posz, posy, obj}, RenderGrid)
							Me.Tab_Groups.SelectTab("tabMap")
						End If
					End If
					Return

				Case Else
					' Ships and spacesuits are selected directly by their code instead of going
					' through an owning complex.
					If item("class").Contains("ship_") OrElse item("class") = "spacesuit" Then
						mComplexList.SelectedItemKey = item("code")
						mComplexProperties.Item = item
					Else
						Dim ownerComplex As xml_node = Nothing
						' The first complex whose player stations include the item's parent owns
						' it; if none match, the click does nothing.
						For Each ComplexRow As xml_node In Complexes
							If GetPlayerStations(ComplexRow).Contains(item("parent")) Then
								ownerComplex = ComplexRow
								Exit For
							End If
						Next
						If ownerComplex IsNot Nothing Then
							SetActiveComplex(ownerComplex, False, item, False)
						End If
					End If

			End Select
		End If
	End Sub

	Private Sub mComplexList_ItemChanged(item As Object) Handles mComplexList.ItemChanged, mComplexProperties.ItemChanged
		If TypeOf item Is xml_node Then
			Select Case item("class")
				Case "complex"
					mComplexProperties.Update()

				Case "station"
					Dim complex = GetComplexByStationKey(item("key"))
					' A station edit marks its complex for update with 3600 and then recomputes it
					' at once.
					SetComplexUpdate(complex, 3600)
					complex.Update(True)

					mComplexList.UpdateStationGroupsSigns(item)
					mComplexProperties.Update()

				' Module edits find their station through the module's parent key and recompute
				' both the station and its complex.
				Case "production", "habitation", "storage", "dock", "defencemodule", "radar"
					Dim station = ComplexGetStationByKey(item("parent"))
					Dim complex = GetComplexByStationKey(station("key"))

					StationUpdate(station, True, True, True)
					complex.Update(True)

					mComplexList.UpdateStationGroupsSigns(station)
					mComplexProperties.Update()

			End Select
			' Build costs are refreshed for any node, even one whose class matches no case above.
			mBuildCosts.Update()
		End If
	End Sub

	Private Sub mComplexList_ExclamationsUpdated() Handles mComplexList.ExclamationsUpdated
		mComplexProperties.Update()
		mBuildCosts.Update()
	End Sub

	Private Sub mComplexProperties_NameChanged(item As Object) Handles mComplexProperties.NameChanged
		mComplexList.Update()
		mComplexBar.Update()
	End Sub

	Private Sub mComplexProperties_MilitaryChanged(station As xml_node) Handles mComplexProperties.MilitaryChanged
		StationUpdate(station, True, True, True)
		' The station is recomputed here because the station case of ItemChanged only recomputes
		' the complex.
		mComplexList_ItemChanged(station)
	End Sub

	''' <summary>
	''' The add button of a station's ware balance carries the ware's factories, the production
	''' module macros that make it; the drop list offers them and mDropList_SelectedIndexChanged
	''' builds the chosen one into the selected station.
	''' </summary>
	Private Sub mComplexProperties_ButtonClicked(buttonId As String, item As Object, button As MouseButtons) Handles mComplexProperties.ButtonClicked
		If buttonId = "button_add" AndAlso TypeOf item Is String Then
			' The item is a space-separated list of macro names, and repeated spaces produce no
			' empty entries.
			Dim macros As String() = CStr(item).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
			Dim list As New Collection
			' Entries are numbered from 1 and keyed by that number, so entry i names macros(i -
			' 1).
			For i As Integer = 1 To macros.Length
				Dim listItem As New Form_DropList.DropListItem
				listItem.Name = Languages.GetText(GetMacro(macros(i - 1))("properties.identification.name"))
				listItem.Index = i
				listItem.ForeColor = Color.Black
				list.Add(listItem, i)
			Next
			mDropList = New Form_DropList
			mDropList.SetList(list, 0, macros)
			mDropList.ShowDropList(200, Cursor.Position.X, Cursor.Position.Y)
		End If
	End Sub

	Private Sub mModulesList_ButtonClicked(buttonId As String, item As Object, button As MouseButtons) Handles mModulesList.ButtonClicked
		If buttonId = "button_add" AndAlso TypeOf item Is xml_node AndAlso mActiveComplex IsNot Nothing AndAlso mActiveComplex("selected_station") IsNot Nothing Then
			' Each module added takes a clone of the row's fittings.
			Dim station As xml_node = module_complex.GetPlayerStations(mActiveComplex)(mActiveComplex("selected_station"))
			' The loop runs add_amount + 1 times: an amount of 0 adds one module, and 2 adds
			' three.
			For i As Integer = 1 To CInt(item("add_amount")) + 1
				Dim targetModule As xml_node = StationAddConnection(station, item("name"), -1, True, True, True, 1)
				If item("connections") IsNot Nothing Then targetModule.Nodes.Add(CloneFittings(item("connections")))
			Next
			' The station is recomputed once, after all modules have been added.
			StationUpdate(station, True, True, True)
			mComplexList.OpenStationGroup(station)
			mActiveComplex.Update(Nothing)
		End If
	End Sub

	Private Sub mBuildCosts_ItemChanged(item As Object) Handles mBuildCosts.ItemChanged
		' Build costs redraw themselves after any change they raise.
		mBuildCosts.Update()
	End Sub

End Class
