Imports System.Runtime.InteropServices
Imports System.Xml.XPath
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Math

Partial Public Class page_Map
    Inherits ui_Page_Template

#Region "Selected objects"

#End Region

#Region "Logic"

    Private Function SortSectorZonesByY(sector As xml_node) As Collection
        Dim res As New Collection

        ' Anything that is not a sector gives an empty collection rather than an error.
        If sector Is Nothing OrElse Not sector("class") = "sector" Then Return res

        Dim zones As New SortedList(Of Tuple(Of Integer, String), xml_node)
        For Each zone As xml_node In sector("connections.zones").Nodes
            Dim poz As String = "0"
            If Not zone("offset.position.y") Is Nothing Then poz = zone("offset.position.y")
            ' The key starts with the height and adds id and name, so zones at the same height
            ' still get separate keys; SortedList compares the height as a number first and then
            ' the text, and Add throws if two keys are identical.
            zones.Add(New Tuple(Of Integer, String)(CInt(poz), CInt(poz) & "_" & zone("id") & "_" & zone("name")), zone)
        Next

        For Each zone As KeyValuePair(Of Tuple(Of Integer, String), xml_node) In zones
            res.Add(zone.Value)
        Next

        Return res
    End Function

    Private Function SortZoneStationsByY(zone As xml_node) As Collection
        Dim res As New Collection

        ' The class must occur inside the text "zone virtualzone" for the zone to be accepted.
        If zone Is Nothing OrElse Not ("zone virtualzone".Contains(zone("class"))) Then Return res

        Dim stations As New SortedList(Of Tuple(Of Integer, String), xml_node)
        For Each station As xml_node In zone("connections.stations").Nodes
            Dim poz As String = "0"
            If Not station("offset.position.y") Is Nothing Then poz = station("offset.position.y")
            ' Stations are keyed by height and id only; a zone with no stations node is not
            ' guarded here.
            stations.Add(New Tuple(Of Integer, String)(CInt(poz), CInt(poz) & "_" & station("id")), station)
        Next

        For Each station As KeyValuePair(Of Tuple(Of Integer, String), xml_node) In stations
            res.Add(station.Value)
        Next

        Return res

    End Function


    Private Sub SetMapParams()
        If mUniverse Is Nothing Then Return

        Dim objects As Collection = Nothing
        ' Only the galaxy's clusters set the bounds.
        If mUniverse("class") = "galaxy" Then objects = mUniverse("connections.clusters").Nodes

        If objects Is Nothing Then Return

        Dim minX As Long = 0
        Dim maxX As Long = 0
        Dim minY As Long = 0
        Dim maxY As Long = 0
        Dim first As Boolean = False

        ' The bounds are computed once and cached in map.params, so later calls read them back
        ' instead of walking the clusters again.
        If mUniverse("map.params") Is Nothing Then
            For Each clust As xml_node In objects
                If CBool(clust("hidden")) OrElse clust("offset") Is Nothing Then Continue For
                Dim x As Long = clust("offset.position.x")
                ' Game z is negated so that larger z is drawn higher up, because screen y grows
                ' downward.
                Dim y As Long = -clust("offset.position.z")

                ' The first visible cluster seeds all four bounds; hidden clusters and clusters
                ' without an offset never widen the box.
                If Not first Then
                    minX = x : maxX = x
                    minY = y : maxY = y
                    first = True
                Else
                    If x < minX Then minX = x
                    If x > maxX Then maxX = x
                    If y < minY Then minY = y
                    If y > maxY Then maxY = y
                End If
            Next

            If mUniverse("map") Is Nothing Then
                mUniverse.Nodes.Add(New xml_node("map"))
            End If
            If mUniverse("map.params") Is Nothing Then
                mUniverse("map").Nodes.Add(New xml_node("params"))
            End If
            Dim params As xml_node = CType(mUniverse("map.params"), xml_node)
            params("minX") = minX
            params("maxX") = maxX
            params("minZ") = minY
            params("maxZ") = maxY
        Else
            Dim params As xml_node = CType(mUniverse("map.params"), xml_node)
            minX = params("minX")
            maxX = params("maxX")
            minY = params("minZ")
            maxY = params("maxZ")
        End If

        mapMinPoint.X = minX
        mapMinPoint.Y = minY

        mapGalaxyWidth = maxX - minX
        mapGalaxyHeight = maxY - minY

        mapOffsetX = 0
        mapOffsetY = 0
        mapScale = 0

        ' Each ratio is the number of galaxy units per pixel on one axis; the larger one is used
        ' so that both axes fit.
        Dim r1 As Single = mapGalaxyWidth / Container.ClientRectangle.Width
        Dim r2 As Single = mapGalaxyHeight / Container.ClientRectangle.Height

        Dim clusterImg As svg = SVGImages("map_object")

        ' The margin keeps clusters at the edge fully on screen: 340000 units are converted to
        ' pixels at the first scale, sized by the cluster image, and taken off the view before
        ' scaling again. Example: height 600000 over 600 pixels gives 1000, so 340 units; an image
        ' 100 high takes 340 pixels, and the new scale is 600000 / 260, about 2308.
        If r2 > r1 Then
            mapScale = r2
            Dim sec_h As Single = 340000 / mapScale
            Dim pix_h As Integer = clusterImg.Height / 100 * sec_h
            mapScale = mapGalaxyHeight / (Container.ClientRectangle.Height - pix_h)

        ElseIf r1 > 0 Then
            mapScale = r1
            Dim sec_w As Single = 340000 / mapScale
            Dim pix_w As Integer = clusterImg.Width / 100 * sec_w
            mapScale = mapGalaxyWidth / (Container.ClientRectangle.Width - pix_w)
        End If

        mapOffsetX = (Container.ClientRectangle.Width - If(mapScale > 0, mapGalaxyWidth / mapScale, 0)) / 2

        mapOffsetY = (Container.ClientRectangle.Height - If(mapScale > 0, mapGalaxyHeight / mapScale, 0)) / 2 - 2

    End Sub


    Private Function GetClusterColor(cluster As xml_node) As Drawing.Color
        Dim res As Drawing.Color = Drawing.Color.Gray

        ' Clusters without sectors stay gray.
        If cluster("connections.sectors") Is Nothing Then Return res

        Dim sectors As Collection = cluster("connections.sectors").Nodes
        If sectors.Count = 1 Then
            Dim sector As xml_node = sectors(1)
            If Not sector("owner") Is Nothing Then
                Dim faction As String = sector("owner")
                res = GetFactionColor(faction)
            End If
        Else
            ' Sectors without an owner count as "ownerless", so a cluster takes a faction colour
            ' only when all its sectors share one owner; mixed clusters stay gray.
            Dim owners As New Collection
            For Each sector As xml_node In sectors
                If Not sector("owner") Is Nothing Then
                    Dim faction As String = sector("owner")
                    If Not owners.Contains(faction) Then owners.Add(faction, faction)
                Else
                    If Not owners.Contains("ownerless") Then owners.Add("ownerless", "ownerless")
                End If
            Next
            If owners.Count = 1 Then res = GetFactionColor(owners(1))
        End If

        Return res

    End Function


    Private Function GetSectorColor(sector As xml_node) As Drawing.Color
        Dim res As Drawing.Color
        If Not sector("owner") Is Nothing Then

            ' This faction colour stays in use unless the political map replaces it.
            res = GetFactionColor(sector("owner"))

            If mSettingsPoliticalMap Then
                If sector("owner") = "player" Then
                    res = Drawing.Color.LimeGreen
                ElseIf sector("owner") = "ownerless" Then
                    res = Drawing.Color.DimGray
                Else
                    ' r stays 0 when no relation to the player is found, which falls through to
                    ' blue.
                    Dim r As Single = 0
                    Dim hostile As Integer = -20
                    ' With trade relations the hostile threshold rises to -10. For example, r =
                    ' -15 is light red normally but red in trade mode; in trade mode the light-red
                    ' branch cannot be reached.
                    If mSettingsTradeRelation Then hostile = -10

                    If mRelations.Contains(sector("owner")) Then
                        For Each relation As xml_node In mRelations(sector("owner"))("relations").Nodes
                            If relation("faction") = "player" Then
                                r = ui_draw.ui_GetRelation(relation("relation"))
                                Exit For
                            End If
                        Next
                    End If

                    If r < hostile Then
                        res = Drawing.Color.Red
                    ElseIf r < -10 Then
                        res = Drawing.Color.FromArgb(245, 163, 163)
                    Else
                        res = Drawing.Color.Blue
                    End If
                End If

            End If

            ' Owned sectors are drawn translucent: alpha 200 for the tracked sector and 100 for
            ' the others.
            If mTrackedSector = sector("name") Then
                res = Drawing.Color.FromArgb(200, res)
            Else
                res = Drawing.Color.FromArgb(100, res)
            End If

        Else
            ' Sectors without an owner get an opaque gray, which is lighter when the sector is
            ' tracked.
            If mTrackedSector = sector("name") Then
                res = Drawing.Color.Gray
            Else
                res = Drawing.Color.DimGray
            End If
        End If

        Return res
    End Function

#End Region

End Class
