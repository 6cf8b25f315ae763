' Supplies the map page's layout and coloring helpers. Two of them return zones or stations as new
' collections ordered by their Y offset. SetMapParams fits the bounding box of the visible
' clusters into the container, caching that box under mUniverse's map.params node and setting
' mapMinPoint, mapGalaxyWidth/Height, mapScale and the centering offsets. GetClusterColor and
' GetSectorColor pick fill colors from sector ownership and, for sectors, from the shared settings
' mSettingsPoliticalMap, mSettingsTradeRelation, mRelations and mTrackedSector.
Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' Returns the sector's zones in ascending offset.position.y order, or an empty collection when
    ''' the node is Nothing or is not of class "sector". Zones with no Y value sort as 0.
    ''' </summary>
    Private Function SortSectorZonesByY(sector As xml_node) As Collection
        Dim lNodeList As New Collection

        If sector Is Nothing OrElse Not sector("class") = "sector" Then
            Return lNodeList
        End If

        Dim lSortList As New SortedList(Of String, xml_node)
        For Each lZone As xml_node In sector("connections.zones").Nodes
            Dim lPositionY As String = "0"
            If lZone("offset.position.y") IsNot Nothing Then
                lPositionY = lZone("offset.position.y")
            End If
            ' Subtracting Integer.MinValue shifts the signed Y into 0..4294967295, and D10
            ' zero-pads it so string order matches numeric order; e.g. y = -5 gives "2147483643"
            ' and y = 0 gives "2147483648". The id and name suffixes separate zones with equal Y,
            ' because a repeated key makes SortedList.Add throw.
            lSortList.Add((CLng(CInt(lPositionY)) - Integer.MinValue).ToString("D10") & "_" & lZone("id") & "_" & lZone("name"), lZone)
        Next

        For Each lPair As KeyValuePair(Of String, xml_node) In lSortList
            lNodeList.Add(lPair.Value)
        Next

        Return lNodeList
    End Function

    ''' <summary>
    ''' Same ordering as SortSectorZonesByY, applied to a zone's stations.
    ''' </summary>
    Private Function SortZoneStationsByY(zone As xml_node) As Collection
        Dim lNodeList As New Collection

        ' The class test is a substring check against "zone virtualzone", so classes "zone" and
        ' "virtualzone" both pass.
        If zone Is Nothing OrElse Not ("zone virtualzone").Contains(zone("class")) Then
            Return lNodeList
        End If

        Dim lSortList As New SortedList(Of String, xml_node)
        For Each lStation As xml_node In zone("connections.stations").Nodes
            Dim lPositionY As String = "0"
            If lStation("offset.position.y") IsNot Nothing Then
                lPositionY = lStation("offset.position.y")
            End If
            ' Only the id follows the padded Y here, so two stations sharing both Y and id would
            ' make Add throw.
            lSortList.Add((CLng(CInt(lPositionY)) - Integer.MinValue).ToString("D10") & "_" & lStation("id"), lStation)
        Next

        For Each lPair As KeyValuePair(Of String, xml_node) In lSortList
            lNodeList.Add(lPair.Value)
        Next

        Return lNodeList
    End Function

    ''' <summary>
    ''' Does nothing unless mUniverse is a galaxy with a clusters node, so the map fields keep their
    ''' previous values in that case.
    ''' </summary>
    Private Sub SetMapParams()
        If mUniverse Is Nothing Then
            Return
        End If

        Dim lClusters As Collection
        lClusters = Nothing
        If mUniverse("class") = "galaxy" Then
            lClusters = mUniverse("connections.clusters").Nodes()
        End If
        If lClusters Is Nothing Then
            Return
        End If

        Dim lGwx As Long = 0, lGex As Long = 0, lGwy As Long = 0, lGey As Long = 0
        Dim lGInit As Boolean = False

        ' The bounds are computed only once. Later calls read the cached minX/maxX/minZ/maxZ
        ' instead of rescanning the clusters, so a stale map.params node keeps its old bounds.
        If mUniverse("map.params") Is Nothing Then
            For Each lCluster As xml_node In lClusters
                If Not CBool(lCluster("hidden")) Then
                    If lCluster("offset") IsNot Nothing Then
                        Dim lCx As Long = lCluster("offset.position.x")
                        ' Map Y is the negated world Z. minZ and maxZ therefore store bounds of
                        ' -z, not of z.
                        Dim lCy As Long = -lCluster("offset.position.z")

                        If lGInit = False Then
                            lGwx = lCx
                            lGex = lCx
                            lGwy = lCy
                            lGey = lCy

                            lGInit = True
                        Else
                            If lCx < lGwx Then lGwx = lCx
                            If lCx > lGex Then lGex = lCx
                            If lCy < lGwy Then lGwy = lCy
                            If lCy > lGey Then lGey = lCy
                        End If
                    End If
                End If
            Next

            If mUniverse("map") Is Nothing Then
                mUniverse.Nodes.Add(New xml_node("map"))
            End If
            If mUniverse("map.params") Is Nothing Then
                mUniverse("map").Nodes().Add(New xml_node("params"))
            End If

            With CType(mUniverse("map.params"), xml_node)
                .Item("minX") = lGwx
                .Item("maxX") = lGex
                .Item("minZ") = lGwy
                .Item("maxZ") = lGey
            End With
        Else
            With CType(mUniverse("map.params"), xml_node)
                lGwx = .Item("minX")
                lGex = .Item("maxX")
                lGwy = .Item("minZ")
                lGey = .Item("maxZ")
            End With
        End If

        mapMinPoint.X = lGwx
        mapMinPoint.Y = lGwy
        mapGalaxyWidth = lGex - lGwx
        mapGalaxyHeight = lGey - lGwy

        mapOffsetX = 0
        mapOffsetY = 0
        mapScale = 0.0F

        Dim lScaleWidth As Single
        Dim lScaleHeight As Single

        ' Each scale is world units per pixel along one axis. The larger one decides the fit, so
        ' the galaxy fills that axis.
        lScaleWidth = mapGalaxyWidth / Container.ClientRectangle.Width
        lScaleHeight = mapGalaxyHeight / Container.ClientRectangle.Height

        Dim lUnknownSizeMapObject As svg = SVGImages("map_object")

        ' A 340000-unit border is turned into pixels and multiplied by the map_object image size
        ' divided by 100; that many pixels is taken off the axis before rescaling. For example,
        ' with width 10,000,000 on a 1000x800 client and an image width of 100, the first scale is
        ' 10000, the border is 34 px, lWid is 34, and the final scale is 10,000,000 / 966 ≈ 10352.
        If lScaleHeight > lScaleWidth Then
            mapScale = lScaleHeight

            Dim lBorder As Single
            lBorder = 340000

            Dim lOff As Single
            lOff = lBorder / mapScale

            Dim lWid As Integer
            lWid = lUnknownSizeMapObject.Height / 100.0F * lOff

            mapScale = mapGalaxyHeight / (Container.ClientRectangle.Height - lWid)
        ElseIf lScaleWidth > 0 Then
            mapScale = lScaleWidth

            Dim lBorder As Single
            lBorder = 340000

            Dim lOff As Single
            lOff = lBorder / mapScale

            Dim lWid As Integer
            lWid = lUnknownSizeMapObject.Width / 100.0F * lOff

            mapScale = mapGalaxyWidth / (Container.ClientRectangle.Width - lWid)
        End If

        ' Centers the scaled galaxy. In the example above this gives (1000 - 966) / 2 = 17. When
        ' mapScale stays 0, because both extents are zero, the offsets are half the client size.
        ' The Y offset is then moved up 2 pixels more.
        mapOffsetX = (Container.ClientRectangle.Width - If(mapScale > 0.0F, mapGalaxyWidth / mapScale, 0.0F)) / 2.0F
        mapOffsetY = (Container.ClientRectangle.Height - If(mapScale > 0.0F, mapGalaxyHeight / mapScale, 0.0F)) / 2.0F - 2.0F
    End Sub

    ''' <summary>
    ''' Defaults to gray. A single-sector cluster takes its owner's faction color only if that
    ''' sector has an owner. A cluster with no sectors node, or with no sectors at all, stays gray.
    ''' </summary>
    Private Function GetClusterColor(cluster As xml_node) As Color
        Dim clusterColor As Color
        clusterColor = Color.Gray

        If cluster("connections.sectors") IsNot Nothing Then
            Dim lSectors As Collection
            lSectors = cluster("connections.sectors").Nodes

            If lSectors.Count = 1 Then
                Dim lSector As xml_node
                lSector = lSectors(1)
                If lSector("owner") IsNot Nothing Then
                    Dim lOwner As String
                    lOwner = lSector("owner")

                    clusterColor = GetFactionColor(lOwner)
                End If
            Else

                ' Gathers the distinct owners, counting unowned sectors as "ownerless"; Collection
                ' keys ignore case. Only a cluster whose sectors all share one owner gets a
                ' faction color, so an all-unowned multi-sector cluster is colored as "ownerless",
                ' and mixed ownership stays gray.
                Dim lSecOwners As New Collection

                For Each lSector As xml_node In lSectors
                    If lSector("owner") IsNot Nothing Then
                        Dim lOwner As String
                        lOwner = lSector("owner")
                        If Not lSecOwners.Contains(lOwner) Then
                            lSecOwners.Add(lOwner, lOwner)
                        End If
                    Else
                        If Not lSecOwners.Contains("ownerless") Then
                            lSecOwners.Add("ownerless", "ownerless")
                        End If
                    End If
                Next

                If lSecOwners.Count = 1 Then
                    clusterColor = GetFactionColor(lSecOwners(1))
                End If
            End If

        End If

        Return clusterColor
    End Function

    ''' <summary>
    ''' Owned sectors get a translucent faction or relation color, and unowned sectors get opaque
    ''' gray shades. The result is returned by assigning to the function name.
    ''' </summary>
    Private Function GetSectorColor(sector As xml_node) As Color
        Dim lSectorColor As Color
        If sector("owner") IsNot Nothing Then

            lSectorColor = GetFactionColor(sector("owner"))

            If mSettingsPoliticalMap Then
                If sector("owner") = "player" Then
                    lSectorColor = Color.LimeGreen
                ElseIf sector("owner") = "ownerless" Then
                    lSectorColor = Color.DimGray
                Else
                    Dim lRelation As Single
                    lRelation = 0

                    ' Relations below lLimitRed are red, those below -10 are light red, and all
                    ' others (including 0, used when no player relation is found) are blue. At
                    ' -15, for example, the result is light red normally and red with trade
                    ' relations on; at -10 the light-red band is empty.
                    Dim lLimitRed As Integer
                    lLimitRed = -20
                    If mSettingsTradeRelation Then
                        lLimitRed = -10
                    End If

                    If mRelations.Contains(sector("owner")) Then

                        For Each lRel As xml_node In mRelations(sector("owner"))("relations").Nodes
                            If lRel("faction") = "player" Then
                                lRelation = ui_draw.ui_GetRelation(lRel("relation"))
                                Exit For
                            End If
                        Next

                    End If
                    If lRelation < lLimitRed Then
                        lSectorColor = Color.Red
                    ElseIf lRelation < -10 Then
                        lSectorColor = Color.FromArgb(245, 163, 163)
                    Else
                        lSectorColor = Color.Blue
                    End If
                End If
            End If

            ' The tracked sector gets alpha 200, and every other owned sector gets 100.
            If mTrackedSector = sector("name") Then
                GetSectorColor = Color.FromArgb(200, lSectorColor)
            Else
                GetSectorColor = Color.FromArgb(100, lSectorColor)
            End If
        Else
            If mTrackedSector = sector("name") Then
                GetSectorColor = Color.Gray
            Else
                GetSectorColor = Color.DimGray
            End If
        End If
    End Function

End Class
