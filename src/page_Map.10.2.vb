' Works out, caches and applies a map scale for each sector node, and picks faction colours.
' GetSectorScale builds a padded bounding box around the sector's contents in world units and
' turns it into world units per pixel of the sector's paint rectangle. GetSectorFullViewScale
' multiplies that by a diagonal-ratio factor and derives drawing offsets. Results go back into the
' sector node under "map.*" keys, together with the ShowResourceAreas and ShowShips settings they
' were built with, so later calls only recompute when those settings, the paint rectangle or
' mMapMoved change. SetStationLocation reads these cached values to turn the mouse position back
' into sector coordinates.
Partial Public Class page_Map
    Inherits ui_Page_Template


    ''' <summary>
    ''' Returns world units per pixel for the sector. The lock keeps concurrent callers from reading
    ''' or writing the sector's cached "map.*" values halfway through a recompute.
    ''' </summary>
    Private Function GetSectorScale(sector As xml_node) As Single
        SyncLock mSectorsScaleSyncLock
            Dim rScale As Single

            ' A sector without zones gets a neutral scale of 1, and nothing is cached for it.
            If sector Is Nothing OrElse sector("connections.zones") Is Nothing Then Return 1

            rScale = 1

            ' Recomputes when the map moved, when any cached value is missing, or when the
            ' resource-area or ship setting differs from the one the cache was built with.
            ' Otherwise the stored "map.scale" is returned as is.
            If mMapMoved Or sector("map.size") Is Nothing Or sector("map.sizeRect") Is Nothing Or sector("map.scale") Is Nothing Or Not sector("map.size_withResourceAreas") = mSettingsShowResourceAreas Or Not sector("map.size_withShips") = mSettingsShowShips Then
                Dim rSizeParams As xml_node = CType(sector("map.sizeParams"), xml_node)
                Dim minX As Single = 0
                Dim maxX As Single = 0
                Dim minZ As Single = 0
                Dim maxZ As Single = 0
                Dim sizeX As Single = 0
                Dim sizeZ As Single = 0

                ' The bounding box is rebuilt only when it was never stored or a display setting
                ' changed. When only mMapMoved or a missing scale triggered the recompute, the
                ' stored extents are reused and only the scale below is redone.
                If rSizeParams Is Nothing Or Not sector("map.size_withResourceAreas") = mSettingsShowResourceAreas Or Not sector("map.size_withShips") = mSettingsShowShips Then
                    ' cInit stays False until the first point is fed to SetSectorMinMax, so that
                    ' point seeds the box instead of the zero defaults.
                    Dim cInit As Boolean = False
                    Dim areaX As Single = 0
                    Dim areaY As Single = 0
                    Dim sectorParent As xml_node = CType(sector("parent"), xml_node)

                    If mSettingsShowResourceAreas Then
                        If sector("resourceareas") IsNot Nothing Then
                            ' Each resource area point widens the box by this many units in all
                            ' four directions.
                            Dim cAreaSize As Integer = 32000

                            For Each xmlArea As xml_node In sector("resourceareas").Nodes
                                areaX = xmlArea("x")
                                areaY = xmlArea("z")
                                SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, areaX, areaY, cAreaSize)
                            Next
                        End If

                        If mSettingsShowResourceAreas Then
                            If sectorParent("connections.regions") IsNot Nothing Then

                                For Each xmlRegion As xml_node In sectorParent("connections.regions").Nodes
                                    If xmlRegion("resources") Is Nothing = False AndAlso Not xmlRegion("resources").Nodes.Count = 0 Then
                                        ' Regions of the parent that hold resources are projected
                                        ' onto the sector. Their rectangle is moved into
                                        ' sector-local coordinates by subtracting the sector's
                                        ' offset, and both corners are added to the box.
                                        Dim rect As RectangleF = RegionToSectorProjection(sector, xmlRegion)
                                        Dim intersectRegion = SectorIntersectRegion(sector, xmlRegion)

                                        If rect.IsEmpty And intersectRegion Then
                                            Debug.WriteLine("Region intersects the sector but its projection is empty.")
                                        End If

                                        If Not rect.IsEmpty Then
                                            rect.X = rect.X - sector("offset.position.x")
                                            rect.Y = rect.Y - sector("offset.position.z")
                                            SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, rect.X, rect.Y)
                                            SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, rect.X + rect.Width, rect.Y + rect.Height)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If

                    If sectorParent("connections.sechighways") IsNot Nothing Then

                        For Each xmlHighway As xml_node In sectorParent("connections.sechighways").Nodes
                            Dim xmlPort As xml_node

                            ' Only highways with both ends set are considered. An end contributes
                            ' its offset position only if its port's parent is this sector.
                            If Not (xmlHighway("entrypoint.destination") Is Nothing Or xmlHighway("exitpoint.destination") Is Nothing) Then
                                If xmlHighway("entrypoint.destination")("parent")("name") = sector("name") Then
                                    xmlPort = CType(xmlHighway("entrypoint.destination"), xml_node)
                                    areaX = xmlPort("offset.position.x")
                                    areaY = xmlPort("offset.position.z")
                                    SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, areaX, areaY)
                                End If

                                If xmlHighway("exitpoint.destination")("parent")("name") = sector("name") Then
                                    xmlPort = CType(xmlHighway("exitpoint.destination"), xml_node)
                                    areaX = xmlPort("offset.position.x")
                                    areaY = xmlPort("offset.position.z")
                                    SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, areaX, areaY)
                                End If
                            End If
                        Next
                    End If

                    ' Stations, ships, objects, asteroids and gates are positioned relative to
                    ' their zone, so each point is the zone offset plus the item's own offset.
                    For Each xmlZone As xml_node In sector("connections.zones").Nodes
                        Dim zoneX As Single = xmlZone("offset.position.x")
                        Dim zoneY As Single = xmlZone("offset.position.z")

                        If xmlZone("connections.stations") IsNot Nothing Then
                            For Each xmlStation As xml_node In xmlZone("connections.stations").Nodes
                                areaX = zoneX + xmlStation("offset.position.x")
                                areaY = zoneY + xmlStation("offset.position.z")
                                SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, areaX, areaY)
                            Next
                        End If

                        If mSettingsShowShips Then
                            If xmlZone("connections.ships") IsNot Nothing Then
                                For Each xmlShip As xml_node In xmlZone("connections.ships").Nodes
                                    ' Only ships whose connection is "space" count, so ships
                                    ' attached to something else do not stretch the box.
                                    If xmlShip("connection") = "space" Then
                                        areaX = zoneX + xmlShip("offset.position.x")
                                        areaY = zoneY + xmlShip("offset.position.z")
                                        SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, areaX, areaY)
                                    End If
                                Next
                            End If
                        End If

                        If xmlZone("connections.objects") IsNot Nothing Then
                            For Each xmlObject As xml_node In xmlZone("connections.objects").Nodes
                                areaX = zoneX + xmlObject("offset.position.x")
                                areaY = zoneY + xmlObject("offset.position.z")
                                SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, areaX, areaY)
                            Next
                        End If

                        If xmlZone("connections.asteroids") IsNot Nothing Then
                            For Each xmlAsteroid As xml_node In xmlZone("connections.asteroids").Nodes
                                areaX = zoneX + xmlAsteroid("offset.position.x")
                                areaY = zoneY + xmlAsteroid("offset.position.z")
                                SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, areaX, areaY)
                            Next
                        End If

                        If xmlZone("connections.gates") IsNot Nothing Then
                            For Each xmlGate As xml_node In xmlZone("connections.gates").Nodes
                                areaX = zoneX + xmlGate("offset.position.x")
                                areaY = zoneY + xmlGate("offset.position.z")
                                SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, areaX, areaY)
                            Next
                        End If
                    Next

                    If sector("connections.zonehighways") IsNot Nothing Then

                        For Each xmlZoneHighway As xml_node In sector("connections.zonehighways").Nodes
                            ' Zone highway geometry comes from the global MapGlobal.Zonehighways
                            ' table by name. Only "splinetube" boundaries are used.
                            If MapGlobal.Zonehighways.Contains(CStr(xmlZoneHighway("name"))) Then
                                Dim xmlBoundary As xml_node = CType(CType(MapGlobal.Zonehighways(xmlZoneHighway("name")), xml_node)("boundaries"), xml_node)

                                If Not (xmlBoundary Is Nothing OrElse Not xmlBoundary("boundary.class") = "splinetube") Then
                                    Dim boundaryPoints As Collection = CType(xmlBoundary("boundary").Nodes, Collection)

                                    If xmlBoundary IsNot Nothing Then
                                        Dim count As Integer = 0
                                        Dim xmlPointStart As xml_node = Nothing
                                        Dim xmlPointEnd As xml_node = Nothing

                                        ' The start point is taken only from the first child, and
                                        ' only if that child is not named "size". The end point is
                                        ' the last non-"size" child after it. So only the two ends
                                        ' of the spline widen the box, not its middle points.
                                        For Each xmlBoundaryPoint As xml_node In boundaryPoints
                                            count += 1
                                            If xmlBoundaryPoint.Name <> "size" Then
                                                If count = 1 Then
                                                    xmlPointStart = xmlBoundaryPoint
                                                Else
                                                    xmlPointEnd = xmlBoundaryPoint
                                                End If
                                            End If
                                        Next

                                        If xmlPointStart IsNot Nothing Then
                                            areaX = xmlPointStart("x")
                                            areaY = xmlPointStart("z")
                                            SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, areaX, areaY)
                                        End If

                                        If xmlPointEnd IsNot Nothing Then
                                            areaX = xmlPointEnd("x")
                                            areaY = xmlPointEnd("z")
                                            SetSectorMinMax(cInit, minX, maxX, minZ, maxZ, areaX, areaY)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' add sector background padding
                    minX -= 25000
                    minZ -= 25000
                    maxX += 25000
                    maxZ += 25000

                    ' The padding adds 50000 to each side length. For example, contents spanning
                    ' -10000..40000 on X end up with minX -35000 and sizeX 100000.
                    sizeX = maxX - minX
                    sizeZ = maxZ - minZ

                    If sizeX = 0 And sizeZ = 0 Then sizeX = 1 'prevent errors

                    ' A degenerate axis borrows the other axis's length and moves its minimum back
                    ' by half of it, so the old edge sits in the middle of the new span.
                    If sizeX < 1 Then
                        sizeX = sizeZ
                        minX -= sizeX / 2
                    End If

                    If sizeZ < 1 Then
                        sizeZ = sizeX
                        minZ -= sizeZ / 2
                    End If

                    ' The "sizeParams" node is created once under "map" and then reused on every
                    ' later recompute.
                    If rSizeParams Is Nothing Then
                        sector("map").Nodes.Add(New xml_node("sizeParams"))
                    End If
                    rSizeParams = CType(sector("map.sizeParams"), xml_node)

                    rSizeParams("minX") = minX
                    rSizeParams("minZ") = minZ
                    rSizeParams("sizeX") = sizeX
                    rSizeParams("sizeZ") = sizeZ
                    ' Dropping "scaleBy" forces the axis choice below to be redone for the new
                    ' extents.
                    rSizeParams.RemoveAttributes("scaleBy")
                    ' Size takes integers, so "map.size" holds the rounded box dimensions, while
                    ' "map.sizeRect" keeps the exact floating-point box.
                    sector("map.size") = New Size(sizeX, sizeZ)
                    sector("map.sizeRect") = New RectangleF(minX, minZ, sizeX, sizeZ)
                    sector("map.size_withResourceAreas") = mSettingsShowResourceAreas
                    sector("map.size_withShips") = mSettingsShowShips
                    ' drawDX and drawDY are the negated centre of the box. For example, minX
                    ' -25000 with sizeX 100000 gives -50000 + 25000 = -25000, the negation of
                    ' centre X 25000.
                    sector("map.drawDX") = -sector("map.size").Width / 2 - sector("map.sizeRect").X
                    sector("map.drawDY") = -sector("map.size").Height / 2 - sector("map.sizeRect").Y
                End If


                sizeX = rSizeParams("sizeX")
                sizeZ = rSizeParams("sizeZ")
                Dim scaleBy As String = rSizeParams("scaleBy")
                ' When no "map.rectPaint" is stored, the conversion yields an empty rectangle, so
                ' the zero check below returns 1 without caching a scale.
                Dim rectPaint As Rectangle = CType(sector("map.rectPaint"), Rectangle)

                If scaleBy Is Nothing Then
                    If rectPaint.Width = 0 Or rectPaint.Height = 0 Then Return rScale

                    ' The larger of the two ratios is kept so the whole box fits the paint
                    ' rectangle. For example, 100000x60000 units in a 500x400 rectangle gives 200
                    ' and 150, so the scale is 200 and scaleBy becomes "x".
                    Dim scaleX As Single = sizeX / rectPaint.Width
                    Dim scaleY As Single = sizeZ / rectPaint.Height


                    If scaleY > scaleX Then
                        rScale = scaleY
                        rSizeParams("scaleBy") = "y"
                    Else
                        rScale = scaleX
                        rSizeParams("scaleBy") = "x"
                    End If

                    If rScale = 0 Then rScale = 1
                Else
                    ' Once an axis is chosen it sticks. Later recomputes, such as after mMapMoved,
                    ' reuse that axis against the current paint rectangle instead of comparing
                    ' both again.
                    If scaleBy = "y" Then
                        rScale = sizeZ / rectPaint.Height
                    Else
                        rScale = sizeX / rectPaint.Width
                    End If
                End If

                sector("map.scale") = rScale
            Else
                rScale = sector("map.scale")
            End If

            Return rScale
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the base scale multiplied by the cached rk factor, and stores the screen offsets
    ''' used to draw the sector. GetSectorScale runs first, outside this second lock, so "map.size"
    ''' is current before rk is derived.
    ''' </summary>
    Private Function GetSectorFullViewScale(sector As xml_node) As Single
        Dim rScale As Single = GetSectorScale(sector)

        SyncLock mSectorsFullViewScaleSyncLock
            ' rk is rebuilt when missing, when either display setting changed, or when the paint
            ' rectangle differs from the one rk was computed for.
            If sector("map.rk") Is Nothing Or Not sector("map.rk_withResourceAreas") = mSettingsShowResourceAreas Or Not sector("map.rk_withShips") = mSettingsShowShips Or Not Object.Equals(sector("map.rk_rectPaint"), sector("map.rectPaint")) Then
                Dim sectorSize As Size = CType(sector("map.size"), Size)
                Dim sectorRectPaint As Rectangle = CType(sector("map.rectPaint"), Rectangle)
                Dim rk As Single = 1.6F
                Dim clientHalfZoom As Single = 1.6

                ' Compares half-diagonals. The client one uses the paint rectangle shrunk by 1.6,
                ' and the sector one uses the sector size in pixels at the base scale. For
                ' example, an 800x600 rectangle becomes 500x375, giving about 312. A 100000x75000
                ' sector at scale 125 is 800x600 pixels, giving 500. So rk is about 1.6.
                Dim hypoClient As Integer = CInt(Math.Sqrt(Math.Pow(sectorRectPaint.Width / clientHalfZoom, 2) + Math.Pow(sectorRectPaint.Height / clientHalfZoom, 2)) / 2)
                Dim hypoSector As Integer = CInt(Math.Sqrt(Math.Pow(sectorSize.Width / rScale, 2) + Math.Pow(sectorSize.Height / rScale, 2)) / 2)

                ' If either half-diagonal rounds to zero, rk keeps its 1.6 default instead of
                ' dividing by zero.
                If hypoClient <> 0 And hypoSector <> 0 Then
                    rk = hypoSector / hypoClient
                End If

                sector("map.rk") = rk
                sector("map.rk_withResourceAreas") = mSettingsShowResourceAreas
                sector("map.rk_withShips") = mSettingsShowShips
                sector("map.rk_rectPaint") = sectorRectPaint
            End If

            rScale *= sector("map.rk")
            Dim scaleDD As Single = 1 / rScale
            ' The offsets add the centre shift converted to pixels to the sector's map position. Y
            ' is subtracted because world Z grows opposite to screen Y.
            sector("map.drawOffsetX") = CInt(sector("map.x") + sector("map.drawDX") * scaleDD)
            sector("map.drawOffsetY") = CInt(sector("map.y") - sector("map.drawDY") * scaleDD)
            Return rScale
        End SyncLock
    End Function

    ''' <summary>
    ''' Grows the running bounding box to include the point, padded by areaSize on each side. The
    ''' first call, while init is False, sets the box to just that padded point and flips init.
    ''' </summary>
    Private Sub SetSectorMinMax(ByRef init As Boolean, ByRef minX As Single, ByRef maxX As Single, ByRef minZ As Single, ByRef maxZ As Single, x As Single, z As Single, Optional areaSize As Integer = 0)
        If init = False Then
            minX = x - areaSize
            maxX = x + areaSize
            minZ = z - areaSize
            maxZ = z + areaSize
            init = True
        Else
            If x - areaSize < minX Then minX = x - areaSize
            If x + areaSize > maxX Then maxX = x + areaSize
            If z - areaSize < minZ Then minZ = z - areaSize
            If z + areaSize > maxZ Then maxZ = z + areaSize
        End If
    End Sub

    ''' <summary>
    ''' Falls back to gray for a null or unknown faction id.
    ''' </summary>
    Private Function GetFactionColor(factionId As String) As Color
        Dim rColor As Color = Color.Gray

        If factionId IsNot Nothing AndAlso Factions.Contains(factionId) Then
            Dim xmlFaction As xml_node = CType(Factions(factionId), xml_node)

            ' In political mode the colour shows the relation to the player rather than the
            ' faction's own colour.
            If mSettingsPoliticalMap Then
                If factionId = "player" Then
                    rColor = Color.LimeGreen
                ElseIf factionId = "ownerless" Then
                    rColor = Color.Gray
                Else
                    Dim fac As Single = 0
                    ' With trade relations on, the red threshold rises to -10, so the light-red
                    ' band from -20 to -10 disappears. For example, a relation of -15 is light red
                    ' normally but red in trade mode. A faction with no player entry keeps 0 and
                    ' shows blue.
                    Dim facMin As Integer = -20

                    If mSettingsTradeRelation Then
                        facMin = -10
                    End If

                    If mRelations.Contains(factionId) Then
                        For Each xmlRelation As xml_node In mRelations(factionId)("relations").Nodes
                            If xmlRelation("faction") = "player" Then
                                fac = ui_GetRelation(xmlRelation("relation"))
                                Exit For
                            End If
                        Next
                    End If

                    If fac < facMin Then
                        rColor = Color.Red
                    ElseIf fac < -10 Then
                        rColor = Color.FromArgb(245, 163, 163)
                    Else
                        rColor = Color.Blue
                    End If
                End If
            Else
                ' Otherwise the faction's stored RGB is used, with alpha applied only when the
                ' faction defines one.
                Dim rR As Integer = xmlFaction("color.r")
                Dim rG As Integer = xmlFaction("color.g")
                Dim rB As Integer = xmlFaction("color.b")

                If xmlFaction("color.a") IsNot Nothing Then
                    rColor = Color.FromArgb(xmlFaction("color.a"), rR, rG, rB)
                Else
                    rColor = Color.FromArgb(rR, rG, rB)
                End If
            End If
        End If

        Return rColor
    End Function


    ''' <summary>
    ''' Only sets mUpdateExcalamations; nothing is recomputed inside the handler itself.
    ''' </summary>
    Private Sub mGalaxyComplex_Updated() Handles mGalaxyComplex.Changed
        mUpdateExcalamations = True
    End Sub

    ''' <summary>
    ''' Turns the mouse position over a sector into sector coordinates and raises StatonRelocated
    ''' for mRelocatedStation. It relies on "map.scale" and "map.rk" already being cached by
    ''' GetSectorFullViewScale.
    ''' </summary>
    Private Sub SetStationLocation(sector As xml_node)
        Dim scale As Single = sector("map.scale") * sector("map.rk")
        Dim sectorX As Integer = sector("map.x")
        Dim sectorY As Integer = sector("map.y")
        Dim sectorRect As RectangleF = CType(sector("map.sizeRect"), RectangleF)
        Dim sectorRectCenterX As Single = sectorRect.X + sectorRect.Width / 2
        Dim sectorRectCenterY As Single = sectorRect.Y + sectorRect.Height / 2
        ' The pixel offset from the sector's map position is scaled to world units and added to
        ' the box centre. Y is negated because screen Y points down. For example, a mouse 10 px
        ' right and 20 px below, at scale 200 with centre (25000, 0), gives (27000, -4000).
        Dim spx As Single = ((mMouseLocation.X - sectorX) * scale) + sectorRectCenterX
        Dim spy As Single = (-(mMouseLocation.Y - sectorY) * scale) + sectorRectCenterY

        RaiseEvent StatonRelocated(mRelocatedStation, sector, New PointF(spx, spy))
    End Sub
End Class
