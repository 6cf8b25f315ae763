Imports System.Drawing.Drawing2D

Partial Public Class page_Map
    Inherits ui_Page_Template


    ''' <summary>
    ''' Returns units per paint pixel for one sector and caches the bounds, draw centring and chosen
    ''' axis in the sector's map node; returns 1 for a missing sector or one without
    ''' connections.zones.
    ''' </summary>
    Private Function GetSectorScale(sector As xml_node) As Single
        SyncLock mSectorsScaleSyncLock
            If sector Is Nothing OrElse sector("connections.zones") Is Nothing Then
                Return 1
            End If

            Dim result As Single = 1.0
            ' The scale is rebuilt when the map has moved, when any cached map value is missing,
            ' or when the setting flags recorded with the cached size no longer match the current
            ' settings; otherwise the stored map.scale is returned unchanged.
            If mMapMoved Or sector("map.size") Is Nothing Or sector("map.sizeRect") Is Nothing Or sector("map.scale") Is Nothing Or
               Not (sector("map.size_withMiningRegion") = mSettingsShowResourceAreas) Or
               Not (sector("map.size_withResourceAreas") = mSettingsShowImportedAreas) Or
               Not (sector("map.size_withShips") = mSettingsShowShips) Then
                Dim params As xml_node = sector("map.sizeParams")
                Dim minX As Single = 0
                Dim maxX As Single = 0
                Dim minZ As Single = 0
                Dim maxZ As Single = 0
                Dim sizeX As Single = 0
                Dim sizeZ As Single = 0
                ' The bounding box in sizeParams is rebuilt only when it is missing or its
                ' recorded flags differ; otherwise the stored box is reused and only the scale
                ' against the current paint rectangle is recomputed.
                If params Is Nothing Or Not (sector("map.size_withMiningRegion") = mSettingsShowResourceAreas) Or
                   Not (sector("map.size_withResourceAreas") = mSettingsShowImportedAreas) Or
                   Not (sector("map.size_withShips") = mSettingsShowShips) Then
                    ' Stays False until the first point is seen, so the first call to
                    ' SetSectorMinMax seeds all four bounds instead of comparing against the zeros
                    ' above.
                    Dim init As Boolean = False
                    Dim pX As Single = 0
                    Dim pZ As Single = 0


                    Dim region As xml_node = sector("parent")
                    If mSettingsShowResourceAreas Then
                        ' Imported resource areas are used only when that setting is on and the
                        ' sector has a code; otherwise the parent region's resource regions are
                        ' projected onto the sector.
                        Dim isMapRegion As Boolean = mSettingsShowImportedAreas
                        If sector("code") Is Nothing Then
                            isMapRegion = False
                        End If
                        If Not isMapRegion Then
                            If mSettingsShowResourceAreas AndAlso region("connections.regions") IsNot Nothing Then
                                For Each rgRegion As xml_node In region("connections.regions").Nodes
                                    If rgRegion("resources") IsNot Nothing Then
                                        If Not rgRegion("resources").Nodes.Count = 0 Then
                                            ' Only regions with at least one resources child get
                                            ' here; the projected rectangle is shifted into
                                            ' sector-local coordinates by removing the sector's
                                            ' own offset before both corners are added.
                                            Dim fragment As RectangleF = module_map.RegionToSectorProjection(sector, rgRegion)
                                            Dim isIntresect As Boolean = module_map.SectorIntersectRegion(sector, rgRegion)
                                            If fragment.IsEmpty And isIntresect AndAlso Debugger.IsAttached Then
                                                Debugger.Break()
                                            End If
                                            If Not fragment.IsEmpty Then
                                                fragment.X -= sector("offset.position.x")
                                                fragment.Y -= sector("offset.position.z")
                                                SetSectorMinMax(init, minX, maxX, minZ, maxZ, fragment.X, fragment.Y, 0)
                                                SetSectorMinMax(init, minX, maxX, minZ, maxZ, fragment.X + fragment.Width, fragment.Y + fragment.Height, 0)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        ElseIf main.distVersion < 9 Then
                            If sector("resourceareas") IsNot Nothing Then
                                ' VB division yields a Double that is rounded into this Integer,
                                ' so a ResourceAreaSize of 5 gives 2 rather than 3.
                                Dim sz As Integer = ResourceAreaSize / 2
                                For Each xResourceAareNode As xml_node In sector("resourceareas").Nodes
                                    pX = xResourceAareNode("x")
                                    pZ = xResourceAareNode("z")
                                    SetSectorMinMax(init, minX, maxX, minZ, maxZ, pX, pZ, sz)
                                Next
                            End If

                        Else ' version 9
                            If sector("resourceareas") IsNot Nothing Then
                                For Each xResourceAareNode As xml_node In sector("resourceareas").Nodes
                                    ' Each area's size comes from the first entry returned for its
                                    ' yieldid, and areas whose yield entry is Nothing add nothing
                                    ' to the bounds.
                                    Dim yieldProps As xml_node = CType(module_map.GetRegionYieldParams(xResourceAareNode("yieldid"))(0), xml_node)
                                    If yieldProps IsNot Nothing Then
                                        pX = xResourceAareNode("x")
                                        pZ = xResourceAareNode("z")
                                        Dim sz As Integer = yieldProps("size")
                                        SetSectorMinMax(init, minX, maxX, minZ, maxZ, pX, pZ, sz)
                                    End If
                                Next
                            End If
                        End If
                    End If

                    If region("connections.sechighways") IsNot Nothing Then
                        Dim vSectorObject As xml_node
                        For Each xSecHighway As xml_node In region("connections.sechighways").Nodes
                            ' A highway missing either destination is skipped entirely, even if
                            ' its other end lies in this sector.
                            If xSecHighway("entrypoint.destination") Is Nothing Or xSecHighway("exitpoint.destination") Is Nothing Then Continue For
                            ' An end belongs to this sector when its destination's parent has the
                            ' same name as the sector; its own offset is used without adding any
                            ' zone offset.
                            If xSecHighway("entrypoint.destination")("parent")("name") = sector("name") Then
                                vSectorObject = xSecHighway("entrypoint.destination")
                                pX = vSectorObject("offset.position.x")
                                pZ = vSectorObject("offset.position.z")
                                SetSectorMinMax(init, minX, maxX, minZ, maxZ, pX, pZ, 0)
                            End If
                            If xSecHighway("exitpoint.destination")("parent")("name") = sector("name") Then
                                vSectorObject = xSecHighway("exitpoint.destination")
                                pX = vSectorObject("offset.position.x")
                                pZ = vSectorObject("offset.position.z")
                                SetSectorMinMax(init, minX, maxX, minZ, maxZ, pX, pZ, 0)
                            End If
                        Next
                    End If
                    ' Everything inside a zone is stored relative to that zone, so the zone's
                    ' offset is added to each child position before the point widens the box.
                    For Each xZone As xml_node In sector("connections.zones").Nodes
                        Dim zOffsetX As Single = xZone("offset.position.x")
                        Dim zOffsetZ As Single = xZone("offset.position.z")

                        If xZone("connections.stations") IsNot Nothing Then
                            'Stations
                            For Each xStation As xml_node In xZone("connections.stations").Nodes
                                pX = zOffsetX + xStation("offset.position.x")
                                pZ = zOffsetZ + xStation("offset.position.z")
                                SetSectorMinMax(init, minX, maxX, minZ, maxZ, pX, pZ, 0)
                            Next
                        End If

                        If mSettingsShowShips Then
                            If xZone("connections.ships") IsNot Nothing Then
                                For Each xShip As xml_node In xZone("connections.ships").Nodes
                                    ' Only ships whose connection is "space" count.
                                    If xShip("connection") = "space" Then
                                        pX = zOffsetX + xShip("offset.position.x")
                                        pZ = zOffsetZ + xShip("offset.position.z")
                                        SetSectorMinMax(init, minX, maxX, minZ, maxZ, pX, pZ, 0)
                                    End If
                                Next
                            End If
                        End If

                        If xZone("connections.objects") IsNot Nothing Then
                            'objects
                            For Each xPlanet As xml_node In xZone("connections.objects").Nodes
                                pX = zOffsetX + xPlanet("offset.position.x")
                                pZ = zOffsetZ + xPlanet("offset.position.z")
                                SetSectorMinMax(init, minX, maxX, minZ, maxZ, pX, pZ, 0)
                            Next
                        End If

                        If xZone("connections.asteroids") IsNot Nothing Then
                            'Asteroids
                            For Each xAsteroids As xml_node In xZone("connections.asteroids").Nodes
                                pX = zOffsetX + xAsteroids("offset.position.x")
                                pZ = zOffsetZ + xAsteroids("offset.position.z")
                                SetSectorMinMax(init, minX, maxX, minZ, maxZ, pX, pZ, 0)
                            Next
                        End If

                        If xZone("connections.gates") IsNot Nothing Then
                            For Each xgate As xml_node In xZone("connections.gates").Nodes
                                pX = zOffsetX + xgate("offset.position.x")
                                pZ = zOffsetZ + xgate("offset.position.z")
                                SetSectorMinMax(init, minX, maxX, minZ, maxZ, pX, pZ, 0)
                            Next
                        End If
                    Next

                    If sector("connections.zonehighways") IsNot Nothing Then
                        'Hightways
                        For Each xZHighWay As xml_node In sector("connections.zonehighways").Nodes
                            ' Zone highways take their shape from a global template looked up by
                            ' name; names absent from MapGlobal.Zonehighways add nothing.
                            If module_map.MapGlobal.Zonehighways.Contains(xZHighWay("name")) Then
                                Dim xZHW_TEMPLATE As xml_node = module_map.MapGlobal.Zonehighways.Item(xZHighWay("name"))
                                Dim xZHW_BOUND As xml_node = xZHW_TEMPLATE("boundaries")
                                If xZHW_BOUND Is Nothing OrElse Not (xZHW_BOUND("boundary.class") = "splinetube") Then Continue For
                                Dim colPoint As Collection = xZHW_BOUND("boundary").Nodes
                                If xZHW_BOUND IsNot Nothing Then
                                    Dim i As Integer = 0
                                    Dim xPoint1 As xml_node = Nothing
                                    Dim xPoint2 As xml_node = Nothing
                                    ' Only the ends of the spline are kept: the node at position 1
                                    ' becomes the first point and every later non-size node
                                    ' overwrites the second, so the last one wins. For nodes
                                    ' [point, point, size, point], the first and fourth are used.
                                    ' If the very first node is a size node, no first point is
                                    ' recorded.
                                    For Each xPoint As xml_node In colPoint
                                        i += 1
                                        If xPoint.Name = "size" Then
                                            Continue For
                                        Else
                                            If i = 1 Then
                                                xPoint1 = xPoint
                                            Else
                                                xPoint2 = xPoint
                                            End If
                                        End If
                                    Next

                                    If xPoint1 IsNot Nothing Then
                                        pX = xPoint1("x")
                                        pZ = xPoint1("z")
                                        SetSectorMinMax(init, minX, maxX, minZ, maxZ, pX, pZ, 0)
                                    End If

                                    If xPoint2 IsNot Nothing Then
                                        pX = xPoint2("x")
                                        pZ = xPoint2("z")
                                        SetSectorMinMax(init, minX, maxX, minZ, maxZ, pX, pZ, 0)
                                    End If
                                End If
                            End If
                        Next

                    End If
                    ' Pads the box by 25000 on each side. A sector whose only content is a station
                    ' at (1000, -2000) becomes minX -24000, maxX 26000, minZ -27000, maxZ 23000,
                    ' so both sizes are 50000.
                    minX -= 25000
                    minZ -= 25000
                    maxX += 25000
                    maxZ += 25000

                    sizeX = maxX - minX
                    sizeZ = maxZ - minZ
                    ' Degenerate extents are repaired so later divisions by size never see zero: a
                    ' width under 1 copies the depth, and min is moved back by half the new size
                    ' to keep the box centred on the old position.
                    If sizeX = 0 And sizeZ = 0 Then
                        sizeX = 1
                    End If

                    If sizeX < 1 Then
                        sizeX = sizeZ
                        minX = minX - sizeX / 2
                    End If

                    If sizeZ < 1 Then
                        sizeZ = sizeX
                        minZ = minZ - sizeZ / 2
                    End If

                    If params Is Nothing Then
                        sector("map").Nodes.Add(New xml_node("sizeParams"))
                    End If
                    ' Re-read after the optional Add so params refers to the node that is actually
                    ' stored in the sector's map node.
                    params = sector("map.sizeParams")
                    params("minX") = minX
                    params("minZ") = minZ
                    params("sizeX") = sizeX
                    params("sizeZ") = sizeZ

                    ' Dropping the cached axis forces the scale step below to choose again between
                    ' width and height against the new box.
                    params.RemoveAttributes("scaleBy")

                    ' map.size holds the box as a Size, so its width and height are converted from
                    ' Single to whole numbers, while map.sizeRect keeps the exact Single values.
                    sector("map.size") = New Size(sizeX, sizeZ)
                    sector("map.sizeRect") = New RectangleF(minX, minZ, sizeX, sizeZ)
                    sector("map.size_withMiningRegion") = mSettingsShowResourceAreas
                    sector("map.size_withResourceAreas") = mSettingsShowImportedAreas
                    sector("map.size_withShips") = mSettingsShowShips
                    ' drawDX and drawDY are the negated centre of the box. With minX -24000 and
                    ' width 50000, drawDX is -25000 + 24000 = -1000, which moves the centre at x
                    ' 1000 to the origin.
                    sector("map.drawDX") = -sector("map.size").Width / 2 - sector("map.sizeRect").X
                    sector("map.drawDY") = -sector("map.size").Height / 2 - sector("map.sizeRect").Y
                End If

                sizeX = params("sizeX")
                sizeZ = params("sizeZ")
                Dim scaleBy As String = params("scaleBy")
                Dim rectPaint As Rectangle = CType(sector("map.rectPaint"), Rectangle)
                ' The axis is chosen once, after bounds are rebuilt, and then kept. With sizes
                ' 50000 by 80000 in a 500 by 400 paint rectangle, x gives 100 and y gives 200, so
                ' the result is 200 and "y" is stored, letting the whole box fit.
                If scaleBy Is Nothing Then
                    ' A zero-sized paint rectangle returns 1 without storing map.scale or an axis,
                    ' so the next call tries again.
                    If rectPaint.Width = 0 Or rectPaint.Height = 0 Then Return result
                    Dim resultX As Single = sizeX / rectPaint.Width
                    Dim resultZ As Single = sizeZ / rectPaint.Height

                    If resultZ > resultX Then
                        result = resultZ
                        params("scaleBy") = "y"
                    Else
                        result = resultX
                        params("scaleBy") = "x"
                    End If
                    ' Only a zero-sized box would give 0 here; it is replaced by 1 so callers can
                    ' safely divide by the scale.
                    If result = 0 Then
                        result = 1
                    End If

                ElseIf scaleBy = "y" Then
                    result = sizeZ / rectPaint.Height
                Else
                    result = sizeX / rectPaint.Width
                End If

                sector("map.scale") = result
            Else
                result = sector("map.scale")
            End If

            Return result
        End SyncLock
    End Function
    ''' <summary>
    ''' Scales the sector further so its whole diagonal fits a reduced paint area, then stores the
    ''' pixel offsets used to draw it. GetSectorScale is called before this method's own lock is
    ''' taken, so the two locks are never held at the same time.
    ''' </summary>
    Private Function GetSectorFullViewScale(sector As xml_node) As Single
        Dim scale As Single = GetSectorScale(sector)

        SyncLock mSectorsFullViewScaleSyncLock
            ' The factor in map.rk is cached and rebuilt only when it is missing, or either area
            ' setting, the ship setting or the paint rectangle has changed since it was stored.
            If sector("map.rk") Is Nothing Or Not (sector("map.rk_withResourceAreas") = mSettingsShowResourceAreas) Or Not (sector("map.rk_withImportedAreas") = mSettingsShowImportedAreas) Or
               Not (sector("map.rk_withShips") = mSettingsShowShips) Or Not Object.Equals(sector("map.rk_rectPaint"), sector("map.rectPaint")) Then
                Dim s As Size = CType(sector("map.size"), Size)
                Dim r As Rectangle = CType(sector("map.rectPaint"), Rectangle)
                Dim findRk As Single = 1.6
                Dim f As Single = 1.6
                ' Half the diagonal of the paint rectangle shrunk by 1.6, against half the
                ' diagonal of the sector in pixels at the base scale. For a 320 by 240 rectangle:
                ' 200 and 150 give a diagonal of 250, so the radius is 125. A 50000 by 80000
                ' sector at scale 200 gives 250 and 400, about 471.7, so the radius is 236 after
                ' rounding to Integer, and findRk is about 1.888.
                Dim extSectorRadius As Integer = Math.Sqrt(Math.Pow(r.Width / f, 2) + Math.Pow(r.Height / f, 2)) / 2
                Dim ssSectorRadius As Integer = Math.Sqrt(Math.Pow(s.Width / scale, 2) + Math.Pow(s.Height / scale, 2)) / 2
                ' If either radius rounds to 0, the factor stays at its 1.6 default.
                If extSectorRadius <> 0 And ssSectorRadius <> 0 Then findRk = ssSectorRadius / extSectorRadius

                sector("map.rk") = findRk

                sector("map.rk_withResourceAreas") = mSettingsShowResourceAreas
                sector("map.rk_withImportedAreas") = mSettingsShowImportedAreas
                sector("map.rk_withShips") = mSettingsShowShips
                sector("map.rk_rectPaint") = r
            End If

            ' Multiplying by map.rk gives the returned scale, and its reciprocal turns the unit
            ' offsets drawDX and drawDY into pixels.
            scale *= sector("map.rk")

            Dim rScale As Single = 1 / scale
            sector("map.drawOffsetX") = CInt(sector("map.x") + sector("map.drawDX") * rScale)
            ' The vertical offset subtracts where the horizontal one adds, so the sign of z is
            ' reversed relative to x on screen.
            sector("map.drawOffsetY") = CInt(sector("map.y") - sector("map.drawDY") * rScale)

            Return scale
        End SyncLock
    End Function

    ''' <summary>
    ''' Widens a running bounding box so it includes the square of half-width areaSize around (x,
    ''' z). The first call, with init False, sets all four bounds and sets init to True. A point at
    ''' (10, 20) with areaSize 5 then gives x 5..15 and z 15..25.
    ''' </summary>
    Private Sub SetSectorMinMax(ByRef init As Boolean, ByRef minX As Single, ByRef maxX As Single, ByRef minZ As Single, ByRef maxZ As Single, x As Single, z As Single, Optional areaSize As Integer = 0)
        If Not init Then
            minX = x - areaSize
            maxX = x + areaSize
            minZ = z - areaSize
            maxZ = z + areaSize
            init = True
        Else
            If x - areaSize < minX Then
                minX = x - areaSize
            End If
            If x + areaSize > maxX Then
                maxX = x + areaSize
            End If
            If z - areaSize < minZ Then
                minZ = z - areaSize
            End If
            If z + areaSize > maxZ Then
                maxZ = z + areaSize
            End If
        End If
    End Sub
    ''' <summary>
    ''' Gray is returned for a null id, an id not found in module_faction.Factions, and the
    ''' ownerless faction in political mode.
    ''' </summary>
    Private Function GetFactionColor(factionId As String) As Color
        Dim result As Color = Color.Gray
        If factionId Is Nothing Then Return result
        If Not module_faction.Factions.Contains(factionId) Then Return result
        Dim xFaction As xml_node = module_faction.Factions(factionId)
        ' Political mode colours by standing towards the player; otherwise the faction's own
        ' stored colour is used.
        If mSettingsPoliticalMap Then
            If factionId = "player" Then
                result = Color.LimeGreen
            Else
                If factionId = "ownerless" Then
                    result = Color.Gray
                Else
                    Dim pRelation As Single = 0
                    ' Relations below MinAllies are red. Relations from MinAllies up to but not
                    ' including -10 are pink, which can only happen when MinAllies is -20.
                    ' Everything else is blue. A relation of -15 is pink with trade relation off
                    ' and red with it on.
                    Dim MinAllies As Integer = -20
                    If mSettingsTradeRelation Then MinAllies = -10
                    ' A faction missing from mRelations, or having no entry for the player, keeps
                    ' the default relation 0 and is drawn blue.
                    If mRelations.Contains(factionId) Then
                        For Each xrel As xml_node In mRelations.Item(factionId)("relations").Nodes
                            If xrel("faction") = "player" Then
                                pRelation = ui_draw.ui_GetRelation(xrel("relation"))
                                Exit For
                            End If
                        Next
                    End If
                    If pRelation < MinAllies Then
                        'Enemy
                        result = Color.Red
                    Else
                        'Alies
                        If pRelation < -10 Then
                            result = Color.FromArgb(245, 163, 163)
                        Else
                            result = Color.Blue
                        End If
                    End If
                End If
            End If
        Else
            Dim pR As Integer = xFaction("color.r")
            Dim pG As Integer = xFaction("color.g")
            Dim Pb As Integer = xFaction("color.b")
            ' The stored alpha is used only when present; the three-argument FromArgb gives a
            ' fully opaque colour.
            If xFaction("color.a") IsNot Nothing Then
                result = Color.FromArgb(xFaction("color.a"), pR, pG, Pb)
            Else
                result = Color.FromArgb(pR, pG, Pb)
            End If
        End If
        Return result
    End Function

    Private Sub mGalaxyComplex_Updated() Handles mGalaxyComplex.Changed
        mUpdateExcalamations = True
    End Sub


End Class
