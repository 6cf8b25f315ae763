' Builds the galaxy map's highway overlay and hands each highway to the renderer as a Bézier path.
' One pass over the non-hidden clusters fills the galaxy's map.highways node with three kinds of
' point lists: highways between sectors, zone highways inside fully shown sectors, and links
' between paired jump gates. Each list is a start point followed by groups of two control points
' and an end point. Screen positions come from each sector's map.drawOffsetX/Y and a per-sector
' scale cached for the call, with galaxy z turned into screen y by subtraction. A second loop
' turns every stored list into a path with a pen and a tag and adds it to the given RenderPaths.
Imports System.Runtime
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' map.highways is cleared and rebuilt on every enabled call, so it only ever holds the
    ''' highways of the latest paint. Sector and gate highways take systemBorderPenWidth limited to
    ''' 4, while zone highways always use width 2.
    ''' </summary>
    Private Sub Paint_Highways(ByVal paths As RenderPaths, ByVal galaxy As xml_node, ByVal systemBorderPenWidth As Single)

        Dim whitePen As New Pen(Color.Transparent, 1)
        Dim pathCount As Integer = 0

        Dim stop1 As New Stopwatch
        stop1.Start()

        ' With highway display off, nothing is rebuilt or drawn, and map.highways keeps whatever
        ' the last enabled paint left in it.
        If mSettingsHighways = True Then
            If galaxy("map.highways") Is Nothing Then galaxy("map").Nodes.Add(New xml_node("highways"))
            galaxy("map.highways").Nodes.Clear()

            ' These collections live only for this call. processedJunctionsPath holds destination
            ' gate names so each gate pair yields one link. highwayScales maps a sector name to
            ' its pixels-per-unit scale, 1 / GetSectorFullViewScale, so that value is computed at
            ' most once per sector per call and shared by all three highway kinds.
            Dim processedJunctionsPath As New Collection
            Dim processedJunctionsZones As New Collection
            Dim highwayScales As New Collection
            For Each xcluster As xml_node In galaxy("connections.clusters").Nodes
                ' Hidden clusters contribute no highways of their own, and the gate loop below
                ' also drops links whose destination lies in a hidden cluster.
                If xcluster("hidden") Then Continue For

                If xcluster("connections.sechighways") IsNot Nothing Then
                    For Each xconnection As xml_node In xcluster("connections.sechighways").Nodes
                        Dim xentrypoint As xml_node = xconnection("entrypoint")
                        Dim xexitpoint As xml_node = xconnection("exitpoint")

                        ' A connection needs both ends, and each end needs a resolved destination
                        ' whose parent is the sector that end lies in.
                        If xentrypoint Is Nothing Or xexitpoint Is Nothing Then Continue For
                        If xentrypoint("destination") Is Nothing Or xexitpoint("destination") Is Nothing Then Continue For
                        Dim entrySector As xml_node = xentrypoint("destination")("parent")
                        Dim exitSector As xml_node = xexitpoint("destination")("parent")
                        ' The connection is kept when at least one of its two sectors is visible,
                        ' so highways that leave the view are still drawn.
                        If (Not entrySector("map.visible") And Not exitSector("map.visible")) Then Continue For

                        Dim drawHighway As Boolean = False

                        Dim sector As xml_node
                        Dim sectorParent As xml_node
                        Dim sectorScale As Single
                        Dim xoffset As Single
                        Dim yoffset As Single

                        'Calculate x, y
                        sector = xentrypoint
                        ' The entry end caches its screen position in its own map node. It is
                        ' recomputed when the map has moved, when nothing is cached yet, or when
                        ' the cached scale no longer equals the sector's current map.scale.
                        ' Otherwise the stored map.x/map.y are reused unchanged.
                        sectorParent = entrySector
                        If mMapMoved = True Or sector("map.sectorScale") Is Nothing Or Not sector("map.sectorScale") = sectorParent("map.scale") Then
                            If Not highwayScales.Contains(sectorParent("name")) Then
                                ' Example: if GetSectorFullViewScale gives 2000, sectorScale is
                                ' 0.0005, so a destination offset of x = 40000 lands 20 pixels
                                ' right of the sector's draw origin.
                                sectorScale = 1 / GetSectorFullViewScale(sectorParent)
                                highwayScales.Add(sectorScale, sectorParent("name"))
                            Else
                                sectorScale = highwayScales(sectorParent("name"))
                            End If
                            Dim sectorOffset As xml_node = sector("destination")
                            ' Galaxy z grows upward while screen y grows downward, hence the
                            ' subtraction for y.
                            xoffset = sectorParent("map.drawOffsetX") + sectorOffset("offset.position.x") * sectorScale
                            yoffset = sectorParent("map.drawOffsetY") - sectorOffset("offset.position.z") * sectorScale

                            If sector("map") Is Nothing Then sector.Nodes.Add(New xml_node("map"))
                            sector("map.x") = xoffset
                            sector("map.y") = yoffset
                            ' Storing the sector's map.scale lets later calls detect a zoom
                            ' change, and skip the recomputation when there is none.
                            sector("map.sectorScale") = sectorParent("map.scale")
                            drawHighway = True
                        End If

                        'Calculate x, y
                        sector = xexitpoint
                        ' Same caching and recomputation rule as the entry end, applied to the
                        ' exit end.
                        sectorParent = exitSector
                        If mMapMoved = True Or sector("map.sectorScale") Is Nothing Or Not sector("map.sectorScale") = sectorParent("map.scale") Then
                            If Not highwayScales.Contains(sectorParent("name")) Then
                                sectorScale = 1 / GetSectorFullViewScale(sectorParent)
                                highwayScales.Add(sectorScale, sectorParent("name"))
                            Else
                                sectorScale = highwayScales(sectorParent("name"))
                            End If
                            Dim sectorOffset As xml_node = sector("destination")
                            xoffset = sectorParent("map.drawOffsetX") + sectorOffset("offset.position.x") * sectorScale
                            yoffset = sectorParent("map.drawOffsetY") - sectorOffset("offset.position.z") * sectorScale

                            If sector("map") Is Nothing Then sector.Nodes.Add(New xml_node("map"))
                            sector("map.x") = xoffset
                            sector("map.y") = yoffset
                            sector("map.sectorScale") = sectorParent("map.scale")
                            drawHighway = True
                        End If

                        'Check if redraw needed
                        If drawHighway = True Then

                            ' Only reached when at least one end was recomputed; otherwise the
                            ' scaleFactor stored by an earlier call is reused.
                            If xconnection("map") Is Nothing Then xconnection.Nodes.Add(New xml_node("map"))

                            ' The galaxy-space distance between the two sectors' offsets does not
                            ' depend on the view, so it is computed once and kept on the
                            ' connection.
                            If xconnection("map.galaxyVectorLength") Is Nothing Then
                                xconnection("map.galaxyVectorLength") = Sqrt((entrySector("offset.position.x") - exitSector("offset.position.x")) ^ 2 + (entrySector("offset.position.z") - exitSector("offset.position.z")) ^ 2)
                            End If

                            Dim gvl As Single = xconnection("map.galaxyVectorLength")
                            ' scaleFactor turns galaxy lengths along this connection into pixels:
                            ' the screen distance between the two sectors' map.x/map.y divided by
                            ' their galaxy distance. Example: sectors 10000 units apart drawn 200
                            ' pixels apart give 0.02, so a tangent length of 5000 becomes a 100
                            ' pixel control arm.
                            Dim scaleFactor As Single = CSng(Sqrt((entrySector("map.x") - exitSector("map.x")) ^ 2 + (entrySector("map.y") - exitSector("map.y")) ^ 2)) / gvl
                            xconnection("map.scaleFactor") = scaleFactor
                        End If

                        Dim xsechighway As xml_node = MapGlobal.Sechighways(xconnection("name"))


                        ' Only connections whose definition exists in MapGlobal.Sechighways and
                        ' uses a splinetube boundary produce a path.
                        If xsechighway IsNot Nothing AndAlso xsechighway("boundary.class") = "splinetube" Then
                            Dim boundaries As Collection = xsechighway("boundary").Nodes

                            'Get highway starting point, starting marker
                            Dim csp As New PointF(xentrypoint("map.x"), xentrypoint("map.y"))
                            Dim cep As New PointF(xexitpoint("map.x"), xexitpoint("map.y"))
                            Dim cm1 As xml_node = Nothing
                            Dim cm2 As xml_node = Nothing, bname As String


                            ' The first splineposition node found becomes the start marker. Each
                            ' later one overwrites cm2, so cm2 ends up as the last. Size nodes and
                            ' nodes with other names are ignored.
                            For Each bnode As xml_node In boundaries
                                bname = bnode.Name
                                If bname = "size" Then Continue For
                                If bname = "splineposition" Then


                                    If cm1 Is Nothing Then
                                        cm1 = bnode

                                    Else
                                        cm2 = bnode

                                    End If
                                End If

                            Next
                            ' The start control point lies along the start tangent (tx, tz) at
                            ' outlength, converted to pixels by scaleFactor, with z subtracted for
                            ' screen y.
                            xoffset = csp.X + cm1("tx") * cm1("outlength") * xconnection("map.scaleFactor")
                            yoffset = csp.Y - cm1("tz") * cm1("outlength") * xconnection("map.scaleFactor")

                            Dim spMarkerPoint As New PointF(xoffset, yoffset)
                            'Get highway ending point, ending marker
                            xoffset = cep.X - cm2("tx") * cm2("inlength") * xconnection("map.scaleFactor")
                            yoffset = cep.Y + cm2("tz") * cm2("inlength") * xconnection("map.scaleFactor")

                            ' The end control point steps back from the end along the end tangent
                            ' by inlength, the reverse of the start, so the curve arrives along
                            ' that tangent.
                            Dim epMarkerPoint As New PointF(xoffset, yoffset)
                            Dim highway As New xml_node("sechighway")

                            highway("penColor") = Color.Blue

                            ' Pen width follows the system border width but never exceeds 4.
                            If systemBorderPenWidth > 4 Then
                                highway("penWidth") = 4
                            Else
                                highway("penWidth") = systemBorderPenWidth
                            End If

                            ' The order start, start control, end control, end forms exactly one
                            ' cubic Bézier segment for AddBeziers below.
                            highway.Nodes.Add(csp)
                            highway.Nodes.Add(spMarkerPoint)

                            highway.Nodes.Add(epMarkerPoint)

                            highway.Nodes.Add(cep)
                            galaxy("map.highways").Nodes.Add(highway)


                        End If
                    Next
                End If
                '################################################################################################################################
                '################################################################################################################################
                '################################################################################################################################
                '################################################################################################################################
                '################################################################################################################################

                If xcluster("connections.sectors") IsNot Nothing Then
                    For Each xsector As xml_node In xcluster("connections.sectors").Nodes
                        ' Zone highways are built only in sectors that are both visible and in
                        ' full view.
                        If xsector("map.visible") And xsector("map.fullview") Then
                            If xsector("connections.zonehighways") IsNot Nothing Then
                                'Get sector scale
                                Dim sectorScale As Single = 1
                                ' Because the scale cache is shared, a sector already scaled for a
                                ' highway above is not computed again.
                                If Not highwayScales.Contains(xsector("name")) Then
                                    sectorScale = 1 / GetSectorFullViewScale(xsector)
                                    highwayScales.Add(sectorScale, xsector("name"))
                                Else
                                    sectorScale = highwayScales(xsector("name"))
                                End If

                                'Set offsets
                                Dim xoffset As Single = 0
                                Dim yoffset As Single = 0

                                For Each xzhw As xml_node In xsector("connections.zonehighways").Nodes
                                    ' Zone highways without a definition in
                                    ' MapGlobal.Zonehighways, or whose boundaries are not a
                                    ' splinetube, are skipped.
                                    If (MapGlobal.Zonehighways.Contains(xzhw("name"))) Then
                                        Dim xdefzh As xml_node = MapGlobal.Zonehighways(xzhw("name"))
                                        Dim xzhwboundaries As xml_node = xdefzh("boundaries")
                                        If xzhwboundaries Is Nothing OrElse Not xzhwboundaries("boundary.class") = "splinetube" Then Continue For
                                        'Get highway starting point, starting marker
                                        xoffset = xsector("map.drawOffsetX") + xdefzh("offset.position.x") * sectorScale
                                        ' The highway's own offset inside the sector becomes the
                                        ' origin that every boundary point below is measured from,
                                        ' scaled and with z subtracted.
                                        yoffset = xsector("map.drawOffsetY") - xdefzh("offset.position.z") * sectorScale

                                        Dim xzhwhighway As New xml_node("zonehighway")
                                        xzhwhighway("penColor") = Color.SkyBlue
                                        xzhwhighway("penWidth") = 2

                                        'Get points for splines
                                        Dim xbx As Single = 0
                                        Dim xby As Single = 0


                                        Dim boundaries As Collection = xzhwboundaries("boundary").Nodes
                                        If Not boundaries Is Nothing Then
                                            Dim boundaryCount As Integer = 0
                                            ' Each node after the first closes one segment from
                                            ' the previous node pnode to bnode. At the second node
                                            ' pnode itself is also emitted as the start point.
                                            ' Then each step adds pnode's out control point,
                                            ' bnode's in control point and bnode. Example: nodes
                                            ' A, B, C give A, A+out, B−in, B, then B+out, C−in, C,
                                            ' which is seven points, the 3n+1 that AddBeziers
                                            ' needs.
                                            For Each bnode As xml_node In boundaries
                                                boundaryCount += 1
                                                'Add start node
                                                If boundaryCount = 1 Then Continue For
                                                ' A size node adds no segment, but boundaryCount
                                                ' still advances past it.
                                                If bnode.Name = "size" Then Continue For
                                                ' Collection indices start at 1, so boundaryCount -
                                                ' 1 is the node just before bnode.
                                                Dim pnode As xml_node = boundaries(boundaryCount - 1)
                                                If boundaryCount = 2 Then
                                                    xbx = xoffset + (pnode("x")) * sectorScale
                                                    xby = yoffset - (pnode("z")) * sectorScale
                                                    xzhwhighway.Nodes.Add(New PointF(xbx, xby))
                                                End If
                                                ' Control points are offset from their node along
                                                ' its tangent: forward by outlength after pnode,
                                                ' backward by inlength before bnode, in sector units
                                                ' that are then scaled.
                                                xbx = xoffset + (pnode("x") + pnode("tx") * pnode("outlength")) * sectorScale
                                                xby = yoffset - (pnode("z") + pnode("tz") * pnode("outlength")) * sectorScale
                                                xzhwhighway.Nodes.Add(New PointF(xbx, xby))

                                                xbx = xoffset + (bnode("x") - bnode("tx") * bnode("inlength")) * sectorScale
                                                xby = yoffset - (bnode("z") - bnode("tz") * bnode("inlength")) * sectorScale
                                                xzhwhighway.Nodes.Add(New PointF(xbx, xby))

                                                xbx = xoffset + bnode("x") * sectorScale
                                                xby = yoffset - bnode("z") * sectorScale
                                                xzhwhighway.Nodes.Add(New PointF(xbx, xby))
                                            Next
                                        End If
                                        ' Zone highways get no tag, so they are drawn with the
                                        ' target_location tag.
                                        galaxy("map.highways").Nodes.Add(xzhwhighway)
                                    End If

                                Next
                            End If
                        End If
                        ' Gate links are collected for every sector of a non-hidden cluster,
                        ' visible or not; visibility is checked per link below.
                        If xsector("connections.zones") IsNot Nothing Then
                            For Each xzone As xml_node In xsector("connections.zones").Nodes
                                If xzone("connections.gates") IsNot Nothing Then
                                    For Each xgate As xml_node In xzone("connections.gates").Nodes
                                        ' A gate whose name was recorded as an earlier link's
                                        ' destination is the far end of a pair already handled, so
                                        ' the reverse direction is skipped.
                                        If processedJunctionsPath.Contains(xgate("name")) Then Continue For

                                        'Variables for gates
                                        Dim xdestGate As xml_node = Nothing
                                        ' The destination is either a node resolved earlier or a
                                        ' string containing ':' that GetUniverseParent turns into
                                        ' a node. A resolved node is written back, so later calls
                                        ' skip the lookup. A string without ':', or one that
                                        ' resolves to Nothing, yields no link.
                                        Dim jdest As Object = xgate("destination")
                                        If TypeOf jdest Is xml_node Then
                                            xdestGate = jdest
                                        ElseIf TypeOf jdest Is String AndAlso jdest.Contains(":") Then
                                            'Parse universe code
                                            xdestGate = GetUniverseParent(galaxy, jdest)
                                            If Not xdestGate Is Nothing Then
                                                xgate("destination") = xdestGate
                                            End If
                                        End If
                                        If xdestGate Is Nothing Then Continue For

                                        Dim xdestZone As xml_node = xdestGate("parent")
                                        Dim xdestSector As xml_node = xdestZone("parent")
                                        ' The destination sector's parent is its cluster, and
                                        ' links into hidden clusters are dropped.
                                        If CType(xdestSector("parent"), xml_node)("hidden") Then Continue For
                                        If Not xsector("map.visible") And Not xdestSector("map.visible") Then Continue For
                                        ' Both gates need an entry in MapGlobal.Jumpgates, which
                                        ' supplies their direction and ring flag. VB's Or
                                        ' evaluates both sides here.
                                        If Not MapGlobal.Jumpgates.Contains(xgate("name")) Or Not MapGlobal.Jumpgates.Contains(xdestGate("name")) Then Continue For
                                        ' The destination name is recorded only after every check
                                        ' has passed, so a rejected link does not block its
                                        ' reverse direction.
                                        processedJunctionsPath.Add(xdestGate("name"), xdestGate("name"))


                                        'Draw highway
                                        Dim xjumpgate As xml_node = MapGlobal.Jumpgates(xgate("name"))
                                        Dim xjumpgateto As xml_node = MapGlobal.Jumpgates(xdestGate("name"))

                                        'Get sector scale
                                        Dim sectorScale As Single = 1
                                        If Not highwayScales.Contains(xsector("name")) Then
                                            sectorScale = 1 / GetSectorFullViewScale(xsector)
                                            highwayScales.Add(sectorScale, xsector("name"))
                                        Else
                                            sectorScale = highwayScales(xsector("name"))
                                        End If

                                        'Get coords for first gate
                                        Dim sectorDraw As Integer = xsector("map.drawOffsetX")
                                        ' A gate's position is the sector's draw origin plus the
                                        ' zone and gate offsets added together, scaled, with z
                                        ' subtracted. Storing sx and sy as Integer rounds each
                                        ' coordinate to a whole pixel.
                                        Dim sectorDraw2 As Integer = xsector("map.drawOffsetY")
                                        Dim sx As Integer = sectorDraw + (xzone("offset.position.x") + xgate("offset.position.x")) * sectorScale
                                        Dim sy As Integer = sectorDraw2 - (xzone("offset.position.z") + xgate("offset.position.z")) * sectorScale
                                        Dim jumpGateFirst As New PointF(sx, sy)

                                        'Get coords for second gate
                                        If Not highwayScales.Contains(xdestSector("name")) Then
                                            ' The destination sector has its own scale, so the
                                            ' same cached lookup is repeated before placing the
                                            ' second gate.
                                            sectorScale = 1 / GetSectorFullViewScale(xdestSector)
                                            highwayScales.Add(sectorScale, xdestSector("name"))
                                        Else
                                            sectorScale = highwayScales(xdestSector("name"))
                                        End If
                                        sectorDraw = xdestSector("map.drawOffsetX")
                                        sectorDraw2 = xdestSector("map.drawOffsetY")

                                        sx = sectorDraw + (xdestZone("offset.position.x") + xdestGate("offset.position.x")) * sectorScale
                                        sy = sectorDraw2 - (xdestZone("offset.position.z") + xdestGate("offset.position.z")) * sectorScale
                                        Dim jumpGateSecond As New PointF(sx, sy)

                                        ' The control arm length is one third of the straight
                                        ' pixel distance between the gates, rounded to an Integer.
                                        ' Example: gates 300 pixels apart give 100.
                                        Dim distance As Integer = CSng(Sqrt((jumpGateFirst.X - jumpGateSecond.X) ^ 2 + (jumpGateFirst.Y - jumpGateSecond.Y) ^ 2)) / 3


                                        'Get coords for two points
                                        sx = jumpGateFirst.X + (xjumpgate("x") * distance)
                                        ' Each control point lies off its gate along that gate's
                                        ' x/z direction from Jumpgates times distance, so the
                                        ' curve leaves and enters each gate along its direction.
                                        ' Example: direction x = 1, z = 0 with distance 100 puts
                                        ' jpf1 100 pixels right of the first gate.
                                        sy = jumpGateFirst.Y - (xjumpgate("z") * distance)
                                        Dim jpf1 As New PointF(sx, sy)
                                        sx = jumpGateSecond.X + (xjumpgateto("x") * distance)
                                        sy = jumpGateSecond.Y - (xjumpgateto("z") * distance)
                                        Dim jpf2 As New PointF(sx, sy)

                                        'Get highway, add all points
                                        Dim jhw As New xml_node("jumphighway")
                                        jhw("penColor") = Color.Gray
                                        Dim jhwTag As String = "jumphighway"
                                        If systemBorderPenWidth > 4 Then
                                            jhw("penWidth") = 4
                                        Else
                                            jhw("penWidth") = systemBorderPenWidth
                                        End If

                                        ' The tag is "jumphighway", plus " ring" only when both
                                        ' gates have ring = 1, plus the two sector names. It is
                                        ' passed along with the path when drawn.
                                        If xjumpgate("ring") = 1 And xjumpgateto("ring") = 1 Then
                                            jhwTag &= " ring"
                                        End If
                                        jhwTag &= " " & xsector("name") & " " & xdestSector("name")
                                        jhw("tag") = jhwTag

                                        jhw.Nodes.Add(jumpGateFirst)
                                        jhw.Nodes.Add(jpf1)
                                        jhw.Nodes.Add(jpf2)
                                        jhw.Nodes.Add(jumpGateSecond)
                                        galaxy("map.highways").Nodes.Add(jhw)

                                    Next
                                End If
                            Next
                        End If

                    Next
                End If


            Next

            ' Each stored highway becomes one path: its points are copied in order, read as cubic
            ' Bézier segments, given a pen and a tag, and added to paths.
            If galaxy("map.highways") IsNot Nothing Then

                For Each highway As xml_node In galaxy("map.highways").Nodes
                    pathCount += 1
                    Dim highwayColor As Color = highway("penColor")
                    Dim highwayDrawingPenWidth As Integer = highway("penWidth")

                    Dim gpath As New GraphicsPath
                    ' Collection indices start at 1 while the array starts at 0, hence i - 1.
                    Dim pathPoints(highway.Nodes.Count - 1) As PointF
                    For i = 1 To highway.Nodes.Count
                        pathPoints(i - 1) = highway.Nodes(i)
                    Next
                    gpath.StartFigure()
                    ' AddBeziers reads the points as a start plus groups of three. The lists built
                    ' above follow that shape: 4 points for sector and gate highways, and 3n + 1
                    ' for zone highways.
                    gpath.AddBeziers(pathPoints)

                    Dim drawPen As New Pen(highwayColor, highwayDrawingPenWidth)

                    ' Gate links keep a solid pen. Other highways get a hatch brush with transparent
                    ' hatch lines over the highway colour, so the lines show as gaps in the stroke.
                    ' The pen is made with the brush: Mono's pen keeps only a pointer to a brush set
                    ' later, and disposing that brush leaves the pen pointing at freed memory.
                    If Not highway.Name = "jumphighway" Then
                        Dim plen As Integer = pathPoints.Length - 1
                        ' The hatch direction depends on how the chord from the first to the last
                        ' point slopes on screen. When the start lies up-right or down-left of the
                        ' end, the chord runs like a slash and gets ForwardDiagonal; otherwise it
                        ' gets BackwardDiagonal. Either way the hatch lines cross the stroke
                        ' instead of running along it. VB's And binds tighter than Or, which gives
                        ' exactly these two cases, and equal coordinates fall to BackwardDiagonal.
                        If pathPoints(0).X > pathPoints(plen).X And pathPoints(0).Y < pathPoints(plen).Y Or pathPoints(0).X < pathPoints(plen).X And pathPoints(0).Y > pathPoints(plen).Y Then

                            Using hatch As New HatchBrush(HatchStyle.ForwardDiagonal, Color.Transparent, highwayColor)
                                drawPen.Dispose()
                                drawPen = New Pen(hatch, highwayDrawingPenWidth)
                            End Using
                        Else
                            Using hatch As New HatchBrush(HatchStyle.BackwardDiagonal, Color.Transparent, highwayColor)
                                drawPen.Dispose()
                                drawPen = New Pen(hatch, highwayDrawingPenWidth)
                            End Using
                        End If
                    End If

                    ' Round caps go on whichever pen ends up in drawPen, solid or hatched.
                    drawPen.StartCap = LineCap.Round
                    drawPen.EndCap = LineCap.Round
                    Dim highwayTag = "target_location"
                    ' Highways without a tag of their own, which are the sector and zone highways,
                    ' keep target_location.
                    If highway("tag") IsNot Nothing Then highwayTag = highway("tag")
                    paths.AddPath(drawPen, gpath, Nothing, highwayTag, Rectangle.Empty)
                    gpath.Dispose()
                Next


            End If
        End If

        stop1.Stop()
        whitePen.Dispose()
    End Sub


End Class
