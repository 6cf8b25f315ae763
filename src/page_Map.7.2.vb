' Turns one sector node into render-buffer entries and hover-tracked items for the map, in one of
' two layouts picked by the sector's map.fullview flag. With map.fullview set, it places resource
' regions or imported resource areas, SEC highway gates, zone gates, objects, asteroids, stations
' and ships at scaled world positions. Ship positions come from GetshipRectangle tasks run in
' batches. Without it, stations are packed into four fixed slots around the sector's map point and
' listed under map.galaxyViewStations. Within the call, galaxyview_sectorlocations_ gathers the
' rectangles already placed so later stations can be moved off them, and results are cached back
' on the XML nodes (map.rectPaint, map.position, map.view, map.localExclamation).
Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' Apart from Paint_Target_Location, nothing is drawn on g directly; g supplies the visible
    ''' clip bounds for the visibility tests and the centre passed to GetEclipticOffset. The visible
    ''' items are pushed into mRenderBuffer, and the hover areas are pushed into mTrackedItems when
    ''' exclamations are being refreshed.
    ''' </summary>
    Private Sub Paint_Sector(g As Graphics, dx As Integer, ByRef dy As Integer, sector As xml_node)
        ' The same one-element array is passed as the search-string argument to every AddSvgImage
        ' and uiDRAW_SVG call in this method.
        Dim searchStrings As String() = {"black"}
        Dim sign As ui_draw.uiTRACKED_ITEM
        Dim rect As Rectangle
        Dim track_width, track_height As Integer
        Dim parentNode As xml_node
        ' Holds the rectangles of the gates, objects, asteroids and stations placed during this
        ' call, in the full-view branch only. The station overlap step tests each new station
        ' rectangle against these entries, in insertion order, and then appends the station's own
        ' rectangle.
        Dim galaxyview_sectorlocations_ As New Collection
        ' tracked items array
        Dim track_galaxyview As Boolean = sector.Item("map.fullview")
        Dim track_sectorview As Boolean = sector.Item("map.visible")
        Dim track_rect As Rectangle
        Dim track_x, track_y As Integer
        ' track_scale is clamped to the range 1 to 2 in full view and divides the 40-pixel icon
        ' size, so icons stay between 20 and 40 pixels wide; outside full view it stays 1.
        Dim track_scale As Single = 1
        Dim sector_scale As Single = 1
        Dim sectorZones As Collection
        Dim track_size As Size
        Dim track_dx As Integer = 0
        Dim track_dy As Integer = 0
        ' Centre of the visible clip area, passed to GetEclipticOffset together with each object's
        ' or station's vertical offset.
        Dim sectorCenter As Single = g.VisibleClipBounds.Width / 2
        Dim sectorMiddle As Single = g.VisibleClipBounds.Height / 2
        Dim txtcolor As Color = Color.Blue
        Dim clipBounds As RectangleF = g.VisibleClipBounds
        ' Slot counter for station placement. In full view it is reset for each zone's station
        ' list and steps through six overlap slots. In the other layout it is never reset, so it
        ' counts stations across all zones of the sector for the four fixed slots.
        Dim pcount As Integer = 0

        Const pathjump_pen_width As Integer = 1
        Const pathzone_pen_width As Integer = 1
        ' Gray pen for the stalk line and anchor dot drawn under objects, stations and ships that
        ' have a vertical offset.
        Dim pathJump_pen As New Pen(Color.Gray, pathjump_pen_width)
        ' This pen is shared by all resource regions; its colour, caps, join and width are
        ' overwritten for each region and boundary before each RenderPath is built.
        Dim pathzone_pen As New Pen(Color.White, pathzone_pen_width)
        ' pathzonebrush is the pen's own Brush, read back as a SolidBrush, so setting its Color at
        ' the region step changes the brush that belongs to pathzone_pen.
        Dim pathzonebrush As SolidBrush = pathzone_pen.Brush
        Dim pathzonefill As New SolidBrush(Color.Gray)

        ' The whole body runs only for a visible sector, and then only in full view or with
        ' analysis mode off. In sector view with analysis on, nothing is drawn.
        If track_sectorview AndAlso Not (Not track_galaxyview And mSettingsAnalize) Then

            ' Sectors without a connections.zones node draw nothing; execution falls through to
            ' the pen disposal at the end.
            If sector.Item("connections.zones") IsNot Nothing Then

                ' parent node
                parentNode = sector.Item("parent")
                track_rect = sector.Item("map.rectPaint")
                track_x = sector.Item("map.x")
                track_y = sector.Item("map.y")
                ' First scale estimate; in full view it only feeds track_scale and is then
                ' replaced by GetSectorFullViewScale for every world-to-screen conversion below.
                sector_scale = GetSectorScale(sector)
                track_size = sector.Item("map.size")

                If track_galaxyview Then
                    ' Worked example: sector_scale 600 gives 1.5, so the icons are 40 / 1.5 =
                    ' 26.67, stored as 27. Sector_scale 200 gives 0.5, which is raised to 1, so
                    ' icons are 40. Sector_scale 1000 gives 2.5, which is capped at 2, so icons
                    ' are 20.
                    track_scale = sector_scale / 400
                    If track_scale < 1 Then track_scale = 1
                    If track_scale > 2 Then track_scale = 2
                    track_width = 40 / track_scale
                    track_height = 40 / track_scale
                    ' Full view walks the zones in the order given by SortSectorZonesByY; the
                    ' other layout uses the zone nodes in document order.
                    sectorZones = SortSectorZonesByY(sector)

                    ' update sector track scale for stations, satellites..
                    sector_scale = GetSectorFullViewScale(sector)
                    ' Moves the drawing origin by half of map.size plus the map.sizeRect offset,
                    ' in scaled units. The X shift is added and the Y shift is subtracted when the
                    ' origin is built below, matching the flipped screen Y axis.
                    track_dx = (-track_size.Width / 2 - sector.Item("map.sizeRect").X) / sector_scale
                    track_dy = (-track_size.Height / 2 - sector.Item("map.sizeRect").y) / sector_scale
                Else

                    ' scale ships /stations in sector
                    track_width = track_rect.Width / 3.2
                    track_height = track_rect.Height / 3.2

                    sectorZones = sector.Item("connections.zones").Nodes

                    ' Resets the per-paint station list: the count goes to zero and the
                    ' galaxyViewStations child is created if missing, then emptied. The station
                    ' loop below then rebuilds it with one entry per station it lists.
                    sector.Item("map.galaxyViewStationsCount") = 0
                    If sector.Item("map.galaxyViewStations") Is Nothing Then
                        sector.Item("map").Nodes.Add(New xml_node("galaxyViewStations"))
                    End If
                    sector.Item("map.galaxyViewStations").Nodes.Clear()

                    ' Copies the current Khaak-station setting onto the sector node alongside the
                    ' station list.
                    sector.Item("map.showKhaak") = mSettingsShowKhaakStation
                End If

                ' Every world offset below is multiplied by this inverse scale; at sector_scale
                ' 200, a 5000-unit offset becomes 25 pixels.
                Dim sector_inv_scale As Single = 1 / sector_scale
                ' Drives the ship-drawing threshold further down (sector_prevscale < 27). In full
                ' view, track_height 40 gives 40 / 1.5 = 26.67, stored as 27, so ships get images.
                ' A track_scale of 1.5 gives height 27 and 18 here, so ships that GetshipRectangle
                ' did not report as found become 4-pixel squares.
                Dim sector_prevscale As Integer = track_height / 1.5
                ' Screen origin of the sector: map.x and map.y plus the current mouse-drag offset
                ' plus the full-view shift; world Z grows upward on screen, hence the subtraction
                ' for Y.
                Dim sector_track_x0 As Integer = track_x + mMouseMoveOffsetX + track_dx
                Dim sector_track_y0 As Integer = track_y + mMouseMoveOffsetY - track_dy

                If track_galaxyview Then

                    ' Imported areas can only be shown when the sector carries a resourceareas
                    ' node; otherwise the parent's region definitions are used even when the
                    ' setting is on.
                    Dim showImportedAreas As Boolean = mSettingsShowImportedAreas
                    If sector.Item("resourceareas") Is Nothing Then showImportedAreas = False

                    If Not showImportedAreas Then

                        ' draw regions first
                        If mSettingsShowResourceAreas AndAlso parentNode.Item("connections.regions") IsNot Nothing Then

                            For Each region As xml_node In parentNode.Item("connections.regions").Nodes

                                If region.Item("resources") IsNot Nothing Then
                                    ' not empty ?
                                    If Not region.Item("resources").Nodes.Count = 0 Then

                                        ' region in sector ?
                                        Dim regionrectangle As RectangleF
                                        regionrectangle = module_map.RegionToSectorProjection(sector, region)
                                        If Not regionrectangle.IsEmpty Then

                                            ' perform relative to sector scale and position
                                            regionrectangle.X -= sector.Item("offset.position.x")
                                            regionrectangle.Y -= sector.Item("offset.position.z")
                                            regionrectangle.X *= sector_inv_scale
                                            regionrectangle.Y *= -sector_inv_scale
                                            regionrectangle.Width *= sector_inv_scale
                                            regionrectangle.Height *= sector_inv_scale

                                            ' now distance to sector middle should be valid
                                            regionrectangle.Offset(sector_track_x0, sector_track_y0 - regionrectangle.Height)

                                            If Not regionrectangle.IsEmpty Then

                                                ' Integer copy of the projected area; it becomes the
                                                ' hover rectangle after inflation by the widest
                                                ' boundary pen.
                                                Dim regionRect As Rectangle = New Rectangle(regionrectangle.X,
                                                       regionrectangle.Y,
                                                       regionrectangle.Width,
                                                       regionrectangle.Height)

                                                ' Screen centre for the region's shapes, taken from
                                                ' the region's world offset relative to the sector;
                                                ' region x 5000 and sector x 1000 at sector_scale
                                                ' 200 place it 20 pixels right of the origin.
                                                Dim regionX As Single = sector_track_x0 + (region.Item("offset.position.x") - sector.Item("offset.position.x")) * sector_inv_scale
                                                Dim regionY As Single = sector_track_y0 - (region.Item("offset.position.z") - sector.Item("offset.position.z")) * sector_inv_scale

                                                ' determine region transport type
                                                Dim transportTypes As New Collection
                                                For Each resource As xml_node In region.Item("resources").Nodes
                                                    Dim wareId As String = resource.Item("ware")
                                                    Dim transportType As String = module_ware.Wares(wareId)("transport")
                                                    If Not transportTypes.Contains(transportType) Then
                                                        transportTypes.Add(transportType, transportType)
                                                    End If
                                                Next

                                                Dim areacolor As Color
                                                ' One transport type picks a colour: solid is
                                                ' Sienna, liquid is SteelBlue, each at alpha 50 of
                                                ' 255. Any other single type skips the whole region
                                                ' through Continue For on the region loop. Two or
                                                ' more types give Magenta.
                                                If transportTypes.Count = 1 Then
                                                    Select Case transportTypes(1)
                                                        Case "solid"
                                                            areacolor = Color.FromArgb(50, Color.Sienna)
                                                        Case "liquid"
                                                            areacolor = Color.FromArgb(50, Color.SteelBlue)
                                                        Case Else
                                                            Continue For
                                                    End Select
                                                Else
                                                    areacolor = Color.FromArgb(50, Color.Magenta)
                                                End If
                                                ' Pen and brush are recoloured here for this region;
                                                ' the caps and join stay round for every region.
                                                pathzone_pen.Color = areacolor
                                                pathzone_pen.StartCap = Drawing2D.LineCap.Round
                                                pathzone_pen.EndCap = Drawing2D.LineCap.Round
                                                pathzonebrush.Color = areacolor
                                                pathzone_pen.LineJoin = Drawing2D.LineJoin.Round

                                                Dim rX As Single = 0
                                                Dim rY As Single = 0

                                                ' get polygon / shape info
                                                Dim boundaries As Collection = module_map.GetRegionBoundaries(region)
                                                Dim penWidth As Integer = 0

                                                For Each boundary As xml_node In boundaries

                                                    ' Each boundary gets its own descriptor node, which
                                                    ' carries its shape type and geometry; it becomes
                                                    ' the Tag of the tracked item when exclamations are
                                                    ' refreshed.
                                                    Dim regionNode As New xml_node("region")
                                                    regionNode.Item("class") = "resourcearea"

                                                    Dim regionPath As New Drawing2D.GraphicsPath
                                                    Select Case boundary.Item("class")
                                                        Case "cylinder", "sphere" ' ellipse 
                                                            ' The radius is doubled into a diameter; r 10000 at
                                                            ' sector_scale 200 gives a 100-pixel circle centred
                                                            ' on regionX, regionY.
                                                            rX = boundary.Item("size.r") / sector_scale * 2
                                                            rY = rX

                                                            rect = New Rectangle(
                                                                regionX - rX / 2,
                                                                regionY - rY / 2,
                                                                rX, rY)

                                                            regionPath.StartFigure()
                                                            regionPath.AddEllipse(rect)

                                                            regionNode.Item("type") = "ellipse"
                                                            regionNode.Item("rectPaint") = rect

                                                            ' Ellipses and boxes take width 0, so they add
                                                            ' nothing to penWidth, and the hover rectangle keeps
                                                            ' the projected size for them.
                                                            pathzone_pen.Width = 0

                                                        Case "box" ' rectangle 
                                                            ' Box half-extents on X and Z are doubled; size.x
                                                            ' 4000 and size.z 2000 at scale 200 give a 40 by 20
                                                            ' pixel rectangle centred on the region point.
                                                            rX = boundary.Item("size.x") / sector_scale * 2
                                                            rY = boundary.Item("size.z") / sector_scale * 2

                                                            rect = New Rectangle(
                                                                regionX - rX / 2,
                                                                regionY - rY / 2,
                                                                rX, rY)

                                                            regionPath.StartFigure()
                                                            regionPath.AddRectangle(rect)

                                                            regionNode.Item("type") = "rectangle"
                                                            regionNode.Item("rectPaint") = rect
                                                            pathzone_pen.Width = 0

                                                        Case "splinetube" ' spline

                                                            ' Cosine of the region rotation in degrees; it
                                                            ' scales both the X and the Z of every spline point,
                                                            ' so 60 degrees halves their offsets.
                                                            Dim cosRotation As Single = Math.Cos(region.Item("rotation") * (Math.PI / 180))

                                                            Dim splineWidth As Long = 0
                                                            ' Starts as an empty array and grows by one slot for
                                                            ' every non-size child; the size child only sets the
                                                            ' tube width.
                                                            Dim p_list(-1) As System.Drawing.PointF

                                                            For Each point As xml_node In boundary.Nodes

                                                                If point.Name = "size" Then
                                                                    ' Tube width is the doubled radius in pixels, kept
                                                                    ' as Long; r 1500 at scale 200 gives 15.
                                                                    splineWidth = point.Item("r") / sector_scale * 2
                                                                Else
                                                                    ' Each point is placed relative to the region
                                                                    ' centre; X is added and Z is subtracted for the
                                                                    ' flipped screen axis.
                                                                    ReDim Preserve p_list(p_list.Length)
                                                                    p_list(p_list.Length - 1).X = regionX +
                                                                        point.Item("x") * cosRotation / sector_scale
                                                                    p_list(p_list.Length - 1).Y = regionY -
                                                                        point.Item("z") * cosRotation / sector_scale
                                                                End If
                                                            Next

                                                            ' The curve is stroked with the tube width, so a
                                                            ' splinetube draws as a band as wide as its radius
                                                            ' allows.
                                                            pathzone_pen.Width = splineWidth

                                                            regionPath.StartFigure()
                                                            regionPath.AddCurve(p_list)

                                                            regionNode.Item("type") = "curve"
                                                            regionNode.Item("r") = splineWidth
                                                            regionNode.Item("points") = p_list

                                                    End Select
                                                    ' Example: a 30-pixel spline widens the region's
                                                    ' projected rectangle by 15 pixels on each side for
                                                    ' hovering.
                                                    If pathzone_pen.Width > penWidth Then penWidth = pathzone_pen.Width
                                                    Dim hoverRect As Rectangle = Rectangle.Inflate(regionRect, penWidth / 2, penWidth / 2)
                                                    ' One render entry per boundary, named after the
                                                    ' region and typed "region", carrying the widened
                                                    ' hover rectangle.
                                                    mRenderBuffer.Add(New RenderPath(pathzone_pen, regionPath, region.Item("name"), "region", hoverRect))

                                                    regionPath.Dispose()

                                                    ' Tracked hover items are only created while
                                                    ' exclamations are being refreshed and no station is
                                                    ' being relocated; the region itself is attached
                                                    ' under the descriptor node.
                                                    If mUpdateExcalamations And mRelocatedStation Is Nothing Then
                                                        regionNode.Nodes.Add(region)
                                                        sign = New ui_draw.uiTRACKED_ITEM
                                                        sign.Style = ui_draw.uiSTYLES_TRACKED_ITEM.MapSecondaryObject
                                                        sign.TrackRect = hoverRect
                                                        sign.Tag = regionNode
                                                        mTrackedItems.Add(sign)
                                                    End If

                                                Next

                                            End If
                                        End If
                                    End If
                                End If

                            Next

                        End If

                    ElseIf mSettingsShowResourceAreas Then

                        ' Every imported area uses this fixed square size; at sector_scale 400
                        ' that is 160 pixels.
                        Dim areaSize As Single = 64000 / sector_scale

                        ' Each area's wares pick a colour by the same transport rule as regions,
                        ' here read from the ware's id attribute; an unknown single type skips the
                        ' area.
                        For Each area As xml_node In sector.Item("resourceareas").Nodes

                            ' determine area transport type
                            Dim ware_transporttypes As New Collection
                            For Each ware As xml_node In area.Nodes
                                Dim wareId As String = ware.Item("id")
                                Dim transporttype As String = module_ware.Wares(wareId)("transport")
                                If Not ware_transporttypes.Contains(transporttype) Then
                                    ware_transporttypes.Add(transporttype, transporttype)
                                End If
                            Next
                            Dim areacolor As Color
                            If ware_transporttypes.Count = 1 Then
                                Select Case ware_transporttypes(1)
                                    Case "solid"
                                        areacolor = Color.FromArgb(50, Color.Sienna)
                                    Case "liquid"
                                        areacolor = Color.FromArgb(50, Color.SteelBlue)
                                    Case Else
                                        Continue For
                                End Select
                            Else
                                areacolor = Color.FromArgb(50, Color.Magenta)
                            End If

                            ' area map rect
                            Dim areaKey As String = CInt(area.Item("x")).ToString & "_" & CInt(area.Item("z")).ToString
                            ' Area coordinates are shifted by 32000 before scaling. An area at x
                            ' 32000 lands on the origin; one at x 48000 lands 40 pixels right at
                            ' scale 400. The corner is offset by half the icon size, not half the
                            ' area size.
                            Dim areaX As Single = sector_track_x0 + (area.Item("x") - 32000) / sector_scale
                            Dim areaY As Single = sector_track_y0 - (area.Item("z") - 32000) / sector_scale
                            rect = New Rectangle(
                                areaX - track_width / 2,
                                areaY - track_height / 2,
                                areaSize, areaSize)
                            Dim areaPath As New Drawing2D.GraphicsPath
                            areaPath.StartFigure()
                            areaPath.AddRectangle(rect)
                            ' Each area gets its own new pen in its colour and no hover rectangle;
                            ' hover comes from the tracked item below when refreshing.
                            Dim areaRender As RenderPath = New RenderPath(New Pen(areacolor), areaPath, areaKey, "area", Nothing)
                            mRenderBuffer.Add(areaRender)

                            If mUpdateExcalamations And mRelocatedStation Is Nothing Then
                                sign = New ui_draw.uiTRACKED_ITEM
                                sign.Style = ui_draw.uiSTYLES_TRACKED_ITEM.MapSecondaryObject
                                sign.TrackRect = rect
                                sign.Tag = area
                                mTrackedItems.Add(sign)
                            End If

                        Next

                    End If

                    ' Show SEC gates
                    If Not parentNode.Item("connections.sechighways") Is Nothing And Not mSettingsAnalize Then

                        For Each gate As xml_node In parentNode.Item("connections.sechighways").Nodes

                            ' Gates missing either end are skipped, so both destinations can be
                            ' dereferenced below.
                            If gate.Item("entrypoint.destination") Is Nothing Or gate.Item("exitpoint.destination") Is Nothing Then Continue For

                            ' A gate can match on its entry side, its exit side, or both; each
                            ' matching side is drawn separately with its own image.
                            If gate.Item("entrypoint.destination")("parent")("name") = sector.Item("name") Then

                                Dim destination As xml_node = gate.Item("entrypoint.destination")
                                Dim gateImage As svg = module_svg.SVGImages("entrygate")
                                ' Highway gate positions use the destination's offset alone, with
                                ' no zone offset added.
                                Dim gateX As Single = sector_track_x0 + destination.Item("offset.position.x") * sector_inv_scale
                                Dim gateY As Single = sector_track_y0 - destination.Item("offset.position.z") * sector_inv_scale
                                rect = New Rectangle(
                                    gateX - track_width / 2,
                                    gateY - track_height / 2,
                                    track_width, track_height)
                                ' Registered so stations placed later are moved off the gate icon.
                                galaxyview_sectorlocations_.Add(rect)

                                ' id is preferred as the render key, with name as fallback; the
                                ' same pattern is used for every object type below.
                                Dim gateKey As String = gate.Item("id")
                                If gateKey Is Nothing Then gateKey = gate.Item("name")
                                Dim gateRender As New RenderSectorObject(gateKey)
                                gateRender.AddSvgImage(gateImage.Id, rect, 0, Nothing, True, searchStrings)
                                mRenderBuffer.Add(gateRender)

                                ' tooltip item
                                ' only create exclamations if they don't exist
                                If (mUpdateExcalamations Or gate.Item("map.localExclamation") Is Nothing) And mRelocatedStation Is Nothing Then
                                    sign = ui_draw.uiDRAW_SVG(True, gateImage, ImageLayout.Zoom, Nothing, rect,
                                        Color.Transparent, Nothing, True, searchStrings, 0, False, Nothing)

                                    'determine locale excalmations
                                    If gate.Item("map") Is Nothing Then gate.Nodes.Add(New xml_node("map"))
                                    Dim toolColor As Color = Color.Black
                                    ' The tooltip colour follows the owner of the sector at the
                                    ' exit end, replacing the black default.
                                    toolColor = GetFactionColor(gate.Item("exitpoint.destination")("parent")("owner"))

                                    gate.Item("map.localExclamation") = module_map.getMapObjectExclamations(gate.Item("entrypoint.properties.identification.name"), gate.Item("exitpoint.destination")("parent")("properties.identification.name"), toolColor, Nothing)
                                    SetStateTooltipCallback(sign, gate, gate.Item("map.localExclamation"))
                                    ' Scales the SVG's tracked polygon from image size to the
                                    ' placed rectangle; a 100-wide image in a 27-wide rect gives
                                    ' factor 0.27.
                                    sign.Polygon = ScalePolygon(gateImage.TrackedPolygon, rect.Location, rect.Width / gateImage.Width, rect.Height / gateImage.Height)
                                    mTrackedItems.Add(sign)
                                End If
                            End If

                            If gate.Item("exitpoint.destination")("parent")("name") = sector.Item("name") Then

                                Dim destination As xml_node = gate.Item("exitpoint.destination")
                                Dim gateImage As svg = module_svg.SVGImages("exitgate")
                                Dim gateX As Single = sector_track_x0 + destination.Item("offset.position.x") * sector_inv_scale
                                Dim gateY As Single = sector_track_y0 - destination.Item("offset.position.z") * sector_inv_scale
                                rect = New Rectangle(
                                    gateX - track_width / 2,
                                    gateY - track_height / 2,
                                    track_width, track_height)
                                galaxyview_sectorlocations_.Add(rect)

                                Dim gateKey As String = gate.Item("id")
                                If gateKey Is Nothing Then gateKey = gate.Item("name")
                                Dim gateRender As New RenderSectorObject(gateKey)
                                gateRender.AddSvgImage(gateImage.Id, rect, 0, Nothing, True, searchStrings)
                                mRenderBuffer.Add(gateRender)

                            End If

                        Next

                    End If

                End If

                ' draw stations in galaxy or sector view
                For Each zone As xml_node In sectorZones

                    ' galaxy map or sector map ?
                    If track_galaxyview Then
                        ' Zone gates are placed at zone offset plus gate offset and use the
                        ' accelerator image when properties.gate.accelerator is 1.
                        If zone.Item("connections.gates") IsNot Nothing Then
                            For Each gate As xml_node In zone.Item("connections.gates").Nodes

                                Dim gateImage As svg
                                If gate.Item("properties.gate.accelerator") = 1 Then
                                    gateImage = module_svg.SVGImages("accelerator")
                                Else
                                    gateImage = module_svg.SVGImages("jumpgate")
                                End If
                                Dim gateX As Single = sector_track_x0 + (zone.Item("offset.position.x") + gate.Item("offset.position.x")) * sector_inv_scale
                                Dim gateY As Single = sector_track_y0 - (zone.Item("offset.position.z") + gate.Item("offset.position.z")) * sector_inv_scale
                                rect = New Rectangle(
                                    gateX - track_width / 2, gateY - track_height / 2,
                                    track_width, track_height)

                                ' A gate is drawn only when its centre is inside the visible clip
                                ' bounds and its rectangle overlaps them.
                                If g.VisibleClipBounds.Contains(New PointF(gateX, gateY)) Then

                                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

                                        galaxyview_sectorlocations_.Add(rect)

                                        Dim gateKey As String = gate.Item("id")
                                        If gateKey Is Nothing Then gateKey = gate.Item("name")

                                        ' add image to rendermapbuffer
                                        Dim gateRender As New RenderSectorObject(gateKey)
                                        gateRender.AddSvgImage(gateImage.Id, rect, 0, Nothing, True, searchStrings)
                                        ' Zone gates are added to the render buffer under their
                                        ' key, unlike the unkeyed highway gates above.
                                        mRenderBuffer.Add(gateRender, gateKey)

                                        ' add tooltip 
                                        If (mUpdateExcalamations Or gate.Item("map.localExclamation") Is Nothing) And mRelocatedStation Is Nothing Then
                                            sign = ui_draw.uiDRAW_SVG(True, gateImage, ImageLayout.Zoom, Nothing, rect,
                                                Color.Transparent, Nothing, True, searchStrings, 0, False, Nothing)

                                            'determine locale excalmations
                                            If gate.Item("map") Is Nothing Then gate.Nodes.Add(New xml_node("map"))
                                            Dim toolColor As Color = Color.Gray
                                            Dim toolText2 As String = Nothing
                                            Dim toolText As String = gate.Item("properties.identification.name")
                                            ' Without a destination, or when the destination's
                                            ' top-level ancestor is flagged hidden, the fixed
                                            ' resource text is used. Otherwise the colour comes
                                            ' from the destination sector's owner and the second
                                            ' line is that sector's name.
                                            If gate.Item("destination") IsNot Nothing Then
                                                If CType(gate.Item("destination")("parent")("parent")("parent"), xml_node).Item("hidden") Then
                                                    toolText = "{20001,704}"
                                                Else
                                                    toolColor = GetFactionColor(gate.Item("destination")("parent")("parent")("owner"))
                                                    toolText2 = module_map.GetSectorName(gate.Item("destination")("parent")("parent"))
                                                End If
                                            Else
                                                toolText = "{20001,704}"
                                            End If
                                            gate.Item("map.localExclamation") = module_map.getMapObjectExclamations(toolText, toolText2, toolColor, gate.Item("code"))

                                            'get color and tooltips zones
                                            SetStateTooltipCallback(sign, gate, gate.Item("map.localExclamation"))
                                            sign.Polygon = ScalePolygon(gateImage.TrackedPolygon, rect.Location, rect.Width / gateImage.Width, rect.Height / gateImage.Height)
                                            mTrackedItems.Add(sign)
                                        End If
                                    End If
                                End If
                            Next

                        End If
                        If zone.Item("connections.objects") IsNot Nothing Then

                            Dim objectImage As svg = Nothing
                            For Each mapObject As xml_node In zone.Item("connections.objects").Nodes

                                ' While search is on, objects whose map.search.enabled is 0 are
                                ' left out.
                                If mSearchEnabled Then
                                    If mapObject.Item("map.search.enabled") = 0 Then Continue For
                                End If

                                ' get object properties
                                Dim object_params As String() = module_map.GetObjectParams(mapObject)

                                ' get object image
                                If module_svg.SVGImages.Contains(object_params(0)) Then
                                    objectImage = module_svg.SVGImages(object_params(0))
                                Else
                                    objectImage = module_svg.SVGImages("unknown")
                                End If

                                Dim objectX As Single = sector_track_x0 + (zone.Item("offset.position.x") + mapObject.Item("offset.position.x")) * sector_inv_scale
                                Dim objectY As Single = sector_track_y0 - (zone.Item("offset.position.z") + mapObject.Item("offset.position.z")) * sector_inv_scale
                                ' The vertical world offset (offset.position.y) is scaled and
                                ' multiplied by -0.0016666. y 3000 at scale 200 gives 15 *
                                ' -0.0016666 = -0.025, and any nonzero result triggers the
                                ' ecliptic shift.
                                Dim objectZ As Single = (zone.Item("offset.position.y") + mapObject.Item("offset.position.y")) * sector_inv_scale * -0.0016666

                                Dim trackx_ As Single = 0
                                Dim tracky_ As Single = 0

                                rect = New Rectangle(
                                    objectX - track_width / 2, objectY - track_height / 2,
                                    track_width, track_height)

                                If objectZ <> 0 Then
                                    ' GetEclipticOffset returns an X and Y shift; only the icon
                                    ' rectangle moves, while objectX and objectY stay as the
                                    ' anchor for the stalk line.
                                    Dim eclipticOffset As Object = GetEclipticOffset(objectX, objectY,
                                        objectZ, sectorCenter, sectorMiddle)
                                    trackx_ = eclipticOffset(0)
                                    tracky_ = eclipticOffset(1)
                                    rect.Offset(trackx_, tracky_)
                                End If

                                ' The visibility test uses the shifted icon position, not the
                                ' anchor.
                                If g.VisibleClipBounds.Contains(New PointF(objectX + trackx_, objectY + tracky_)) Then

                                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

                                        galaxyview_sectorlocations_.Add(rect)
                                        ' Only a datavault with an owner, in a universe that has
                                        ' factions, gets an owner-relative colour; all other
                                        ' objects get the default relation colour.
                                        If mapObject.Item("owner") Is Nothing Or mUniverse.Item("factions") Is Nothing Or Not object_params(0) = "datavault" Then
                                            txtcolor = ui_draw.ui_GetRelationColor(Nothing, Nothing)
                                        Else
                                            txtcolor = ui_draw.ui_GetRelationColor(mapObject.Item("owner"), mUniverse.Item("factions").Nodes)
                                        End If

                                        Dim objectKey As String = mapObject.Item("id")
                                        If objectKey Is Nothing Then objectKey = mapObject.Item("name")

                                        ' add image to rendermapbuffer
                                        Dim objectRender As New RenderSectorObject(objectKey)
                                        ' Layering depends on the sign of the offset: positive
                                        ' draws the image and then the stalk and anchor dot over
                                        ' it, negative draws the stalk first so the image covers
                                        ' it, and zero draws the image alone.
                                        If objectZ > 0 Then
                                            objectRender.AddSvgImage(objectImage.Id, rect, 0, txtcolor, True, searchStrings)
                                            Dim pathg As New Drawing2D.GraphicsPath
                                            pathg.StartFigure()
                                            pathg.AddLine(objectX + trackx_, objectY + tracky_, objectX, objectY)
                                            pathg.StartFigure()
                                            pathg.AddEllipse(objectX - 2, objectY - 2, 4, 4)
                                            objectRender.AddPath(pathJump_pen, pathg, Nothing)
                                            pathg.Dispose()
                                        ElseIf objectZ < 0 Then
                                            Dim pathg As New Drawing2D.GraphicsPath
                                            pathg.StartFigure()
                                            pathg.AddLine(objectX + trackx_, objectY + tracky_, objectX, objectY)
                                            pathg.StartFigure()
                                            pathg.AddEllipse(objectX - 2, objectY - 2, 4, 4)
                                            objectRender.AddPath(pathJump_pen, pathg, Nothing)
                                            pathg.Dispose()
                                            objectRender.AddSvgImage(objectImage.Id, rect, 0, txtcolor, True, searchStrings)
                                        Else
                                            objectRender.AddSvgImage(objectImage.Id, rect, 0, txtcolor, True, searchStrings)
                                        End If
                                        mRenderBuffer.Add(objectRender, objectKey)

                                        ' add tooltip 
                                        If (mUpdateExcalamations Or mapObject.Item("map.localExclamation") Is Nothing) And mRelocatedStation Is Nothing Then
                                            sign = ui_draw.uiDRAW_SVG(True, objectImage, ImageLayout.Zoom, Nothing, rect,
                                                Color.Transparent, txtcolor, True, searchStrings, 0, False, Nothing)

                                            'determine locale excalmations
                                            If mapObject.Item("map") Is Nothing Then mapObject.Nodes.Add(New xml_node("map"))

                                            ' The object code, when present, is appended in
                                            ' brackets; text Foo with code X1 gives "Foo (X1)".
                                            Dim toolText As String = object_params(1)
                                            If mapObject.Item("code") IsNot Nothing Then
                                                toolText &= " (" & mapObject.Item("code") & ")"
                                            End If
                                            mapObject.Item("map.localExclamation") = module_map.getMapObjectExclamations(toolText, Nothing, Nothing, mapObject.Item("code"))

                                            'get color and tooltips zones
                                            SetStateTooltipCallback(sign, mapObject, mapObject.Item("map.localExclamation"))
                                            sign.Polygon = ScalePolygon(objectImage.TrackedPolygon, rect.Location, rect.Width / objectImage.Width, rect.Height / objectImage.Height)
                                            mTrackedItems.Add(sign)
                                        End If
                                    End If
                                End If
                            Next

                        End If

                        ' draw debris
                        If zone.Item("connections.asteroids") IsNot Nothing Then
                            ' Asteroids share one image and follow the same clip test, keying and
                            ' tooltip caching as objects, without any vertical offset.
                            Dim asteroidImage As svg = module_svg.SVGImages("asteroid")

                            For Each asteroid As xml_node In zone.Item("connections.asteroids").Nodes

                                Dim asteroidX As Single = sector_track_x0 + (zone.Item("offset.position.x") + asteroid.Item("offset.position.x")) * sector_inv_scale
                                Dim asteroidY As Single = sector_track_y0 - (zone.Item("offset.position.Z") + asteroid.Item("offset.position.z")) * sector_inv_scale

                                rect = New Rectangle(
                                    asteroidX - track_width / 2, asteroidY - track_height / 2,
                                    track_width, track_height)

                                If g.VisibleClipBounds.Contains(New PointF(asteroidX, asteroidY)) Then

                                    ' If there is a visible rect of sector background
                                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

                                        galaxyview_sectorlocations_.Add(rect)

                                        Dim asteroidKey As String = asteroid.Item("id")
                                        If asteroidKey Is Nothing Then asteroidKey = asteroid.Item("name")

                                        Dim asteroidRender As New RenderSectorObject(asteroidKey)
                                        asteroidRender.AddSvgImage(asteroidImage.Id, rect, 0, Nothing, True, searchStrings)
                                        mRenderBuffer.Add(asteroidRender, asteroidKey)

                                        If (mUpdateExcalamations Or asteroid.Item("map.localExclamation") Is Nothing) And mRelocatedStation Is Nothing Then
                                            sign = ui_draw.uiDRAW_SVG(True, asteroidImage, ImageLayout.Zoom, Nothing, rect,
                                                Color.Transparent, Nothing, True, searchStrings, 0, False, Nothing)

                                            'determine locale excalmations
                                            If asteroid.Item("map") Is Nothing Then asteroid.Nodes.Add(New xml_node("map"))
                                            ' The fixed resource text is used unless the asteroid
                                            ' has its own identification name.
                                            Dim toolText As String = "{20001,801}"
                                            If asteroid.Item("properties.identification.name") IsNot Nothing Then toolText = asteroid.Item("properties.identification.name")
                                            asteroid.Item("map.localExclamation") = module_map.getMapObjectExclamations(toolText, Nothing, Nothing, asteroid.Item("code"))

                                            'get color and tooltips zones
                                            SetStateTooltipCallback(sign, asteroid, asteroid.Item("map.localExclamation"))
                                            sign.Polygon = ScalePolygon(asteroidImage.TrackedPolygon, rect.Location, rect.Width / asteroidImage.Width, rect.Height / asteroidImage.Height)
                                            mTrackedItems.Add(sign)
                                        End If
                                    End If

                                End If
                            Next
                        End If
                    End If

                    ' draw stations
                    If Not mSettingsShowAbandonedShips Then

                        ' determine if station rect may be viewed in sector, align stations if there is a conflict
                        If zone.Item("connections.stations") IsNot Nothing Then

                            Dim linepoint As New System.Drawing.Point
                            Dim nodelist As Collection

                            ' sort the stations by y in galaxy view
                            If track_galaxyview Then

                                ' reset counter
                                pcount = 0
                                nodelist = SortZoneStationsByY(zone)
                            Else
                                nodelist = zone.Item("connections.stations").Nodes
                            End If

                            For Each station As xml_node In nodelist

                                ' The station being relocated is left out so it is not drawn at
                                ' its old place.
                                If mRelocatedStation IsNot Nothing Then
                                    If station.Item("key") = mRelocatedStation.Item("key") Then Continue For
                                End If

                                ' only draw station if search is enabled
                                If mSearchEnabled Then
                                    If station.Item("map.search.enabled") = 0 Then Continue For
                                End If
                                ' Element 0 is the station's image type, used for filtering and
                                ' scaling; element 1 is the prefix used as the SVG key.
                                Dim station_params As String() = module_Station.GetStationMapParams(station)

                                Dim currentStationImage As String = station_params(0)
                                Dim stationPrefix As String = station_params(1)

                                Dim factoryScale As Single = 1
                                Dim undraggedOffset As PointF = New PointF
                                Dim undraggedX As Single = 0
                                Dim undraggedY As Single = 0
                                Dim zOffset As Single = 0
                                Dim trackx_1 As Single = 0
                                Dim tracky_ As Single = 0

                                Dim factoryImage As svg = Nothing

                                If Not track_galaxyview Then

                                    ' Outside full view, stations with no image type are dropped.
                                    ' A defence station is kept only when the Khaak setting is on
                                    ' and both its owner and its prefix are khaak. The next line
                                    ' also drops factories that are not faction headquarters.
                                    If currentStationImage Is Nothing OrElse
                                        currentStationImage.Length = 0 OrElse
                                        (currentStationImage = "defence" AndAlso
                                        (Not mSettingsShowKhaakStation OrElse
                                        (Not station.Item("owner") = "khaak" Or
                                        stationPrefix <> "khaak"))) Then
                                        Continue For
                                    End If

                                    If currentStationImage = "factory" And station.Item("factionheadquarters") Is Nothing Then Continue For

                                Else
                                    ' Full-view size factor: wharf, shipyard and equipment dock
                                    ' 1.6; defence, trade station and pirate base 1.3; others 1.
                                    ' Headquarters override with 1.9, and a default galaxy
                                    ' universe resets all to 1.0. At a 30-pixel icon size a
                                    ' shipyard is 48 pixels.
                                    If Not currentStationImage = "wharf" AndAlso
                                        Not currentStationImage = "shipyard" AndAlso
                                        Not currentStationImage = "equipmentdock" Then
                                        If currentStationImage = "defence" OrElse
                                            currentStationImage = "tradestation" OrElse
                                            currentStationImage = "piratebase" Then

                                            factoryScale = 1.3

                                        End If
                                    Else
                                        factoryScale = 1.6
                                    End If
                                    If station.Item("factionheadquarters") IsNot Nothing Then
                                        factoryScale = 1.9
                                    End If
                                    If mUniverse.Item("class") = "galaxy" AndAlso
                                        (mUniverse.Item("default") = "1" Or
                                          mUniverse.Item("default") = 1) Then

                                        factoryScale = 1.0
                                    End If
                                End If

                                ' The prefix selects the station image when such an SVG exists;
                                ' otherwise the generic factory image is used.
                                If Not currentStationImage Is Nothing AndAlso module_svg.SVGImages.Contains(stationPrefix) Then
                                    factoryImage = module_svg.SVGImages(stationPrefix)
                                Else
                                    factoryImage = module_svg.SVGImages("factory")
                                End If

                                ' Relation colours use the universe's own faction list when it has
                                ' one, otherwise the module-wide list.
                                Dim factions As Collection = module_faction.Factions
                                If Not mUniverse Is Nothing Then
                                    If Not mUniverse.Item("factions") Is Nothing Then
                                        factions = mUniverse.Item("factions").Nodes
                                    End If
                                End If

                                ' Faction-colour mode applies only in full view with the political
                                ' map off, and takes the RGB of the owner from
                                ' module_faction.Factions; unknown owners are gray. Every other
                                ' case uses the relation colour.
                                If Not mSettingsPoliticalMap And track_galaxyview And mSettingsShowFactionColor Then

                                    If station.Item("owner") IsNot Nothing AndAlso module_faction.Factions.Contains(station.Item("owner")) Then
                                        Dim fna As xml_node = module_faction.Factions(station.Item("owner"))
                                        txtcolor = Color.FromArgb(fna.Item("color.r"), fna.Item("color.g"), fna.Item("color.b"))
                                    Else
                                        txtcolor = Color.Gray
                                    End If
                                Else
                                    txtcolor = ui_draw.ui_GetRelationColor(station.Item("owner"), factions)
                                End If

                                ' headquarter status
                                If station.Item("factionheadquarters") = True Then
                                    txtcolor = Color.Yellow
                                End If

                                sign = Nothing

                                If track_galaxyview Then
                                    Dim stationNode As xml_node = Nothing

                                    ' has no position yet
                                    If station.Item("map.position") Is Nothing Then

                                        ' add map node
                                        If station.Item("map") Is Nothing Then station.Nodes.Add(New xml_node("map"))

                                        ' add position node
                                        If station.Item("map.position") Is Nothing Then
                                            station.Item("map").Nodes.Add(New xml_node("position"))
                                        End If

                                        stationNode = station.Item("map.position")
                                        stationNode.Item("x") = zone.Item("offset.position.x") + station.Item("offset.position.x")
                                        stationNode.Item("y") = zone.Item("offset.position.z") + station.Item("offset.position.z")
                                        stationNode.Item("z") = zone.Item("offset.position.y") + station.Item("offset.position.y")

                                    Else
                                        stationNode = station.Item("map.position")
                                    End If

                                    undraggedX = sector_track_x0 + stationNode.Item("x") * sector_inv_scale
                                    undraggedY = sector_track_y0 - stationNode.Item("y") * sector_inv_scale
                                    zOffset = stationNode.Item("z") * sector_inv_scale * -0.0016666

                                    ' The rectangle is centred on the anchor and scaled by
                                    ' factoryScale; at a 30-pixel icon size with factor 1.9 it is
                                    ' 57 pixels square, centred.
                                    rect = New Rectangle(
                                        undraggedX - track_width * factoryScale / 2,
                                        undraggedY - track_height * factoryScale / 2,
                                        track_width * factoryScale, track_height * factoryScale)

                                    ' look up if in overview rectangle positions
                                    If station.Item("map") Is Nothing OrElse
                                        Not station.Item("map.view") = "sector" Or
                                        mMapMoved Then
                                        ' Overlap slots are used only for the default galaxy
                                        ' universe. On the first placed rectangle that intersects,
                                        ' the station is moved to a slot around that rectangle's
                                        ' corner and the search stops, so the new spot is not
                                        ' tested again.
                                        If mUniverse.Item("class") = "galaxy" AndAlso
                                            (mUniverse.Item("default") = "1" Or
                                              mUniverse.Item("default") = 1) Then

                                            For Each targetPosition As Rectangle In galaxyview_sectorlocations_

                                                If Not RectangleF.Intersect(targetPosition, rect).IsEmpty Then
                                                    ' Slot 0 records the hit corner and puts the station
                                                    ' above it, and slots 1 to 5 go around that corner
                                                    ' clockwise. With the corner at (200,100), slot 0
                                                    ' gives (200,62) and slot 1 gives (233,81). After
                                                    ' slot 5 the counter restarts at 1, so the recorded
                                                    ' corner is kept.
                                                    Select Case pcount
                                                        Case 0
                                                            linepoint = targetPosition.Location
                                                            rect.X = linepoint.X
                                                            rect.Y = linepoint.Y - 40 + 2
                                                        Case 1
                                                            rect.X = linepoint.X + 100 / 3
                                                            rect.Y = linepoint.Y - 40 / 2 + 1
                                                        Case 2
                                                            rect.X = linepoint.X + 100 / 3
                                                            rect.Y = linepoint.Y + 40 / 2 - 1
                                                        Case 3
                                                            rect.X = linepoint.X
                                                            rect.Y = linepoint.Y + 40 - 2
                                                        Case 4
                                                            rect.X = linepoint.X - 100 / 3
                                                            rect.Y = linepoint.Y + 40 / 2 - 1
                                                        Case 5
                                                            rect.X = linepoint.X - 100 / 3
                                                            rect.Y = linepoint.Y - 40 / 2 + 1
                                                        Case Else
                                                            rect.X = 0
                                                            rect.Y = 0
                                                    End Select
                                                    pcount += 1
                                                    If pcount = 6 Then
                                                        pcount = 1
                                                        Exit For
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                            ' In the default galaxy universe the vertical shift is
                                            ' dropped, so slotted stations are not moved again by
                                            ' the ecliptic offset.
                                            zOffset = 0
                                        End If
                                        ' The station's final rectangle joins the placed list, so
                                        ' later stations in this sector avoid it too.
                                        galaxyview_sectorlocations_.Add(rect)
                                    End If
                                    If zOffset <> 0 Then
                                        Dim stationOffset As Object = GetEclipticOffset(undraggedX, undraggedY,
                                            zOffset, sectorCenter, sectorMiddle)
                                        trackx_1 = stationOffset(0)
                                        tracky_ = stationOffset(1)
                                        rect.Offset(trackx_1, tracky_)
                                    End If

                                    ' The stored rectangle is read back below to position the
                                    ' state sign at its corner.
                                    station.Item("map.rectPaint") = rect

                                Else

                                    ' determine stations location and display conflicts
                                    If (mSettingsAnalize And Not mAnalizedWareId Is Nothing) Then Continue For

                                    ' Slots are reassigned on a redraw request, a missing map
                                    ' node, a view other than "galaxy" or a map move; otherwise
                                    ' the cached map.rectPaint is reused.
                                    If (sector.Item("map.needGalaxyViewRedraw") Or station.Item("map") Is Nothing) OrElse Not station.Item("map.view") = "galaxy" Or mMapMoved Then
                                        If station.Item("map") Is Nothing Then
                                            station.Nodes.Add(New xml_node("map"))
                                        End If
                                        ' Slots 1 to 4 sit up-left, up-right, down-right and
                                        ' down-left of map.x and map.y, without the drag offset.
                                        ' With 40-pixel icons at (100,100), slot 1 centres at
                                        ' (79,58). From the fifth station on the offset stays
                                        ' (0,0), so stations sit on the map point itself.
                                        pcount += 1
                                        ' galaxyview
                                        Select Case pcount
                                            Case 1
                                                undraggedOffset.X = -1.05
                                                undraggedOffset.Y = -2.1
                                            Case 2
                                                undraggedOffset.X = 1.05
                                                undraggedOffset.Y = -2.1
                                            Case 3
                                                undraggedOffset.X = 1.05
                                                undraggedOffset.Y = 2.1
                                            Case 4
                                                undraggedOffset.X = -1.05
                                                undraggedOffset.Y = 2.1
                                        End Select
                                        undraggedX = track_x + track_width * undraggedOffset.X / 2
                                        undraggedY = track_y + track_height * undraggedOffset.Y / 2
                                        rect = New Rectangle(
                                            undraggedX - track_width / 2, undraggedY - track_height / 2,
                                            track_width, track_height)
                                        station.Item("map.rectPaint") = rect
                                        station.Item("map.view") = "galaxy"
                                    Else
                                        rect = station.Item("map.rectPaint")
                                    End If

                                    ' Every station that passes the filters is counted and listed
                                    ' with its rectangle, slot offset, image, colour and node,
                                    ' including ones whose cached rectangle was reused.
                                    sector.Item("map.galaxyViewStationsCount") += 1
                                    Dim stationMapNode As New xml_node("station")
                                    stationMapNode.Item("rectPaint") = rect
                                    stationMapNode.Item("offsetX") = undraggedOffset.X
                                    stationMapNode.Item("offsetY") = undraggedOffset.Y
                                    stationMapNode.Item("svg") = factoryImage
                                    stationMapNode.Item("color") = txtcolor
                                    stationMapNode.Item("tag") = station

                                    sector.Item("map.galaxyViewStations").Nodes.Add(stationMapNode)

                                End If
                                If g.VisibleClipBounds.Contains(New PointF(undraggedX + trackx_1, undraggedY + tracky_)) Then

                                    ' If there is a visible rect of sector background
                                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

                                        Dim stationKey As String = station.Item("id")
                                        If stationKey Is Nothing Then stationKey = station.Item("key")

                                        ' add image to rendermapbuffer
                                        Dim stationRender As New RenderSectorObject(stationKey)
                                        ' The station currently shown in mObjectInfo is drawn
                                        ' white, overriding every colour chosen above.
                                        If mObjectInfo Is Nothing = False Then
                                            If mObjectInfo.Item("key") = station.Item("key") Then
                                                txtcolor = Color.White
                                            End If
                                        End If

                                        ' Same layering rule as objects: positive offset puts the
                                        ' stalk over the image, negative puts the image over the
                                        ' stalk.
                                        If (zOffset > 0) Then
                                            stationRender.AddSvgImage(factoryImage.Id, rect, 0, txtcolor, True, searchStrings)
                                            Dim pathg As New Drawing2D.GraphicsPath
                                            pathg.StartFigure()
                                            pathg.AddLine(undraggedX + trackx_1, undraggedY + tracky_, undraggedX, undraggedY)
                                            pathg.StartFigure()
                                            pathg.AddEllipse(undraggedX - 2, undraggedY - 2, 4, 4)
                                            stationRender.AddPath(pathJump_pen, pathg, Nothing)
                                            pathg.Dispose()
                                        ElseIf (zOffset < 0) Then
                                            Dim pathg As New Drawing2D.GraphicsPath
                                            pathg.StartFigure()
                                            pathg.AddLine(undraggedX + trackx_1, undraggedY + tracky_, undraggedX, undraggedY)
                                            pathg.StartFigure()
                                            pathg.AddEllipse(undraggedX - 2, undraggedY - 2, 4, 4)
                                            stationRender.AddPath(pathJump_pen, pathg, Nothing)
                                            pathg.Dispose()
                                            stationRender.AddSvgImage(factoryImage.Id, rect, 0, txtcolor, True, searchStrings)
                                        Else
                                            stationRender.AddSvgImage(factoryImage.Id, rect, 0, txtcolor, True, searchStrings)
                                        End If
                                        If track_galaxyview Then
                                            ' draw sign if state relevant
                                            Dim stateSign As Collection = GetStationToolTipExclamations(station)
                                            Dim stateType As ui_draw.uiSTYLES_STATE_ICON = ui_draw.uiSTYLES_STATE_ICON.NONE

                                            If Not stateSign Is Nothing Then stateType = stateSign(1).SignState

                                            If mUniverse IsNot Nothing AndAlso mUniverse.Item("default") Then stateType = ui_draw.uiSTYLES_STATE_ICON.NONE
                                            If Not CInt(stateType) = 0 And Not stateType = ui_draw.uiSTYLES_STATE_ICON.Unused And Not stateType = ui_draw.uiSTYLES_STATE_ICON.Info Then
                                                ' The sign arguments are built from the bottom-right
                                                ' of map.rectPaint and divided by 1 / track_scale.
                                                ' With track_scale 2 and a rect of (100,100,20,20),
                                                ' they are (100+20-7)/0.5 = 226 and (100+20-9)/0.5 =
                                                ' 222.
                                                Dim factoryRect As Rectangle = station.Item("map.rectPaint")
                                                Dim trackScale As Single = 1 / track_scale
                                                'get state exlamation image
                                                Dim signRect As Rectangle = ui_draw.uiGetRectangle(
                                                    (factoryRect.X + factoryRect.Width - 14 * trackScale) / trackScale,
                                                    (factoryRect.Y + factoryRect.Height - 18 * trackScale) / trackScale,
                                                    14, 14)
                                                stationRender.addSign(stateType, signRect, trackScale)

                                            End If
                                        End If
                                        mRenderBuffer.Add(stationRender, stationKey)

                                        ' Station tooltips depend only on the refresh flag and
                                        ' relocation, not on any cached exclamation. A full update
                                        ' first drops the station's analyzer.exclamations subtree.
                                        If mUpdateExcalamations And mRelocatedStation Is Nothing Then

                                            'create tooltip
                                            sign = ui_draw.uiDRAW_SVG(True, factoryImage, ImageLayout.Zoom, Nothing, rect,
                                                Color.Transparent, txtcolor, True, searchStrings, 0, False, Nothing)

                                            If Not sign Is Nothing Then
                                                Dim tooltipKey As String = station.Item("id")
                                                If tooltipKey Is Nothing Then tooltipKey = station.Item("key")
                                                If mFullUpdateExclamations And station.Item("analyzer.exclamations") IsNot Nothing Then
                                                    station.Item("analyzer").RemoveSubNodes({"exclamations"})
                                                End If

                                                SetStateTooltipCallback(sign, station, tooltipKey)
                                                sign.Polygon = ScalePolygon(factoryImage.TrackedPolygon, rect.Location, rect.Width / factoryImage.Width, rect.Height / factoryImage.Height)
                                                mTrackedItems.Add(sign, Nothing, 1)
                                            End If
                                        End If
                                        ' The highlighted station gets its target marker painted
                                        ' on g at once, not through the render buffer.
                                        If mHighlightObject IsNot Nothing Then
                                            If mHighlightObject.Item("key") = station.Item("key") Then
                                                Paint_Target_Location(g, rect)
                                            End If
                                        End If
                                    End If

                                End If

                            Next
                        End If

                    End If

                    ' Ships are handled only in full view, with the ships setting on and no
                    ' station being relocated.
                    If track_galaxyview And mSettingsShowShips And mRelocatedStation Is Nothing Then
                        If zone.Item("connections.ships") IsNot Nothing AndAlso zone.Item("connections.ships").Nodes.Count > 0 Then
                            Dim ships_ As Collection
                            Dim ships_index As Integer
                            Dim thread_count As Integer
                            Dim threads As List(Of Task(Of Object))

                            ships_ = zone.Item("connections.ships").Nodes
                            ships_index = 0
                            thread_count = Environment.ProcessorCount
                            threads = New List(Of Task(Of Object))

                            ' Ships are processed in batches of up to ProcessorCount tasks, each
                            ' running GetshipRectangle on one ship of the 1-based collection. For
                            ' 10 ships and 4 processors the batches are 1-4, 5-8 and 9-10. When
                            ' the count divides evenly, a last pass starts nothing, hence the
                            ' Count check below.
                            While ships_index <= ships_.Count

                                For i As Integer = 1 To thread_count

                                    ships_index += 1
                                    If ships_index <= ships_.Count Then

                                        Dim p As xml_node = ships_(ships_index)

                                        'p = map object property node
                                        'result: found, selected, image, rect, color, rotation, x, y, z, offset x, offset y, node
                                        Dim newthread As New Task(Of Object)(AddressOf GetshipRectangle, p)

                                        newthread.Start()

                                        threads.Add(newthread)

                                    End If
                                Next

                                If threads.Count > 0 Then
                                    ' All tasks of the batch must finish before their results are
                                    ' read; rendering and tracked-item changes happen on the
                                    ' calling thread, in start order.
                                    Task.WaitAll(threads.ToArray)

                                    For Each shipTask As Task(Of Object) In threads

                                        Dim result As Object = shipTask.Result

                                        If result IsNot Nothing Then

                                            Dim map_object_found As Boolean = result(0)
                                            Dim map_object_status As Boolean = result(1)
                                            Dim imagep As svg = result(2)
                                            Dim co_rect As Rectangle = result(3)
                                            Dim imagecoloro As Color = result(4)
                                            Dim shipRotation As Single = result(5)
                                            Dim co_x As Single = result(6)
                                            Dim co_y As Single = result(7)
                                            Dim co_z As Single = result(8)
                                            Dim trackx_ As Single = result(9)
                                            Dim tracky_ As Single = result(10)
                                            Dim shipNode As xml_node = result(11)

                                            ' draw images // line
                                            If sector_prevscale < 27 And Not map_object_found Then
                                                co_rect = New Rectangle(
                                                    co_x - 2, co_y - 2,
                                                    4, 4)
                                                ' rect
                                                co_rect.Offset(trackx_, tracky_)
                                                Dim pathmaker As New Drawing2D.GraphicsPath
                                                pathmaker.StartFigure()
                                                pathmaker.AddRectangle(co_rect)
                                                Dim pathmaker_pen As New Pen(imagecoloro)
                                                mRenderBuffer.Add(New RenderPath(pathmaker_pen, pathmaker, shipNode.Item("id"), Nothing, Nothing))
                                                pathmaker_pen.Dispose()
                                                pathmaker.Dispose()
                                                sign = New ui_draw.uiTRACKED_ITEM
                                                sign.DrawRect = co_rect
                                                sign.TrackRect = co_rect
                                            Else
                                                ' At small icon sizes the vertical offset is
                                                ' ignored, so no stalk is drawn; otherwise the same
                                                ' stalk layering rule applies, with the ship's
                                                ' rotation passed through.
                                                If sector_prevscale < 27 Then co_z = 0
                                                Dim linerender_ As New RenderSectorObject(shipNode.Item("id"))
                                                If co_z > 0 Then
                                                    linerender_.AddSvgImage(imagep.Id, co_rect, shipRotation, imagecoloro, True, searchStrings)
                                                    Dim pathg As New Drawing2D.GraphicsPath
                                                    pathg.StartFigure()
                                                    pathg.AddLine(co_x + trackx_, co_y + tracky_, co_x, co_y)
                                                    pathg.StartFigure()
                                                    pathg.AddEllipse(co_x - 2, co_y - 2, 4, 4)
                                                    linerender_.AddPath(pathJump_pen, pathg, Nothing)
                                                    pathg.Dispose()
                                                ElseIf co_z < 0 Then
                                                    Dim pathg As New Drawing2D.GraphicsPath
                                                    pathg.StartFigure()
                                                    pathg.AddLine(co_x + trackx_, co_y + tracky_, co_x, co_y)
                                                    pathg.StartFigure()
                                                    pathg.AddEllipse(co_x - 2, co_y - 2, 4, 4)
                                                    linerender_.AddPath(pathJump_pen, pathg, Nothing)
                                                    pathg.Dispose()
                                                    linerender_.AddSvgImage(imagep.Id, co_rect, shipRotation, imagecoloro, True, searchStrings)
                                                Else
                                                    linerender_.AddSvgImage(imagep.Id, co_rect, shipRotation, imagecoloro, True, searchStrings)
                                                End If

                                                mRenderBuffer.Add(linerender_, shipNode.Item("id"))

                                                sign = ui_draw.uiDRAW_SVG(True, imagep, ImageLayout.Zoom, Nothing, co_rect,
                                                    Color.Transparent, imagecoloro, True, searchStrings, shipRotation, False, Nothing)
                                            End If
                                            ' A ship flagged by the second result element gets its
                                            ' target marker painted on g.
                                            If map_object_status Then
                                                Paint_Target_Location(g, co_rect)
                                            End If

                                            If sign IsNot Nothing Then
                                                SetStateTooltipCallback(sign, shipNode, shipNode.Item("id"))
                                                mTrackedItems.Add(sign, Nothing, 1)
                                            End If

                                        End If
                                        ' Each task is disposed after its result is consumed, and
                                        ' the list is cleared so the next batch starts empty.
                                        shipTask.Dispose()
                                    Next

                                    threads.Clear()
                                End If
                            End While

                            ships_ = Nothing
                            threads = Nothing

                        End If
                    End If

                Next

            End If

        End If

        ' dispose gui drawing pens
        pathJump_pen.Dispose()
        ' The pens and brushes are released on every path through the method, including when
        ' nothing was drawn.
        pathzonefill.Dispose()
        pathzone_pen.Dispose()
        pathzonebrush.Dispose()

    End Sub

End Class
