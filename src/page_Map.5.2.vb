Imports System.IO
Imports X4Builder.page_Map

Partial Public Class page_Map
    Inherits ui_Page_Template

    'monitor if the map is in Sector view mode or Galaxy view state
    'sector mode items have been drawn in map space at a scale of 0.8m per unit, the destination will be convert back to this scale from the new pre projected size in gslass space.
    'galaxy mode items are drawn in map space at the scles used by the orginal engien which is held in gate/path destinations 
    'galaxy items are converted 
    ''' <summary>
    ''' In Paint_Sectors this is a fraction of the visible clip size, not a metre scale. A sector
    ''' whose width or height reaches 80% of the view switches to sector view.
    ''' </summary>
    Private Const sectorViewValue As Single = 0.8

    Private Function Paint_Sectors(ByVal g As Graphics, ByVal galaxy As xml_node) As Boolean
        Dim rect As Rectangle
        Dim svgElement As svg
        Dim trackeditem As ui_draw.uiTRACKED_ITEM = Nothing

        svgElement = SVGImages("map_object")
        Dim repaint As Boolean = True
        Dim DrawSectorNames As Boolean = False
        Dim count As Integer = 0
        Dim clusterLoopCount As New Stopwatch

        'Render all sectors distinct names and positions
        '***********************************************

        clusterLoopCount.Start()

        For Each cluster As xml_node In galaxy("connections.clusters").Nodes
            If cluster("hidden") Then Continue For
            If cluster("connections.sectors") Is Nothing Then Continue For
            For Each sector As xml_node In cluster("connections.sectors").Nodes
                Dim name = CStr(sector("name"))
                Dim sectorColor = GetFactionColor(CStr(sector("owner")))

                Dim pageSector As New RenderSector(name)

                count += 1

                Dim sectorLoc As New PointF(sector("map.x"), sector("map.y"))

                Dim drawFullView As Boolean = False

                ' Reset on every pass so flags from an earlier paint do not survive for
                ' sectors that have since moved or shrunk.
                sector("map.fullview") = False
                sector("map.visible") = False

                rect = CType(sector("map.rectPaint"), Rectangle)

                sector("map.viewname") = True
                ' Rectangle is a structure, so panning shifts only this local copy and the
                ' stored map.rectPaint keeps its unpanned position.
                rect.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)

                'check if any sector will be rendered in big variant and if yes mark all other sectors for big variant
                Dim sectorDisplayRatioVisibleX = rect.Width / g.VisibleClipBounds.Width
                ' Either axis is enough. A 800 px wide sector in a 1000 px clip gives 0.8 and
                ' switches to full view even if its height ratio is small.
                Dim sectorDisplayRatioY As Single = rect.Height / g.VisibleClipBounds.Height
                'if the sector is too big stop repainting others
                If sectorDisplayRatioVisibleX >= sectorViewValue Or sectorDisplayRatioY >= sectorViewValue Then
                    repaint = False
                End If
                If sectorDisplayRatioVisibleX >= sectorViewValue Or sectorDisplayRatioY >= sectorViewValue Then
                    drawFullView = True
                End If

                pageSector.AddSvgImage("map_object", rect, 0, sectorColor, True, Nothing)

                'hack to avoid drawing images over other paths
                If drawFullView Then
                    ' Insets the second image by 2 px on each side, so a 100x80 rect at
                    ' (10,10) becomes 96x76 at (12,12) and sits inside the first outline.
                    rect.X += 2
                    rect.Y += 2
                    rect.Width -= 4
                    rect.Height -= 4
                    sector("map.fullview") = True
                    mapSectorViewMode = True
                    repaint = False
                    pageSector.AddSvgImage("map_object", rect, 0, Color.Black, False, Nothing)
                End If

                ' Collection keys must be unique, so a second sector with the same name makes
                ' Add throw and ends this paint.
                mRenderBuffer.Add(pageSector, name)

                ' This test uses the panned rect, and the inset rect for full-view sectors, so
                ' visibility and hover areas follow the current pan.
                If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                    sector("map.visible") = True

                    If mUpdateExcalamations Then
                        trackeditem = New ui_draw.uiTRACKED_ITEM
                        SetStateTooltipCallback(trackeditem, sector, sector("name"))
                        ' Scales the SVG's polygon from its own size to the drawn rect. An SVG
                        ' 100 wide drawn 50 wide gives an X scale of 0.5.
                        trackeditem.Polygon = ScalePolygon(svgElement.TrackedPolygon, rect.Location, rect.Width / svgElement.Width, rect.Height / svgElement.Height)
                        trackeditem.TrackRect = rect
                        mTrackedItems.Add(trackeditem, Nothing, , mTrackedItems.Count)
                    End If
                End If
            Next
        Next
        clusterLoopCount.Stop()

        'Render all sector highways
        '*************************
        If DrawSectorNames AndAlso mSettingsHighways Then

            count = 0
            clusterLoopCount.Reset()
            clusterLoopCount.Start()

            Dim entryNode As xml_node, exitNode As xml_node, sourceSectorNode As xml_node, destinationSectorNode As xml_node, originSector As xml_node, targetSector As xml_node
            Dim factor As Single
            Dim offset As Single, x As Single, y As Single
            Dim changed As Boolean = False

            For Each cluster As xml_node In galaxy("connections.clusters").Nodes

                If cluster("connections.sechighways") IsNot Nothing And Not mSettingsAnalize Then

                    For Each highway As xml_node In cluster("connections.sechighways").Nodes

                        If highway("entrypoint.destination") Is Nothing Or highway("exitpoint.destination") Is Nothing Then Continue For 'bad exit path

                        entryNode = highway("entrypoint")
                        exitNode = highway("exitpoint")

                        sourceSectorNode = CType(entryNode("destination")("parent"), xml_node)
                        destinationSectorNode = CType(exitNode("destination")("parent"), xml_node)

                        If sourceSectorNode Is Nothing Or destinationSectorNode Is Nothing Then Continue For

                        count += 1

                        'we samples origin sector need to be compared for changes, but targetsector so the same function works.

                        'this is sloppy, does not swap the path over.
                        For runs = 1 To 2
                            If runs = 1 Then
                                originSector = entryNode
                                targetSector = sourceSectorNode
                            Else
                                originSector = exitNode
                                targetSector = destinationSectorNode
                            End If
                            'we obtain the global position of this entrynode by calculating 
                            If mMapMoved Or originSector("map.sectorScale") Is Nothing Or Not originSector("map.sectorScale") = targetSector("map.scale") Then
                                factor = 1 / GetSectorFullViewScale(targetSector)
                                Dim tempAnchor As xml_node = originSector("destination")
                                ' Dividing by the full-view scale maps game units onto the
                                ' map. With scale 2, an x offset of 100 adds 50.
                                x = targetSector("map.drawOffsetX") + (tempAnchor("offset.position.x") * factor)
                                ' Z is subtracted because screen Y grows downward, so larger
                                ' game Z moves the point up.
                                y = targetSector("map.drawOffsetY") - (tempAnchor("offset.position.z") * factor)

                                If originSector("map") Is Nothing Then originSector.Nodes.Add(New xml_node("map"))
                                originSector("map.x") = x
                                originSector("map.y") = y
                                originSector("map.sectorScale") = targetSector("map.scale")
                                changed = True
                            End If
                        Next

                        If changed Then
                            If highway("map") Is Nothing Then highway.Nodes.Add(New xml_node("map"))
                            ' Game distance is computed once and cached on the highway node.
                            If highway("map.galaxyVectorLength") Is Nothing Then
                                highway("map.galaxyVectorLength") = Math.Sqrt((((sourceSectorNode("offset.position.x") - destinationSectorNode("offset.position.x")) ^ 2) + ((sourceSectorNode("offset.position.z") - destinationSectorNode("offset.position.z")) ^ 2)))
                            End If
                            Dim scale As Single
                            scale = CSng(highway("map.galaxyVectorLength"))
                            ' Ratio of map distance to game distance. 50 px over 1000 units
                            ' gives 0.05. A galaxy length of 0 yields Infinity or NaN.
                            offset = CSng(Math.Sqrt(((sourceSectorNode("map.x") - destinationSectorNode("map.x")) ^ 2) + ((sourceSectorNode("map.y") - destinationSectorNode("map.y")) ^ 2))) / scale
                            highway("map.scaleFactor") = offset
                        End If

                    Next
                End If

            Next
            clusterLoopCount.Stop()

        End If

        ' False once any sector reached the full-view threshold.
        Return repaint

    End Function
End Class
