Imports System.Drawing.Drawing2D

Partial Public Class page_Map
    Inherits ui_Page_Template

#Region "Sub Routines And Functions"

    ''' <summary>
    ''' Rebuilds galaxy("map.highways") from the cluster tree, then turns every stored route into a
    ''' pen path on paths. Three kinds of route are collected: sector highways between sectors (one
    ''' cubic Bezier each), zone highways inside full-view sectors (chained Bezier segments) and
    ''' gate jump links (one Bezier per gate pair). Each route is an xml_node whose child nodes are
    ''' PointF values in Bezier order: start, control, control, end, then three more points for each
    ''' extra segment. penColor, penWidth and an optional tag are set on the node. Nothing is built
    ''' or added unless mSettingsHighways is True.
    ''' </summary>
    Private Sub Paint_Highways(paths As RenderPaths, galaxy As xml_node, systemBorderPenWidth As Single)

        Dim subscriptPen = New Pen(Color.Transparent, 1)
        Dim i As Integer = 0

        Dim timer = New Stopwatch
        timer.Start()

        If mSettingsHighways = True Then
            ' The container is created on first use and cleared on every run, so routes are
            ' rebuilt from scratch and the drawing loop below sees only the routes built in this
            ' pass.
            If galaxy("map.highways") Is Nothing Then
                galaxy("map").Nodes.Add(New xml_node("highways"))
            End If
            galaxy("map.highways").Nodes.Clear()

            ' validGateConnections holds the names of destination gates already linked, so each
            ' gate pair gives one link. scaledSectorNames caches 1 / GetSectorFullViewScale per
            ' name for this call only. Collection.Add takes the item first and the key second, and
            ' every Add is guarded by Contains because adding a duplicate key throws.
            Dim validGateConnections As New Collection
            Dim scaledSectorNames As New Collection

            For Each cluster As xml_node In galaxy("connections.clusters").Nodes
                ' Clusters flagged hidden contribute no routes of any kind.
                If cluster("hidden") Then
                    Continue For
                End If

                If cluster("connections.sechighways") IsNot Nothing Then
                    For Each connection As xml_node In cluster("connections.sechighways").Nodes
                        Dim connectionEntrypoint As xml_node = connection("entrypoint")
                        Dim connectionExitpoint As xml_node = connection("exitpoint")
                        ' Both ends must exist and point to a destination, because the
                        ' destination's parent is the sector used to place that end on the map.
                        If connectionEntrypoint Is Nothing Or connectionExitpoint Is Nothing Then
                            Continue For
                        End If
                        If connectionEntrypoint("destination") Is Nothing Or connectionExitpoint("destination") Is Nothing Then
                            Continue For
                        End If

                        Dim entrypointSector As xml_node = connectionEntrypoint("destination")("parent")
                        Dim exitpointSector As xml_node = connectionExitpoint("destination")("parent")
                        ' The highway is drawn when at least one of its two sectors is visible; it
                        ' is skipped only when both are hidden.
                        If Not entrypointSector("map.visible") And Not exitpointSector("map.visible") Then
                            Continue For
                        End If

                        ' Records whether either end was repositioned in this pass, which decides
                        ' whether the connection's pixels-per-galaxy-unit factor is recomputed
                        ' below.
                        Dim drawOffsetHasChanged As Boolean = False

                        Dim sectorNode As xml_node
                        Dim sector As xml_node

                        sectorNode = connectionEntrypoint
                        sector = entrypointSector
                        ' The entry point's map position is cached on the node as map.x/map.y,
                        ' together with the sector scale it was computed for. It is recomputed
                        ' when the map moved, when nothing is cached yet, or when the sector's
                        ' map.scale no longer matches map.sectorScale.
                        If mMapMoved = True Or sectorNode("map.sectorScale") Is Nothing Or Not sectorNode("map.sectorScale") = sector("map.scale") Then
                            Dim scaleFactor As Single
                            If Not scaledSectorNames.Contains(sector("name")) Then
                                scaleFactor = 1 / GetSectorFullViewScale(sector)
                                scaledSectorNames.Add(scaleFactor, sector("name"))
                            Else
                                scaleFactor = scaledSectorNames.Item(sector("name"))
                            End If
                            Dim destination As xml_node = sectorNode("destination")
                            ' Position is the sector's draw offset plus the destination's local
                            ' offset scaled into pixels. Galaxy z is subtracted because screen y
                            ' grows downward. Example: drawOffset (400, 300), offset x 2000 and z
                            ' 5000, scaleFactor 0.01 gives (420, 250).
                            Dim drawOffsetX As Single = sector("map.drawOffsetX") + destination("offset.position.x") * scaleFactor
                            Dim drawOffsetY As Single = sector("map.drawOffsetY") - destination("offset.position.z") * scaleFactor
                            If sectorNode("map") Is Nothing Then
                                sectorNode.Nodes.Add(New xml_node("map"))
                            End If
                            sectorNode("map.x") = drawOffsetX
                            sectorNode("map.y") = drawOffsetY
                            sectorNode("map.sectorScale") = sector("map.scale")
                            drawOffsetHasChanged = True
                        End If

                        ' The exit point goes through the same caching and placement steps, so
                        ' both ends follow the same recompute rules.
                        sectorNode = connectionExitpoint
                        sector = exitpointSector
                        If mMapMoved = True Or sectorNode("map.sectorScale") Is Nothing Or Not sectorNode("map.sectorScale") = sector("map.scale") Then
                            Dim scaleFactor As Single
                            If Not scaledSectorNames.Contains(sector("name")) Then
                                scaleFactor = 1 / GetSectorFullViewScale(sector)
                                scaledSectorNames.Add(scaleFactor, sector("name"))
                            Else
                                scaleFactor = scaledSectorNames.Item(sector("name"))
                            End If
                            Dim destination As xml_node = sectorNode("destination")
                            Dim drawOffsetX As Single = sector("map.drawOffsetX") + destination("offset.position.x") * scaleFactor
                            Dim drawOffsetY As Single = sector("map.drawOffsetY") - destination("offset.position.z") * scaleFactor
                            If sectorNode("map") Is Nothing Then
                                sectorNode.Nodes.Add(New xml_node("map"))
                            End If
                            sectorNode("map.x") = drawOffsetX
                            sectorNode("map.y") = drawOffsetY
                            sectorNode("map.sectorScale") = sector("map.scale")
                            drawOffsetHasChanged = True
                        End If

                        If drawOffsetHasChanged = True Then
                            If connection("map") Is Nothing Then
                                connection.Nodes.Add(New xml_node("map"))
                            End If
                            ' The straight distance between the two sectors' offset positions in
                            ' the x–z plane is computed once per connection and then kept, since
                            ' it does not depend on the view.
                            If connection("map.galaxyVectorLength") Is Nothing Then
                                connection("map.galaxyVectorLength") = Math.Sqrt((entrypointSector("offset.position.x") - (exitpointSector("offset.position.x"))) ^ 2 + (entrypointSector("offset.position.z") - (exitpointSector("offset.position.z"))) ^ 2)
                            End If
                            Dim galaxyVectorLength As Single = connection("map.galaxyVectorLength")
                            ' The on-screen distance between the sectors divided by their galaxy
                            ' distance gives pixels per galaxy unit for this connection, which
                            ' scales the spline tangents below. Example: 200 pixels apart on the
                            ' map and 1,000,000 units apart in the galaxy gives 0.0002. When
                            ' neither end moved, the value stored on an earlier pass is reused.
                            Dim scaleFactor As Single = CSng(Math.Sqrt((entrypointSector("map.x") - (exitpointSector("map.x"))) ^ 2 + (entrypointSector("map.y") - (exitpointSector("map.y"))) ^ 2)) / galaxyVectorLength
                            connection("map.scaleFactor") = scaleFactor
                        End If

                        ' Sector highway definitions are looked up by connection name, and only
                        ' those with a splinetube boundary are drawn.
                        Dim sechighway As xml_node = MapGlobal.Sechighways.Item(connection("name"))

                        If sechighway IsNot Nothing Then
                            If sechighway("boundary.class") = "splinetube" Then
                                Dim boundaries As Collection
                                boundaries = sechighway("boundary").Nodes
                                Dim locationEntrypoint As New PointF(CSng(connectionEntrypoint("map.x")), CSng(connectionEntrypoint("map.y")))
                                Dim locationExitpoint As New PointF(CSng(connectionExitpoint("map.x")), CSng(connectionExitpoint("map.y")))
                                Dim splinepointEntrypoint As xml_node = Nothing
                                Dim splinepointExitpoint As xml_node = Nothing
                                ' The first splineposition child becomes the entry spline point
                                ' and every later one overwrites the exit spline point, so the
                                ' exit is the last splineposition. size children are skipped.
                                For Each boundary As xml_node In boundaries
                                    Dim nodeName As String = boundary.Name
                                    Select Case nodeName
                                        Case "size"
                                            Continue For
                                        Case "splineposition"
                                            If splinepointEntrypoint Is Nothing Then
                                                splinepointEntrypoint = boundary
                                            Else
                                                splinepointExitpoint = boundary
                                            End If
                                    End Select
                                Next
                                Dim drawOffsetX As Single
                                Dim drawOffsetY As Single
                                ' The entry control point is the entry location pushed forward
                                ' along its tangent (tx, tz) by outlength. The exit control point
                                ' is the exit location pulled back along its tangent by inlength.
                                ' Both are converted with map.scaleFactor, with z flipped into
                                ' screen y. Example: tx 1, tz 0, outlength 5000 and factor 0.0002
                                ' put the control point 1 pixel right of the entry.
                                drawOffsetX = locationEntrypoint.X + (splinepointEntrypoint("tx") * splinepointEntrypoint("outlength")) * connection("map.scaleFactor")
                                drawOffsetY = locationEntrypoint.Y - (splinepointEntrypoint("tz") * splinepointEntrypoint("outlength")) * connection("map.scaleFactor")
                                Dim controlPointEntrypoint As New PointF(drawOffsetX, drawOffsetY)
                                drawOffsetX = locationExitpoint.X - (splinepointExitpoint("tx") * splinepointExitpoint("inlength")) * connection("map.scaleFactor")
                                drawOffsetY = locationExitpoint.Y + (splinepointExitpoint("tz") * splinepointExitpoint("inlength")) * connection("map.scaleFactor")
                                Dim controlPointExitpoint As New PointF(drawOffsetX, drawOffsetY)
                                Dim sechighwayPath = New xml_node("sechighway")
                                sechighwayPath("penColor") = Color.Blue
                                ' The pen width follows systemBorderPenWidth but is capped at 4.
                                If systemBorderPenWidth > 4 Then
                                    sechighwayPath("penWidth") = 4
                                Else
                                    sechighwayPath("penWidth") = systemBorderPenWidth
                                End If
                                ' These four points, in this order, make the single cubic Bezier
                                ' that AddBeziers expects.
                                sechighwayPath.Nodes.Add(locationEntrypoint)
                                sechighwayPath.Nodes.Add(controlPointEntrypoint)
                                sechighwayPath.Nodes.Add(controlPointExitpoint)
                                sechighwayPath.Nodes.Add(locationExitpoint)
                                galaxy("map.highways").Nodes.Add(sechighwayPath)
                            End If
                        End If

                    Next
                End If

                If cluster("connections.sectors") IsNot Nothing Then
                    For Each sector As xml_node In cluster("connections.sectors").Nodes
                        ' Zone highways are drawn only for sectors that are visible, in full view
                        ' and have zonehighways connections.
                        If sector("map.visible") And sector("map.fullview") AndAlso sector("connections.zonehighways") IsNot Nothing Then
                            Dim scaleFactor As Single = 1
                            If Not scaledSectorNames.Contains(sector("name")) Then
                                scaleFactor = 1 / GetSectorFullViewScale(sector)
                                scaledSectorNames.Add(scaleFactor, sector("name"))
                            Else
                                scaleFactor = scaledSectorNames.Item(sector("name"))
                            End If
                            Dim drawOffsetX As Single = 0
                            Dim drawOffsetY As Single = 0
                            For Each connection As xml_node In sector("connections.zonehighways").Nodes
                                ' Connections with no matching Zonehighways entry, or whose
                                ' boundaries are not a splinetube, are skipped.
                                If MapGlobal.Zonehighways.Contains(connection("name")) Then
                                    Dim zonehighway As xml_node = MapGlobal.Zonehighways.Item(connection("name"))
                                    Dim zonehighwayBoundaries As xml_node = zonehighway("boundaries")
                                    If zonehighwayBoundaries Is Nothing OrElse Not zonehighwayBoundaries("boundary.class") = "splinetube" Then
                                        Continue For
                                    End If
                                    Dim boundaries As Collection
                                    ' The zone highway's origin is the sector's draw offset plus
                                    ' the highway's own offset. Spline point coordinates are
                                    ' relative to this origin and are scaled by the sector's
                                    ' full-view factor.
                                    drawOffsetX = sector("map.drawOffsetX") + zonehighway("offset.position.x") * scaleFactor
                                    drawOffsetY = sector("map.drawOffsetY") - zonehighway("offset.position.z") * scaleFactor
                                    Dim zonehighwayPath = New xml_node("zonehighway")
                                    zonehighwayPath("penColor") = Color.SkyBlue
                                    zonehighwayPath("penWidth") = 2
                                    Dim drawPointX As Single = 0
                                    Dim drawPointY As Single = 0
                                    ' Boundary children form a 1-based Collection walked in pairs.
                                    ' From index 2 on, p1 is the previous child and p4 the current
                                    ' one, and one Bezier segment from p1 to p4 is appended. The
                                    ' start point is added only at index 2, so each later segment
                                    ' adds three points and the chain keeps the 3n+1 count.
                                    ' Example: children 1, 2 and 3 give point 1, two controls,
                                    ' point 2, two controls, point 3: seven points, two segments.
                                    boundaries = zonehighwayBoundaries("boundary").Nodes
                                    If boundaries IsNot Nothing Then
                                        Dim index As Integer = 0
                                        For Each boundary As xml_node In boundaries
                                            index += 1
                                            If index = 1 Then
                                                Continue For
                                            End If
                                            If boundary.Name = "size" Then
                                                Continue For
                                            End If
                                            Dim p1 As xml_node = boundaries(index - 1)
                                            If index = 2 Then
                                                drawPointX = drawOffsetX + p1("x") * scaleFactor
                                                drawPointY = drawOffsetY - p1("z") * scaleFactor
                                                zonehighwayPath.Nodes.Add(New PointF(drawPointX, drawPointY))
                                            End If
                                            Dim p4 As xml_node = boundary
                                            ' p1's control point is pushed forward along its
                                            ' tangent by outlength, and p4's is pulled back along
                                            ' its tangent by inlength. Both are computed in local
                                            ' coordinates before scaling.
                                            drawPointX = drawOffsetX + (p1("x") + p1("tx") * p1("outlength")) * scaleFactor
                                            drawPointY = drawOffsetY - (p1("z") + p1("tz") * p1("outlength")) * scaleFactor
                                            zonehighwayPath.Nodes.Add(New PointF(drawPointX, drawPointY))
                                            drawPointX = drawOffsetX + (p4("x") - p4("tx") * p4("inlength")) * scaleFactor
                                            drawPointY = drawOffsetY - (p4("z") - p4("tz") * p4("inlength")) * scaleFactor
                                            zonehighwayPath.Nodes.Add(New PointF(drawPointX, drawPointY))
                                            drawPointX = drawOffsetX + p4("x") * scaleFactor
                                            drawPointY = drawOffsetY - p4("z") * scaleFactor
                                            zonehighwayPath.Nodes.Add(New PointF(drawPointX, drawPointY))
                                        Next
                                    End If
                                    galaxy("map.highways").Nodes.Add(zonehighwayPath)
                                End If
                            Next
                        End If
                        ' Gate jump links are gathered from every zone of every sector in the
                        ' cluster, whether or not the sector is in full view.
                        If sector("connections.zones") IsNot Nothing Then
                            For Each zone As xml_node In sector("connections.zones").Nodes
                                If zone("connections.gates") IsNot Nothing Then
                                    For Each connection As xml_node In zone("connections.gates").Nodes
                                        ' A pair is drawn once. After a link is drawn, the
                                        ' destination gate's name is stored, so when the loop
                                        ' later reaches that gate, its own name is found and it is
                                        ' skipped. Example: link A to B stores "B", and the later
                                        ' connection B is skipped.
                                        If Not validGateConnections.Contains(connection("name")) Then
                                            Dim gateNext As xml_node = Nothing
                                            ' The destination may already be an xml_node, or a
                                            ' string reference containing ":". A string is
                                            ' resolved through GetUniverseParent and the node is
                                            ' written back, so later passes skip the lookup. Any
                                            ' other value leaves gateNext as Nothing, and no
                                            ' link is drawn.
                                            Dim dest As Object = connection("destination")
                                            If TypeOf (dest) Is xml_node Then
                                                gateNext = CType(dest, xml_node)
                                            ElseIf TypeOf (dest) Is String AndAlso dest.Contains(":") Then
                                                gateNext = GetUniverseParent(galaxy, dest)
                                                If gateNext IsNot Nothing Then
                                                    connection("destination") = gateNext
                                                End If
                                            End If
                                            If gateNext IsNot Nothing Then
                                                ' sectorNext is two parent levels above the
                                                ' destination node, and the hidden flag on
                                                ' sectorNext's own parent suppresses the link.
                                                Dim zoneNext As xml_node = gateNext("parent")
                                                Dim sectorNext As xml_node = zoneNext("parent")
                                                If CType(sectorNext("parent"), xml_node)("hidden") Then
                                                    Continue For
                                                End If
                                                ' A link is skipped when both the current sector and
                                                ' sectorNext are invisible, or when either gate
                                                ' name is missing from Jumpgates, because both
                                                ' gates' x/z values are needed for the control
                                                ' points.
                                                If Not sector("map.visible") And Not sectorNext("map.visible") Then
                                                    Continue For
                                                ElseIf Not MapGlobal.Jumpgates.Contains(connection("name")) Or Not MapGlobal.Jumpgates.Contains(gateNext("name")) Then
                                                    Continue For
                                                Else
                                                    validGateConnections.Add(gateNext("name"), gateNext("name"))
                                                    Dim gateOutbound As xml_node
                                                    gateOutbound = MapGlobal.Jumpgates.Item(connection("name"))
                                                    Dim gateInbound As xml_node
                                                    gateInbound = MapGlobal.Jumpgates.Item(gateNext("name"))
                                                    ' The outbound location is the sector's draw offset
                                                    ' plus the zone and gate offsets, scaled by the
                                                    ' sector's factor. The draw offsets and
                                                    ' pointX/pointY are Integer, so positions are
                                                    ' rounded to whole pixels.
                                                    Dim scaleFactor As Single = 1
                                                    If Not scaledSectorNames.Contains(sector("name")) Then
                                                        scaleFactor = 1 / GetSectorFullViewScale(sector)
                                                        scaledSectorNames.Add(scaleFactor, sector("name"))
                                                    Else
                                                        scaleFactor = scaledSectorNames.Item(sector("name"))
                                                    End If
                                                    Dim drawOffsetX As Integer = sector("map.drawOffsetX")
                                                    Dim drawOffsetY As Integer = sector("map.drawOffsetY")
                                                    Dim pointX As Integer = drawOffsetX + (zone("offset.position.x") + connection("offset.position.x")) * scaleFactor
                                                    Dim pointY As Integer = drawOffsetY - (zone("offset.position.z") + connection("offset.position.z")) * scaleFactor
                                                    Dim outboundLocation = New PointF(pointX, pointY)
                                                    ' The inbound side uses sectorNext's own full-view
                                                    ' scale and draw offset, taken from the same cache
                                                    ' and keyed by sectorNext's name.
                                                    If Not scaledSectorNames.Contains(sectorNext("name")) Then
                                                        scaleFactor = 1 / GetSectorFullViewScale(sectorNext)
                                                        scaledSectorNames.Add(scaleFactor, sectorNext("name"))
                                                    Else
                                                        scaleFactor = scaledSectorNames.Item(sectorNext("name"))
                                                    End If
                                                    drawOffsetX = sectorNext("map.drawOffsetX")
                                                    drawOffsetY = sectorNext("map.drawOffsetY")
                                                    pointX = drawOffsetX + (zoneNext("offset.position.x") + gateNext("offset.position.x")) * scaleFactor
                                                    pointY = drawOffsetY - (zoneNext("offset.position.z") + gateNext("offset.position.z")) * scaleFactor
                                                    Dim inboundLocation = New PointF(pointX, pointY)
                                                    ' subdivisions is one third of the straight pixel
                                                    ' distance between the gates, rounded to Integer.
                                                    ' Each gate's x/z values are multiplied by it to
                                                    ' place that gate's control point, so the bend grows
                                                    ' with the link's length. Example: gates 300 pixels
                                                    ' apart give 100, and a gate with x 0.5 and z 0 gets
                                                    ' a control point 50 pixels right of it.
                                                    Dim subdivisions As Integer = CSng(Math.Sqrt((outboundLocation.X - (inboundLocation.X)) ^ 2 + (outboundLocation.Y - (inboundLocation.Y)) ^ 2)) / 3
                                                    pointX = outboundLocation.X + gateOutbound("x") * subdivisions
                                                    pointY = outboundLocation.Y - gateOutbound("z") * subdivisions
                                                    Dim controlOutbound = New PointF(pointX, pointY)
                                                    pointX = inboundLocation.X + gateInbound("x") * subdivisions
                                                    pointY = inboundLocation.Y - gateInbound("z") * subdivisions
                                                    Dim controlInbound = New PointF(pointX, pointY)
                                                    Dim jumpHighwayPath = New xml_node("jumphighway")
                                                    jumpHighwayPath("penColor") = Color.Gray
                                                    Dim tag As String = "jumphighway"
                                                    If systemBorderPenWidth > 4 Then
                                                        jumpHighwayPath("penWidth") = 4
                                                    Else
                                                        jumpHighwayPath("penWidth") = systemBorderPenWidth
                                                    End If
                                                    ' The tag starts with "jumphighway", gains " ring"
                                                    ' only when both gates have ring 1, and ends with
                                                    ' both names, such as "jumphighway ring A B". This
                                                    ' lets the renderer tell links and their endpoints
                                                    ' apart.
                                                    If gateOutbound("ring") = 1 And gateInbound("ring") = 1 Then
                                                        tag &= " ring"
                                                    End If
                                                    tag &= " " & sector("name") & " " & sectorNext("name")
                                                    jumpHighwayPath("tag") = tag
                                                    jumpHighwayPath.Nodes.Add(outboundLocation)
                                                    jumpHighwayPath.Nodes.Add(controlOutbound)
                                                    jumpHighwayPath.Nodes.Add(controlInbound)
                                                    jumpHighwayPath.Nodes.Add(inboundLocation)
                                                    galaxy("map.highways").Nodes.Add(jumpHighwayPath)
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next

                End If
            Next

            ' Every stored route is converted here. Collection children are 1-based, hence index3
            ' - 1 into the zero-based array.
            If galaxy("map.highways") IsNot Nothing Then
                For Each node As xml_node In galaxy("map.highways").Nodes
                    i += 1

                    Dim highwayColor As Color = node("penColor")
                    Dim highwayPenWidth As Integer = node("penWidth")
                    Dim highwayPath As GraphicsPath = New GraphicsPath
                    Dim controlPoints(node.Nodes.Count - 1) As PointF
                    For index3 As Integer = 1 To node.Nodes.Count
                        controlPoints(index3 - 1) = node.Nodes.Item(index3)
                    Next
                    highwayPath.StartFigure()
                    ' AddBeziers reads the array as a start point followed by groups of three (two
                    ' controls and an end), giving one figure per route.
                    highwayPath.AddBeziers(controlPoints)
                    Dim highwayPen As New Pen(highwayColor, highwayPenWidth)
                    ' Sector and zone highways use a hatch brush with Transparent as the hatch
                    ' colour and the route colour as the background, so the hatch lines show as
                    ' gaps in the stroke. Jump links keep the solid pen colour. The pen is made with its
                    ' brush: Mono's pen keeps only a pointer to a brush set later, which dies with it.
                    If node.Name <> "jumphighway" Then
                        Dim last = controlPoints.Length - 1
                        ' And binds tighter than Or, so ForwardDiagonal is chosen when the end
                        ' lies left-below or right-above the start in screen coordinates, and
                        ' BackwardDiagonal otherwise. Example: start (10, 5) and end (2, 20) give
                        ' ForwardDiagonal.
                        If controlPoints(0).X > controlPoints(last).X And controlPoints(0).Y < controlPoints(last).Y Or controlPoints(0).X < controlPoints(last).X And controlPoints(0).Y > controlPoints(last).Y Then
                            Using hatch As New HatchBrush(HatchStyle.ForwardDiagonal, Color.Transparent, highwayColor)
                                highwayPen = New Pen(hatch, highwayPenWidth)
                            End Using
                        Else
                            Using hatch As New HatchBrush(HatchStyle.BackwardDiagonal, Color.Transparent, highwayColor)
                                highwayPen = New Pen(hatch, highwayPenWidth)
                            End Using
                        End If
                    End If
                    highwayPen.StartCap = LineCap.Round
                    highwayPen.EndCap = LineCap.Round
                    ' Routes without a tag, which here means every sector and zone highway, are
                    ' added under "target_location".
                    Dim tag As String = "target_location"
                    If node("tag") IsNot Nothing Then
                        tag = CStr(node("tag"))
                    End If
                    paths.AddPath(highwayPen, highwayPath, Nothing, tag, Nothing)
                    highwayPath.Dispose()
                Next
            End If

        End If

        timer.Stop()

        subscriptPen.Dispose()

    End Sub

#End Region

End Class
