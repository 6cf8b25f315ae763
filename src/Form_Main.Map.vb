Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form

#Region "... tabMap ..."

    ''' <summary>
    ''' Repaints the map search strip, so its button and text follow the map's search state; the
    ''' map calls it after it switched its abandoned-ships or agents search on by itself.
    ''' </summary>
    Public Sub Panel_MapSearch_Update() Handles mMap.FilterOrSearchDisabled
        Panel_MapSearch_Paint(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Places the station the map was relocating at the clicked point of the sector (x, z in sector
    ''' coordinates): it moves from its zone, or from the complex's station list, into a new zone of
    ''' that sector at the point, and the map ends the relocation and draws it there.
    ''' </summary>
    Private Sub mMap_StatonRelocated(station As xml_node, sector As xml_node, location As PointF) Handles mMap.StatonRelocated
        If station Is Nothing Or sector Is Nothing Then Exit Sub

        Dim oldSector As xml_node = Nothing
        If TypeOf station("parent") Is xml_node Then
            Dim oldZone As xml_node = station("parent")
            If TypeOf oldZone("parent") Is xml_node Then oldSector = oldZone("parent")
            If oldZone("connections.stations") IsNot Nothing Then
                For i As Integer = oldZone("connections.stations").Nodes.Count To 1 Step -1
                    If oldZone("connections.stations").Nodes(i) Is station Then oldZone("connections.stations").Nodes.Remove(i)
                Next
            End If
            ' A zone made by an earlier relocation goes once it is empty.
            If oldZone("name") = "tempzone" AndAlso oldZone("connections.stations") IsNot Nothing AndAlso oldZone("connections.stations").Nodes.Count = 0 AndAlso TypeOf oldZone("parent") Is xml_node Then
                Dim zones As xml_node = oldZone("parent")("connections.zones")
                For i As Integer = zones.Nodes.Count To 1 Step -1
                    If zones.Nodes(i) Is oldZone Then zones.Nodes.Remove(i)
                Next
            End If
        ElseIf station("parent") IsNot Nothing AndAlso Complexes.Contains(station("parent")) Then
            Complexes(station("parent"))("connections.stations").Nodes.Remove(station("key"))
        End If

        Dim zone As xml_node = CreateNewZone("tempzone", station("key"))
        zone("offset.position.x") = location.X
        zone("offset.position.z") = location.Y
        zone("parent") = sector
        If sector("connections") Is Nothing Then sector.Nodes.Add(New xml_node("connections"))
        If sector("connections.zones") Is Nothing Then sector("connections").Nodes.Add(New xml_node("zones"))
        sector("connections.zones").Nodes.Add(zone, zone("id"))

        ' The map caches a station's drawn position, which no longer holds.
        station.RemoveSubNodes({"map"})
        If station("offset") IsNot Nothing Then station.RemoveSubNodes({"offset"})
        station("parent") = zone
        zone("connections.stations").Nodes.Add(station, station("key"))

        ' The map's cached data of the sectors left and joined are dropped as the remove path drops them.
        If oldSector IsNot Nothing Then DropSectorStationsCache(oldSector)
        DropSectorStationsCache(sector)

        mMap.RelocatedStation = Nothing
        mMap.Update()
        ' The complex list lists the station from its new zone, which also stamps its complex.
        mComplexList.Update()
        ' The sector's sunlight changes the station's figures: it and its complex are recalculated
        ' and their pages redrawn as the module add/remove path does.
        StationUpdate(station, True, True, True)
        GetComplexByStationKey(station("key")).Update(True)
        mComplexList.UpdateStationGroupsSigns(station)
        mComplexProperties.Update()
        mBuildCosts.Update()
    End Sub

    ''' <summary>
    ''' Drops what the map built from a sector's stations: the sector's cached search and analyzer
    ''' data and its galaxy's station list.
    ''' </summary>
    Private Sub DropSectorStationsCache(sc As xml_node)
        If sc("map.search") IsNot Nothing Then sc("map").RemoveSubNodes({"search"})
        If sc("analyzer") IsNot Nothing Then sc.RemoveSubNodes({"analyzer"})
        Dim sz As xml_node = sc.item("parent")("parent") ' solarsystem
        If sz("analyzer.stations") IsNot Nothing Then sz("analyzer").RemoveSubNodes({"stations"})
    End Sub

#End Region

End Class
