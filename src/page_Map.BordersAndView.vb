Imports System.Drawing.Drawing2D

Partial Public Class page_Map
    Inherits ui_Page_Template


    'find objects with ware 

    'module for Mouse Over Tooltip
    'current objects that highlighted

    'search

    ''' <summary>
    ''' paint station from vanilla
    ''' </summary>
    Private Sub Paint_Station(g As Graphics, stationMapObject As xml_node, sectorRect As Rectangle)
        ' Sizes each station to 1/3.2 of its sector and places it from the sector centre in
        ' half-size units. For a 320x320 sector at (0,0) with offsetX 1 and no drag, the size is
        ' 100, locationX is 160+100*1/2=210, and the paint rectangle spans x 160 to 260.
        If g Is Nothing Or stationMapObject Is Nothing Then Return
        Dim station As xml_node
        Dim pp As New List(Of String)
        pp.Add("black")
        station = stationMapObject("tag")
        If station Is Nothing Then Return
        Dim uiTI As ui_draw.uiTRACKED_ITEM
        Dim mapObject As svg
        mapObject = stationMapObject("svg")
        Dim fillColor As Color = stationMapObject("color") 'color of faction
        Dim objectOffset As PointF
        objectOffset = New PointF(stationMapObject("offsetX"), stationMapObject("offsetY"))
        Dim sectorCenterX As Integer = sectorRect.X + sectorRect.Width / 2
        Dim sectorCenterY As Integer = sectorRect.Y + sectorRect.Height / 2
        Dim objectSizeW As Integer = sectorRect.Width / 3.2
        Dim objectSizeH As Integer = sectorRect.Height / 3.2
        Dim locationX As Integer = sectorCenterX + objectSizeW * objectOffset.X / 2 + mMouseMoveOffsetX
        Dim locationY As Integer = sectorCenterY + objectSizeH * objectOffset.Y / 2 + mMouseMoveOffsetY
        Dim rectPaint As New Rectangle(locationX - objectSizeW / 2, locationY - objectSizeH / 2, objectSizeW, objectSizeH)
        ' The computed rectangle and the "galaxy" view are written back into the station node, so
        ' the node itself records where it was last drawn.
        station("map.rectPaint") = rectPaint
        station("map.view") = "galaxy"

        Dim id As String = station("id")
        If id Is Nothing Then id = station("name")
        Dim rso As New RenderSectorObject(id)
        rso.AddSvgImage(mapObject.Id, rectPaint, 0, fillColor, True, pp.ToArray)
        ' The station is buffered before the visibility test, so stations outside the clip area
        ' are still kept in the render buffer.
        mRenderBuffer.Add(rso, id)

        ' Off-screen stations stop here, so they are neither drawn nor registered for hover
        ' tracking.
        If RectangleF.Intersect(g.VisibleClipBounds, rectPaint).IsEmpty Then Return

        ' The station currently under the mouse (matched by key) is drawn in white instead of its
        ' faction colour.
        If mObjectInfo IsNot Nothing AndAlso mObjectInfo("key") = station("key") Then
            fillColor = Color.White
        End If
        uiTI = ui_draw.uiDRAW_SVG(True, mapObject, ImageLayout.Zoom, Nothing, rectPaint, Color.Transparent, fillColor, True, pp.ToArray, 0, False, Nothing)
        If mUpdateExcalamations And mRelocatedStation Is Nothing AndAlso Not uiTI Is Nothing Then
            ' During a full update, any cached analyzer exclamations are dropped, so the tooltip
            ' is rebuilt from current data.
            If mFullUpdateExclamations And station("analyzer.exclamations") IsNot Nothing Then
                station("analyzer").RemoveSubNodes(New String() {"exclamations"})
            End If
            SetStateTooltipCallback(uiTI, station, CStr(station("id")))
            ' Scales the SVG's tracked polygon into screen space by the ratio of the paint
            ' rectangle to the SVG size. This keeps the hover area matched to the drawn shape.
            uiTI.Polygon = ScalePolygon(mapObject.TrackedPolygon, rectPaint.Location, rectPaint.Width / mapObject.Width, rectPaint.Height / mapObject.Height)
            mTrackedItems.Add(uiTI, , 1)
        End If


    End Sub
    ''' <summary>
    ''' Builds the six edges of a flat-topped hexagon and keeps only the edges that face no
    ''' neighbouring cluster of the same system. The result is one combined outline per system. Both
    ''' the edge points and the chosen edges are cached in the cluster's "map" node.
    ''' </summary>
    Private Sub Paint_System_Borders(paths As RenderPaths, galaxy As xml_node, cluster As xml_node, rectPaint As Rectangle, clusterColor As Color, systemBorderPenWidth As Single)
        Dim borderPen As New Pen(clusterColor, systemBorderPenWidth)
        borderPen.EndCap = Drawing2D.LineCap.Round
        borderPen.StartCap = Drawing2D.LineCap.Round

        Dim xPoint As List(Of List(Of Point)) = New List(Of List(Of Point))
        Dim hexagon = 1
        Dim centerX = rectPaint.X
        Dim centerY = rectPaint.Top + CInt(rectPaint.Height / 2)

        ' Edge points are recomputed whenever the map has moved, because they are screen
        ' coordinates. Otherwise the cached list is reused.
        If mMapMoved Or mMapWasMoved Or cluster("map.system_border_points") Is Nothing Then
            ' The start point is the left vertex, and it is rotated about the hexagon centre in
            ' 60° steps. Rotating by 60° also yields the endpoint of the previous segment. With a
            ' width of 100 (len 50), the first rotation lands about 25 px right of and 43 px above
            ' the left vertex, so segment 0 is the upper-left (NW) edge. Segment 1 runs to about
            ' (X+75, top), making it the N edge. The seventh segment repeats segment 0, and only
            ' indices 0 to 5 are read.
            Dim len As Integer = rectPaint.Width / 2
            Dim centerHexagonX = centerX
            Dim centerHexagonY = centerY - len
            Dim centerHexagon As New Point(centerHexagonX + len, centerHexagonY + len)
            Dim startPoint = New Point(centerHexagonX, centerHexagonY + len)
            Dim prevX = startPoint.X
            Dim prevY = startPoint.Y
            While hexagon <= 7
                Dim angle As Single = (60 * hexagon) * Math.PI / 180
                Dim x As Integer = Math.Round((startPoint.X - centerHexagon.X) * Math.Cos(angle) - (startPoint.Y - centerHexagon.Y) * Math.Sin(angle) + centerHexagon.X)
                Dim y As Integer = Math.Round((startPoint.X - centerHexagon.X) * Math.Sin(angle) + (startPoint.Y - centerHexagon.Y) * Math.Cos(angle) + centerHexagon.Y)
                Dim coordPoint As New List(Of Point)
                xPoint.Add(coordPoint)
                coordPoint.Add(New Point(prevX, prevY))
                coordPoint.Add(New Point(x, y))
                prevX = x
                prevY = y
                hexagon += 1
            End While
            If cluster("map") Is Nothing Then cluster.Nodes.Add(New xml_node("map"))
            If cluster("map.system_border_points") Is Nothing Then
                cluster("map").Nodes.add(New xml_node("system_border_points"))
            End If
            cluster("map.system_border_points") = xPoint 'save cluster system borders to speed up paint
        Else
            xPoint = cluster("map.system_border_points")
        End If

        ' Edge selection depends only on world positions, so it runs once per cluster and is not
        ' redone when the map moves.
        If cluster("map.system_border") Is Nothing Then
            Dim clusterOffsetX As Long = cluster("offset.position.x")
            ' World z is negated so that a larger z means further up the screen (a smaller y),
            ' matching the N/S naming below.
            Dim clusterOffsetY As Long = -cluster("offset.position.z")
            Dim systemId As Integer = cluster("properties.identification.system")

            Dim closeClusters As New Microsoft.VisualBasic.Collection
            ' Without a system id, no neighbours are collected, so all six edges are drawn.
            If cluster("properties.identification.system") IsNot Nothing Then
                For Each cluster2Item In galaxy("connections.clusters").Nodes
                    Dim cluster2 As xml_node = cluster2Item
                    If cluster2("properties.identification.system") = systemId AndAlso Not cluster2("name") = cluster("name") Then
                        Dim clusterNeighborOffsetX As Long = cluster2("offset.position.x")
                        Dim clusterNeighborOffsetY = -cluster2("offset.position.z")
                        Dim distance As Long = Math.Sqrt((clusterNeighborOffsetX - clusterOffsetX) ^ 2 + (clusterNeighborOffsetY - clusterOffsetY) ^ 2)
                        ' Only clusters of the same system within 20,000,000 world units count as
                        ' neighbours.
                        If distance <= 20000000 Then closeClusters.Add(cluster2, cluster2("name"))
                    End If
                Next
            End If

            Dim placeNW As Boolean = True
            Dim placeN As Boolean = True
            Dim placeNE As Boolean = True
            Dim placeSE As Boolean = True
            Dim placeS As Boolean = True
            Dim placeSW As Boolean = True

            For Each neighborCluster As xml_node In closeClusters
                Dim clusterNeighborOffsetX As Long = neighborCluster("offset.position.x")
                Dim clusterNeighborOffsetY = -neighborCluster("offset.position.z")
                ' Diagonal edges need a neighbour that differs in both axes, while N and S need an
                ' exactly equal x. A neighbour at the same y (directly east or west) hides no
                ' edge. For example, a cluster at (0,0) with a neighbour at x -10,000,000 and z
                ' 5,000,000 (y -5,000,000) loses its NW edge.
                If (clusterNeighborOffsetX < clusterOffsetX) And clusterNeighborOffsetY < clusterOffsetY Then placeNW = False
                If (clusterNeighborOffsetX = clusterOffsetX) And clusterNeighborOffsetY < clusterOffsetY Then placeN = False
                If (clusterNeighborOffsetX > clusterOffsetX) And clusterNeighborOffsetY < clusterOffsetY Then placeNE = False
                If (clusterNeighborOffsetX > clusterOffsetX) And clusterNeighborOffsetY > clusterOffsetY Then placeSE = False
                If (clusterNeighborOffsetX = clusterOffsetX) And clusterNeighborOffsetY > clusterOffsetY Then placeS = False
                If (clusterNeighborOffsetX < clusterOffsetX) And clusterNeighborOffsetY > clusterOffsetY Then placeSW = False
            Next

            If cluster("map.system_border") Is Nothing Then cluster("map").Nodes.add(New xml_node("system_border"))
            cluster("map.system_border").Nodes.Clear()

            ' Each stored value is the segment index that matches the hexagon geometry above,
            ' keyed by its direction name.
            If placeNW Then cluster("map.system_border").Nodes.Add(0, "NW")
            If placeN Then cluster("map.system_border").Nodes.Add(1, "N")
            If placeNE Then cluster("map.system_border").Nodes.Add(2, "NE")
            If placeSE Then cluster("map.system_border").Nodes.Add(3, "SE")
            If placeS Then cluster("map.system_border").Nodes.Add(4, "S")
            If placeSW Then cluster("map.system_border").Nodes.Add(5, "SW")
        End If

        If Not cluster("map.system_border") Is Nothing And Not cluster("map.system_border_points") Is Nothing Then
            Dim borderPath As New GraphicsPath
            ' Each kept edge becomes its own figure, so the outline has gaps wherever neighbours
            ' touch.
            For Each num As Integer In cluster("map.system_border").Nodes
                borderPath.StartFigure()
                borderPath.AddLine(xPoint(num)(0), xPoint(num)(1))
            Next
            Dim patchColor As String = Nothing
            If Not cluster("patch") Is Nothing Then patchColor = cluster("patch")
            paths.AddPath(borderPen, borderPath, "system_border", patchColor, Nothing)
            borderPath.Dispose()
        End If

        borderPen.Dispose()
    End Sub 'paint system border with cluster color
    ''' <summary>
    ''' Grows the rectangle by 4 px on each side and adds a circle plus four tick lines. Each tick
    ''' starts 5 px outside the circle and extends one diameter outward. For (100,100,20,20), the
    ''' circle is (96,96,28,28) and the top tick runs from y 91 to y 68. The shape is added twice,
    ''' first as a 3 px goldenrod outline and then as a 1 px yellow line over it, into the render
    ''' buffer rather than drawn directly.
    ''' </summary>
    Private Sub Paint_Target_Location(g As Graphics, rectPaint As Rectangle)
        Dim locationpen As New Pen(Color.Goldenrod, 3)
        rectPaint.Offset(-4, -4)
        rectPaint.Width += 8
        rectPaint.Height += 8
        Dim pointX As Integer = rectPaint.X + rectPaint.Width / 2
        Dim pointY As Integer = rectPaint.Y + rectPaint.Height / 2
        Dim styleBorder As New RenderPaths
        For i = 1 To 2
            If i = 2 Then
                locationpen.Color = Color.Yellow
                locationpen.Width = 1
            End If
            Dim location As New GraphicsPath
            location.StartFigure()
            location.AddEllipse(rectPaint)
            location.StartFigure()
            location.AddLine(pointX, rectPaint.Y - 5, pointX, rectPaint.Y - rectPaint.Height)
            location.StartFigure()
            location.AddLine(pointX, rectPaint.Y + rectPaint.Height + 5, pointX, rectPaint.Y + rectPaint.Height + rectPaint.Height)
            location.StartFigure()
            location.AddLine(rectPaint.X - 5, pointY, rectPaint.X - rectPaint.Width, pointY)
            location.StartFigure()
            location.AddLine(rectPaint.X + rectPaint.Width + 5, pointY, rectPaint.X + rectPaint.Width + rectPaint.Width, pointY)
            styleBorder.AddPath(locationpen, location, Nothing, "target_location", Nothing)
            location.Dispose()
        Next
        mRenderBuffer.Add(styleBorder, "target_location")
        locationpen.Dispose()
    End Sub 'draw target location circle

    ''' <summary>
    ''' Clears hover, highlight and group state before the map parameters are reset. All move and
    ''' tracking flags are raised so the first paint rebuilds borders and hover items. The galaxy's
    ''' complex is looked up only after painting.
    ''' </summary>
    Public Sub SetGalaxy(galaxy As xml_node)
        mObjectInfo = Nothing
        mHighlightObject = Nothing
        mShipInfo = Nothing
        mUniverse = galaxy
        mGroups.Clear()
        mGroupsState.Clear()
        SetMapParams()
        mMapMoved = True
        mUpdateExcalamations = True
        If mSearchMask IsNot Nothing Then
            GalaxyUpdateSearchParams(mUniverse, mSearchMask)
        Else
            GalaxyUpdateSearchParams(mUniverse, "")
        End If
        Painting()
        If Not galaxy Is Nothing AndAlso Not galaxy("complex") Is Nothing Then
            If Complexes.Contains(galaxy("complex")) Then
                mGalaxyComplex = Complexes.Item(galaxy("complex"))
            End If
        End If
    End Sub
    ''' <summary>
    ''' mFullUpdateExclamations stays true only for this one Painting() call, so cached station
    ''' exclamations are discarded exactly once per update.
    ''' </summary>
    Public Sub Update()
        mMapMoved = True
        mUpdateExcalamations = True
        mFullUpdateExclamations = True
        mShipInfo = Nothing
        setAvailableWares()

        If mSearchMask IsNot Nothing Then
            GalaxyUpdateSearchParams(mUniverse, mSearchMask)
        Else
            GalaxyUpdateSearchParams(mUniverse, "")
        End If

        Painting()
        mFullUpdateExclamations = False
    End Sub
    ''' <summary>
    ''' Rescaling resets the map parameters and repaints everything. Otherwise the existing render
    ''' buffer is replayed, and only a missing buffer forces a full paint.
    ''' </summary>
    Public Sub Redraw(Optional rescaleMap As Boolean = False)
        If rescaleMap Then
            SetMapParams()
            mMapMoved = True
            mUpdateExcalamations = True
            mTrackedMapRectange = Nothing
            Painting()
        Else
            If mRenderBuffer Is Nothing Then
                Painting()
            Else
                Rendering()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Zooms only when updateView is set or the sector is smaller than the threshold. The ratio
    ''' uses height, or width when the view is taller than it is wide, but the zoom factor always
    ''' uses height. Example: a sector 300 px high in a 600 px view gives a ratio of 0.5, so scale =
    ''' 0.9/0.5 = 1.8.
    ''' </summary>
    Public Sub ShowSector(sector As xml_node, Optional updateView As Boolean = False, Optional offset As Object = Nothing, _
    Optional TurnOnShowShips As Boolean = False)
        If mUniverse Is Nothing Then Return
        If sector Is Nothing Then Return
        If sector("map.rectPaint") Is Nothing Then Return
        Dim sectorRect As Rectangle = sector("map.rectPaint")
        Dim g As Graphics = Me.Container.CreateGraphics
        Dim sectorViewScale As Single = sectorRect.Height / g.VisibleClipBounds.Height
        If g.VisibleClipBounds.Height > g.VisibleClipBounds.Width Then sectorViewScale = sectorRect.Width / g.VisibleClipBounds.Width
        If TurnOnShowShips Then mSettingsShowShips = True
        If updateView Or (sectorViewScale < sectorViewValue) Then
            mHighlightObject = Nothing
            Dim scale As Single = (sectorViewValue + 0.1) / (sectorRect.Height / g.VisibleClipBounds.Height)
            Dim offsetX As Single = 0
            Dim offsetY As Single = 0
            Dim scaleView As Single = 1
            Dim sectorOffsetX As Integer = 0
            Dim sectorOffsetY As Integer = 0
            ' The optional offset array holds x, y, an extra zoom factor and, optionally, an
            ' object to highlight. x and y are converted to map units by the sector's full-view
            ' scale and measured from the sector's centre. y is negated.
            If Not offset Is Nothing AndAlso offset.Length >= 3 Then
                Dim unScale As Single = GetSectorFullViewScale(sector)
                Dim sectorSize As Size = sector("map.size")
                sectorOffsetX = (-sectorSize.Width / 2 - sector("map.sizeRect").X) / unScale
                sectorOffsetY = (-sectorSize.Height / 2 - sector("map.sizeRect").y) / unScale
                offsetX = (offset(0) / unScale) + sectorOffsetX
                offsetY = (-offset(1) / unScale) - sectorOffsetY
                scaleView = offset(2)
                If offset.Length >= 4 Then
                    mHighlightObject = offset(3)
                End If
                mSearchEnabled = False
                mFilterEnabled = False
                RaiseEvent FilterOrSearchDisabled()
            End If

            ' Shifts by the sector's map position and the optional offset, applies the combined
            ' zoom, and then adds half the view size.
            mapOffsetX = (mapOffsetX - sector("map.x") - offsetX) * scale * scaleView + g.VisibleClipBounds.Width / 2
            mapOffsetY = (mapOffsetY - sector("map.y") - offsetY) * scale * scaleView + g.VisibleClipBounds.Height / 2
            mapScale /= scale * scaleView
            mMapMoved = True
            mUpdateExcalamations = True
            Painting()
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Creates the buffer on first use. Afterwards every entry is disposed before the buffer is
    ''' cleared, which releases the drawing resources each object holds.
    ''' </summary>
    Private Sub ClearRenderBuffer()
        If mRenderBuffer Is Nothing Then
            mRenderBuffer = New Microsoft.VisualBasic.Collection
        Else
            For Each renderObject In mRenderBuffer
                renderObject.Dispose()
            Next
            mRenderBuffer.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Returns the view-minus-point vector scaled by z, capped at length 100. Vectors shorter than
    ''' 5 become zero, and z is also zeroed through ByRef. With z=2 and a difference of (60,80), the
    ''' vector is (120,160) with length 200, which is scaled to (60,80). A difference of (1,1) gives
    ''' a length of about 2.83, so the result is zero.
    ''' </summary>
    Private Function GetEclipticOffset(x As Single, y As Single, ByRef z As Single, viewX As Single, viewY As Single)
        Dim offsetX As Single = (viewX - x) * z
        Dim offsetY As Single = (viewY - y) * z
        Dim offsetFull As Single = Math.Sqrt(offsetX * offsetX + offsetY * offsetY)
        If offsetFull > 100 Then
            Dim offsetScale As Single = 100 / offsetFull
            offsetX *= offsetScale
            offsetY *= offsetScale
        ElseIf offsetFull < 5 Then
            offsetX = 0
            offsetY = 0
            z = 0
        End If
        Return New Single() {offsetX, offsetY}
    End Function 'vektor to center

    ''' <summary>
    ''' Picks exactly one tooltip mode, in priority order: analysis (only when a ware id is set),
    ''' then search, then balance, then the normal view.
    ''' </summary>
    Private Function GetGalaxyToolTipExclamations(galaxy As xml_node) As Microsoft.VisualBasic.Collection
        If galaxy Is Nothing Then Return Nothing
        Dim exclamations As Microsoft.VisualBasic.Collection
        If mSettingsAnalize And mAnalizedWareId IsNot Nothing Then
            exclamations = GetGalaxyAnalizeExclamations(galaxy, mAnalizedWareId, mSettingsTradeRelation, mRelations, mSettingsAnalyzeOffers)
        ElseIf mSearchEnabled Then
            exclamations = GetGalaxySearchExclamation(galaxy, mSearchMask)
        ElseIf mTooltipBalanceMode Then
            exclamations = GetGalaxyBalanceExclamations(galaxy, mSettingsTradeRelation, mRelations)
        Else
            exclamations = GetGalaxyExclamations(galaxy, mSettingsTradeRelation, mRelations, mSettingsShowResourceAreas)
        End If
        Return exclamations
    End Function

    ''' <summary>
    ''' Uses the same mode priority as the galaxy tooltip, applied to a single sector.
    ''' </summary>
    Private Function GetSectorToolTipExclamations(sector As xml_node) As Microsoft.VisualBasic.Collection
        If sector Is Nothing Then Return Nothing
        Dim exclamations As Microsoft.VisualBasic.Collection = Nothing
        If mSettingsAnalize And mAnalizedWareId IsNot Nothing Then
            exclamations = GetSectorAnalizeExclamation(sector, mAnalizedWareId, mSettingsTradeRelation, mRelations, mSettingsAnalyzeOffers)
        ElseIf mSearchEnabled Then
            exclamations = GetSectorSearchExclamation(sector, mSearchMask)
        ElseIf mTooltipBalanceMode Then
            exclamations = GetSectorBalanceExclamations(sector, mSettingsTradeRelation, mRelations)
        Else
            exclamations = GetSectorExclamations(sector, mSettingsTradeRelation, mRelations, mSettingsShowResourceAreas)
        End If
        Return exclamations
    End Function
    Private Function GetStationToolTipExclamations(station As xml_node) As Collection
        If station Is Nothing Then Return Nothing
        Dim res As Collection = Nothing

        ' Stations have no search mode. Analysis needs calculator.balance; without it, the default
        ' station set is used.
        If mSettingsAnalize And Not mAnalizedWareId Is Nothing Then
            If station("calculator.balance") IsNot Nothing Then
                res = GetStationAnalizeExclamation(station, mAnalizedWareId, mSettingsTradeRelation, mRelations)
            Else
                res = GetStationExclamations(station, True, True, True, True, False)
            End If
        ElseIf mTooltipBalanceMode Then
            ' добавляем в вывод показ потребностей
            res = GetStationBalanceExclamations(station)
        Else
            res = GetStationExclamations(station, True, True, True, True, False)
        End If

        Return res
    End Function
End Class
