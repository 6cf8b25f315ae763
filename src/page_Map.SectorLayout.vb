Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' Pan offsets in pixels, added to each sector's stored paint rectangle while drawing. Being
    ''' Shared, every page_Map instance uses the same pan.
    ''' </summary>
    Private Shared mMouseMoveOffsetX As Integer
    Private Shared mMouseMoveOffsetY As Integer
    ''' <summary>
    ''' Keyed by sector name. A Collection throws on a duplicate key, so sector names must be unique
    ''' among the items it holds.
    ''' </summary>
    Private mRenderBuffer As Collection



    ''' <summary>
    ''' Lays out each sector of every non-hidden cluster in the render buffer. It returns True only
    ''' when no sector fills enough of the view to trigger sector view.
    ''' </summary>
    Private Function Paint_Sectors(g As Graphics, galaxy As xml_node) As Boolean
        Dim img As svg = SVGImages("map_object")

        Dim mInnerRectangle As ui_draw.uiTRACKED_ITEM = Nothing


        Dim mFullView As Boolean = True
        Dim mSectorHighwayUpdate As Boolean = False
        Dim itemCount As Integer = 0
        Dim renderTimer As New Stopwatch
        renderTimer.Start()

        For Each xmlCluster As xml_node In galaxy("connections.clusters").Nodes
            If xmlCluster("hidden") Then Continue For

            If xmlCluster("connections.sectors") Is Nothing Then Continue For
            For Each xmlSector As xml_node In xmlCluster("connections.sectors").Nodes
                Dim sectorName As String = xmlSector("name")
                Dim sectorColor As Color = Me.GetFactionColor(xmlSector("owner"))
                Dim mSectorGfx As New RenderSector(sectorName)
                itemCount += 1

                Dim sectorPoint As New PointF(xmlSector("map.x"), xmlSector("map.y"))
                Dim setFullView As Boolean = False


                ' These flags are cleared on every paint, so a sector that left the view or zoomed
                ' out does not keep last frame's state.
                xmlSector("map.fullview") = False
                xmlSector("map.visible") = False
                Dim rect As Rectangle = xmlSector("map.rectPaint")
                xmlSector("map.viewname") = True
                ' Rectangle is a structure, so panning this local copy leaves the stored
                ' map.rectPaint unchanged.
                rect.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)
                ' Example: a 900 px wide rect in a 1000 px clip gives 0.9, which reaches 0.8 and
                ' selects sector view. A 700x500 rect in a 1000x800 clip gives 0.7 and 0.625, so
                ' it stays in galaxy view.
                Dim wtest As Single = rect.Width / g.VisibleClipBounds.Width
                Dim htest As Single = rect.Height / g.VisibleClipBounds.Height
                If wtest >= sectorViewValue Or htest >= sectorViewValue Then mFullView = False
                If wtest >= sectorViewValue Or htest >= sectorViewValue Then setFullView = True

                mSectorGfx.AddSvgImage("map_object", rect, 0, sectorColor, True, Nothing)

                If setFullView = True Then
                    ' The second, black image is inset 2 px on each side (4 px in total per
                    ' dimension), leaving a 2-pixel band of the faction-colored outer image around
                    ' it. The visibility test and tooltip below use this inset rect.
                    rect.X += 2
                    rect.Y += 2
                    rect.Width -= 4
                    rect.Height -= 4
                    xmlSector("map.fullview") = True
                    ' This method only ever sets this flag to True.
                    Me.mapSectorViewMode = True
                    mFullView = False
                    mSectorGfx.AddSvgImage("map_object", rect, 0, Color.Black, False, Nothing)
                End If

                mRenderBuffer.Add(mSectorGfx, sectorName)


                ' Only sectors overlapping the visible clip are marked visible and can get a
                ' tooltip area.
                If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                    xmlSector("map.visible") = True
                    If mUpdateExcalamations = True Then

                        mInnerRectangle = New ui_draw.uiTRACKED_ITEM
                        SetStateTooltipCallback(mInnerRectangle, xmlSector, xmlSector("name"))
                        ' The SVG's tracked polygon is stretched to the sector rect. Example: a
                        ' 200 px rect over a 100 px wide image scales x by 2.
                        mInnerRectangle.Polygon = Me.ScalePolygon(img.TrackedPolygon, rect.Location, rect.Width / img.Width, rect.Height / img.Height)
                        mInnerRectangle.TrackRect = rect
                        ' The area is appended after all existing tracked items.
                        Me.mTrackedItems.Add(mInnerRectangle, After:=mTrackedItems.Count)

                    End If

                End If

            Next
        Next
        renderTimer.Stop()
        ' Gate placement only runs when both the local update flag and the highway setting are
        ' True.
        If mSectorHighwayUpdate = True And Me.mSettingsHighways = True Then
            itemCount = 0


            renderTimer.Reset()
            renderTimer.Start()

            'Setting POIns for sector Highways
            Dim xmlGate As xml_node
            Dim xmlGatePath As xml_node
            Dim xmlDestination As xml_node
            Dim gateScale As Single
            Dim gateX As Single
            Dim gateY As Single
            Dim xmlStartGate As xml_node
            Dim xmlEndGate As xml_node
            Dim xmlStartPath As xml_node
            Dim xmlEndPath As xml_node
            Dim scaleFactor As Single
            Dim mUpdatedSectors As Boolean = False

            For Each xmlCluster As xml_node In galaxy("connections.clusters").Nodes
                If (xmlCluster("connections.sechighways") IsNot Nothing) And mSettingsAnalize = False Then
                    For Each xmlPath As xml_node In xmlCluster("connections.sechighways").Nodes
                        ' A highway is skipped unless both ends have a destination and both
                        ' destinations have a parent sector.
                        If xmlPath("entrypoint.destination") Is Nothing Or xmlPath("exitpoint.destination") Is Nothing Then Continue For
                        xmlStartGate = xmlPath("entrypoint")
                        xmlEndGate = xmlPath("exitpoint")
                        xmlStartPath = xmlStartGate("destination")("parent")
                        xmlEndPath = xmlEndGate("destination")("parent")

                        If xmlStartPath Is Nothing Or xmlEndPath Is Nothing Then Continue For
                        itemCount += 1

                        'apply on the correct paths
                        xmlGate = xmlStartGate
                        xmlGatePath = xmlStartPath
                        ' A gate is repositioned when the map moved, when it has no cached scale
                        ' yet, or when its cached scale differs from the sector's current
                        ' map.scale. Storing map.scale below makes later paints skip unchanged
                        ' gates.
                        If mMapMoved Or xmlGate("map.sectorScale") Is Nothing Or Not xmlGate("map.sectorScale") = xmlGatePath("map.scale") Then
                            ' The reciprocal of the sector's full-view scale converts the gate's
                            ' local offset into map units.
                            gateScale = 1 / GetSectorFullViewScale(xmlGatePath)
                            xmlDestination = xmlGate("destination")
                            gateX = xmlGatePath("map.drawOffsetX") + xmlDestination("offset.position.x") * gateScale
                            ' z is subtracted so that a larger world z places the gate higher on
                            ' the map, since screen y grows downward.
                            gateY = xmlGatePath("map.drawOffsetY") - xmlDestination("offset.position.z") * gateScale
                            ' The map child is created before writing, so gates that were never
                            ' drawn get one.
                            If xmlGate("map") Is Nothing Then xmlGate.Nodes.Add(New xml_node("map"))
                            xmlGate("map.x") = gateX
                            xmlGate("map.y") = gateY
                            xmlGate("map.sectorScale") = xmlGatePath("map.scale")
                            mUpdatedSectors = True
                        End If

                        ' Same placement as the entry gate, applied to the exit gate and its own
                        ' sector.
                        xmlGate = xmlEndGate
                        xmlGatePath = xmlEndPath
                        If mMapMoved Or xmlGate("map.sectorScale") Is Nothing Or Not xmlGate("map.sectorScale") = xmlGatePath("map.scale") Then
                            gateScale = 1 / GetSectorFullViewScale(xmlGatePath)
                            xmlDestination = xmlGate("destination")
                            gateX = xmlGatePath("map.drawOffsetX") + xmlDestination("offset.position.x") * gateScale
                            gateY = xmlGatePath("map.drawOffsetY") - xmlDestination("offset.position.z") * gateScale
                            If xmlGate("map") Is Nothing Then xmlGate.Nodes.Add(New xml_node("map"))
                            xmlGate("map.x") = gateX
                            xmlGate("map.y") = gateY
                            xmlGate("map.sectorScale") = xmlGatePath("map.scale")
                            mUpdatedSectors = True
                        End If

                        If mUpdatedSectors = True Then
                            If xmlPath("map") Is Nothing Then xmlPath.Nodes.Add(New xml_node("map"))
                            ' Galaxy distance between the two sectors is computed once and cached.
                            ' Example: offsets (0,0) and (3000,4000) give 5000.
                            If xmlPath("map.galaxyVectorLength") Is Nothing Then
                                xmlPath("map.galaxyVectorLength") = Math.Sqrt(
                                    (xmlStartPath("offset.position.x") - xmlEndPath("offset.position.x")) ^ 2 +
                                    (xmlStartPath("offset.position.z") - xmlEndPath("offset.position.z")) ^ 2)
                            End If


                            Dim galaxyVectorLength As Single = xmlPath("map.galaxyVectorLength")
                            ' Map distance divided by galaxy distance. Example: sectors 300 by 400
                            ' map units apart give 500 / 5000 = 0.1.
                            scaleFactor = CSng(Math.Sqrt((xmlStartPath("map.x") - xmlEndPath("map.x")) ^ 2 +
                                (xmlStartPath("map.y") - xmlEndPath("map.y")) ^ 2)) / galaxyVectorLength
                            xmlPath("map.scaleFactor") = scaleFactor

                        End If


                    Next
                End If

            Next
            renderTimer.Stop()

        End If

        ' False once any sector reached the sector-view threshold.
        Return mFullView
    End Function

End Class
