' Draws the galaxy map in two stages. Paint_Galaxy lays out clusters and their sectors as nested
' rectangles derived from mapScale and each cluster's offset, caches the positions under a "map"
' child node, and fills mRenderBuffer with keyed layers: system borders, sectors, text, and
' highways built on a background task. Rendering then replays mRenderBuffer onto an off-screen
' buffer, applies the current drag offset, and copies the result to the container in one step.
' Cached positions are recomputed only when a node lacks its "map" node or mMapMoved is set.
Imports X4Builder.module_core
Imports X4Builder.module_map
Imports X4Builder.module_path
Imports X4Builder.module_svg
Imports X4Builder.ui_draw
Imports System.Drawing.Drawing2D

Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' Composites the entries of mRenderBuffer in list order, so earlier layers end up beneath
    ''' later ones. The mMapDrawing flag makes a call that arrives while a paint is running return
    ''' at once instead of drawing twice.
    ''' </summary>
    Private Sub Rendering()
        If Container Is Nothing Then Exit Sub
        If mMapDrawing Then Exit Sub
        mMapDrawing = True


        Dim ds As New Stopwatch
        ds.Start()


        ' The buffer uses the control's full height rather than the client height.
        Dim container_rectangle = Container.ClientRectangle
        container_rectangle.Height = Container.Height

        Dim g As Graphics
        Dim buf As BufferedGraphics
        Dim targetG As Graphics = Nothing
        ' If the target surface or buffer cannot be created, the flag is cleared so the next call
        ' can try again; otherwise every later Rendering call would exit at the guard.
        Try
            targetG = Container.CreateGraphics()
            buf = BufferedGraphicsManager.Current.Allocate(targetG, container_rectangle)
            g = buf.Graphics
        Catch ex As Exception
            If targetG IsNot Nothing Then targetG.Dispose()
            mMapDrawing = False
            Exit Sub
        End Try

        g.CompositingQuality = CompositingQuality.HighQuality
        g.SmoothingMode = SmoothingMode.AntiAlias

        g.Clear(mBackColor)

        ' Items that belong to the tracked object are collected here instead of being painted,
        ' then drawn after the main loop so they sit on top of everything else.
        Dim cTrackedSectorObject As New Collection

        For Each r In mRenderBuffer
            If TypeOf r Is Bitmap Then
                Dim rr As Bitmap = r
                ' Bitmaps tagged "non-movable" stay fixed at the top-left corner; every other
                ' bitmap follows the drag offset, so a pan is redrawn without rebuilding the
                ' bitmap.
                If rr.Tag = "non-movable" Then
                    g.DrawImage(rr, 0, 0)
                Else
                    g.DrawImage(rr, mMouseMoveOffsetX, mMouseMoveOffsetY)
                End If
            ElseIf TypeOf r Is RenderSvg Then
                Dim rr As RenderSvg = r
                rr.Paint(g, Nothing, Nothing)
            ElseIf TypeOf r Is RenderSector Then
                Dim rr As RenderSector = r
                rr.Paint(g)
            ElseIf TypeOf r Is RenderSectorObject Then
                Dim rr As RenderSectorObject = r
                ' A sector object is deferred only when it has highlight objects and its id
                ' matches mTrackedSectorObject; a path needs only a non-null ObjectId that
                ' matches.
                If rr.HaveHighlightObjects And rr.ObjectId = mTrackedSectorObject Then
                    cTrackedSectorObject.Add(rr)
                Else
                    rr.Paint(g)
                End If
            ElseIf TypeOf r Is RenderString Then
                Dim rr As RenderString = r
                rr.Paint(g)
            ElseIf TypeOf r Is RenderStrings Then
                Dim rr As RenderStrings = r
                rr.Paint(g)
            ElseIf TypeOf r Is RenderPath Then
                Dim rr As RenderPath = r
                If rr.ObjectId IsNot Nothing AndAlso rr.ObjectId = mTrackedSectorObject Then
                    cTrackedSectorObject.Add(rr)
                Else
                    rr.Paint(g)
                End If
            ElseIf TypeOf r Is RenderPaths Then
                Dim rr As RenderPaths = r
                rr.Paint(g)
            End If
        Next

        For Each r In cTrackedSectorObject
            r.Paint(g)
        Next

        ' Render copies the composed frame to the screen in one operation, and the Graphics,
        ' buffer and target surface are released afterwards.
        buf.Render(targetG)


        g.Dispose()
        buf.Dispose()
        targetG.Dispose()

        mMapDrawing = False

        ds.Stop()
        Dim vx = ds.ElapsedMilliseconds

    End Sub

    ''' <summary>
    ''' Rebuilds the galaxy render layers: cluster borders first, then sectors, then per-sector
    ''' details, signs and names, and finally the highway layer computed in parallel. dx and dy are
    ''' the screen position of the galaxy origin, and cluster offsets are added to them.
    ''' </summary>
    Private Sub Paint_Galaxy(g As Graphics, dx As Integer, ByRef dy As Integer, galaxy As xml_node)
        Dim ds As New Stopwatch
        ds.Start()


        Dim image As svg = SVGImages("map_object")

        ' r converts game-space distance to pixels, and s is a fixed 340000-unit span at that
        ' scale, so the SVG size acts as a percentage of s. Example: mapScale 3400 gives r =
        ' 1/3400 and s = 100; a 100-wide image then yields width 100, width2 = 100/1.1 ≈ 91, and
        ' width3 = 91/2.1 ≈ 43.
        Dim r As Single = (1 / mapScale)
        Dim s As Single = ((340000) * r)

        Dim width As Integer = (image.Width / 100) * s
        Dim height As Integer = (image.Height / 100) * s
        Dim width2 As Integer = width / 1.1F
        Dim height2 As Integer = height / 1.1F
        Dim width3 As Integer = width2 / 2.1
        Dim height3 As Integer = height2 / 2.1

        Dim tracked_item As uiTRACKED_ITEM = Nothing
        Dim ts As New Stopwatch

        ts.Start()

        ' Outer and middle sizes are rounded up to an even number and the sector size is rounded
        ' down, so every half-size below is a whole pixel. Continuing the example: 100 stays 100,
        ' 91 becomes 92 and 43 becomes 42, which gives half-sizes 50, 46 and 21.
        width = width + (width Mod 2)
        height = height + (height Mod 2)
        width2 = width2 + (width2 Mod 2)
        height2 = height2 + (height2 Mod 2)
        width3 = width3 - (width3 Mod 2)
        height3 = height3 - (height3 Mod 2)


        ' Reset here; the name-printing branch later tests this flag together with each sector's
        ' fullview flag.
        mapSectorViewMode = False
        Dim x0 As Single = width / 2
        Dim y0 As Single = height / 2

        Dim x02 As Single = width2 / 2
        Dim y02 As Single = height2 / 2

        Dim x03 As Single = width3 / 2
        Dim y03 As Single = height3 / 2

        Dim clusterNameSize As Single = 1.5 * s

        mRenderClusterSize = width * 2

        ' The galaxy node gets a "map" child on first use so sectorViewMode can be stored; the
        ' flag is set back to True below if any sector is in full view.
        If galaxy("map") Is Nothing Then galaxy.Nodes.Add(New xml_node("map"))
        galaxy("map.sectorViewMode") = False

        Dim cRenderLines As New RenderPaths

        For Each cs As XML_NODE In galaxy("connections.clusters").Nodes
            ' Hidden clusters, and clusters whose venturer value is 1, get no border and no sector
            ' layout.
            If cs("hidden") Then
                Continue For
            End If
            If cs("venturer") = 1 Then
                Continue For
            End If

            Dim cSectors As XML_NODE = cs("connections.sectors")

            Dim dx1 = dx
            Dim dy1 = dy

            Dim r1 As Rectangle
            ' Cluster centres are cached without the drag offset. Game z is negated because screen
            ' y grows downward, and the centre is recomputed only when there is no cache or
            ' mMapMoved is set. Example: dx 500, r 1/3400 and offset x 34000 give dx1 = 510.
            If cs("map") Is Nothing Or mMapMoved Then
                If cs("offset") IsNot Nothing Then
                    dx1 = dx1 + (cs("offset.position.x") * r)
                    dy1 = dy1 + ((-cs("offset.position.z")) * r)
                End If

                r1 = New Rectangle(dx1 - x0, dy1 - y0, width, height)

                If cs("map") Is Nothing Then cs.Nodes.Add(New XML_NODE("map"))
                cs("map.x") = dx1
                cs("map.y") = dy1
                cs("map.rectPaint") = r1
            Else
                dx1 = cs("map.x")
                dy1 = cs("map.y")
                r1 = cs("map.rectPaint")
            End If
            ' The drag offset is applied after the cache is read, so panning shifts the drawing
            ' without touching the stored cluster positions.
            dx1 = dx1 + mMouseMoveOffsetX
            dy1 = dy1 + mMouseMoveOffsetY

            r1.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)

            Dim c1 = GetClusterColor(cs)

            Paint_System_Borders(cRenderLines, galaxy, cs, r1, c1, clusterNameSize)

            ' From here r1 is the inner cluster area (width2 by height2); the single-sector case
            ' stores it unchanged as its sector rectangle.
            r1 = New Rectangle(dx1 - x02, dy1 - y02, width2, height2)

            If cSectors IsNot Nothing Then
                Select Case cSectors.Nodes.Count
                    Case 3
                        ' multi sector cluster.

                        Dim cl As New SortedList(Of Single, XML_NODE)

                        ' Sectors are ordered by ascending offset z, so the lowest-z sector takes
                        ' slot 1 at lower right, the next takes the left slot and the highest
                        ' takes upper right. SortedList.Add throws if two sectors share a z value.
                        For Each cSector As XML_NODE In cs("connections.sectors").Nodes
                            cl.Add(cSector("offset.position.z"), cSector)
                        Next

                        Dim i As Integer = 0
                        For Each entry In cl
                            i += 1
                            Dim cSector = entry.Value
                            If cSector("map") Is Nothing Or mMapMoved Then
                                Dim l_v1 As New PointF
                                Select Case i
                                    Case 1
                                        l_v1.X = 0.475
                                        l_v1.Y = 0.95
                                    Case 2
                                        l_v1.X = -0.95
                                        l_v1.Y = 0
                                    Case 3
                                        l_v1.X = 0.475
                                        l_v1.Y = -0.95
                                End Select

                                ' Named sectors in these two clusters replace the slot chosen by z
                                ' order with a fixed one.
                                If cSector("name") = "cluster_108_sector001_macro" Then
                                    l_v1.X = 0.95
                                    l_v1.Y = 0
                                ElseIf cSector("name") = "cluster_108_sector002_macro" Then
                                    l_v1.X = -0.475
                                    l_v1.Y = 0.95
                                ElseIf cSector("name") = "cluster_108_sector003_macro" Then
                                    l_v1.X = -0.475
                                    l_v1.Y = -0.95
                                End If

                                If cSector("name") = "cluster_606_sector002_macro" Then
                                    l_v1.X = -0.475
                                    l_v1.Y = 0.95
                                ElseIf cSector("name") = "cluster_606_sector003_macro" Then
                                    l_v1.X = 0.95
                                    l_v1.Y = 0
                                ElseIf cSector("name") = "cluster_606_sector001_macro" Then
                                    l_v1.X = -0.475
                                    l_v1.Y = -0.95
                                End If

                                ' Each factor moves the sector centre by up to half the gap
                                ' between the inner area and a sector. Example: width2 92, width3
                                ' 42 and X 0.95 give sx = dx1 + 50 × 0.95 / 2 = dx1 + 23.75.
                                Dim sx As Single = dx1 + (width2 - width3) * l_v1.X / 2
                                Dim sy As Single = dy1 + (height2 - height3) * l_v1.Y / 2
                                r1 = New Rectangle(sx - x03, sy - y03, width3, height3)

                                If cSector("map") Is Nothing Then cSector.Nodes.Add(New XML_NODE("map"))
                                cSector("map.x") = sx
                                cSector("map.y") = sy
                                cSector("map.rectPaint") = r1

                            End If
                        Next
                    Case 2
                        ' map.x and map.y first hold unit factors and are overwritten with pixel
                        ' centres below, so this branch reruns when either sector lacks a cache or
                        ' mMapMoved is set.
                        Dim cSector1 As XML_NODE = cs("connections.sectors").Nodes(1)
                        Dim cSector2 As XML_NODE = cs("connections.sectors").Nodes(2)
                        If cSector1("map") Is Nothing Or cSector2("map") Is Nothing Or mMapMoved Then
                            If cSector1("map") Is Nothing Then cSector1.Nodes.Add(New XML_NODE("map"))
                            If cSector2("map") Is Nothing Then cSector2.Nodes.Add(New XML_NODE("map"))

                            cSector1("map.x") = 0.475
                            cSector1("map.y") = -0.95

                            ' Sector 2 goes right when its x offset is positive; otherwise it goes
                            ' left and sector 1 goes right. Sector 2 goes lower when its z offset
                            ' is negative; otherwise sector 1 goes lower. Example: sector 2 at x
                            ' 5, z -3 ends at (0.475, 0.95), lower right, and sector 1 at (-0.475,
                            ' -0.95), upper left.
                            If cSector2("offset.position.x") > 0 Then
                                cSector1("map.x") = -0.475
                                cSector2("map.x") = 0.475
                            Else
                                cSector2("map.x") = -0.475
                            End If

                            If cSector2("offset.position.z") < 0 Then
                                cSector2("map.y") = 0.95
                            Else
                                cSector1("map.y") = 0.95
                                cSector2("map.y") = -0.95
                            End If

                            ' These two named clusters put sector 1 on top and on the left
                            ' respectively, whatever the offsets gave.
                            If cSector2("name").tolower = "cluster_42_sector002_macro" Then
                                cSector1("map.y") = -0.95
                                cSector2("map.y") = 0.95
                            End If

                            If cSector1("name").tolower = "cluster_104_sector001_macro" Then
                                cSector1("map.x") = -0.475
                                cSector2("map.x") = 0.475
                            End If

                            Dim sx As Single = dx1 + (width2 - width3) * cSector1("map.x") / 2
                            Dim sy As Single = dy1 + (height2 - height3) * cSector1("map.y") / 2

                            r1 = New Rectangle(sx - x03, sy - y03, width3, height3)
                            cSector1("map.x") = sx
                            cSector1("map.y") = sy
                            cSector1("map.rectPaint") = r1

                            sx = dx1 + (width2 - width3) * cSector2("map.x") / 2
                            sy = dy1 + (height2 - height3) * cSector2("map.y") / 2

                            r1 = New Rectangle(sx - width3 / 2, sy - height3 / 2, width3, height3)
                            cSector2("map.x") = sx
                            cSector2("map.y") = sy
                            cSector2("map.rectPaint") = r1
                        End If

                    Case 1
                        ' A lone sector shares the cluster centre and fills the inner area.
                        Dim cSector1 As XML_NODE = cs("connections.sectors").Nodes(1)
                        If cSector1("map") Is Nothing Or mMapMoved Then
                            If cSector1("map") Is Nothing Then cSector1.Nodes.Add(New XML_NODE("map"))

                            cSector1("map.x") = dx1
                            cSector1("map.y") = dy1
                            cSector1("map.rectPaint") = r1
                        End If
                    ' Only clusters with one to three sectors are laid out; any other count
                    ' skips the cluster.
                    Case Else
                        Continue For
                End Select
            End If

        Next

        ' All cluster borders go into one RenderPaths layer, added before the sector layers so it
        ' is painted beneath them.
        mRenderBuffer.Add(cRenderLines, "system_borders_layer")


        ts.Stop()


        Paint_Sectors(g, galaxy)

        ' The buffer count is taken before the station and text layers are added, and is passed to
        ' the final Add along with the highway layer.
        Dim galaxyMapIndex = mRenderBuffer.Count
        Dim cHighways As New RenderPaths
        ' Highway paths are built on a thread-pool task into their own RenderPaths while this
        ' thread handles the sectors; nothing reads cHighways until the Wait below.
        Dim htask As New Task(Sub()
                                  Paint_Highway_Background(cHighways, galaxy)
                              End Sub)

        htask.Start()

        Dim minfo As New Stopwatch
        minfo.Start()
        ' Icons replace the normal station view when a ware is being analysed or a search is
        ' active.
        Dim showIcons As Boolean = False
        If mSettingsAnalize And mAnalizedWareId IsNot Nothing Then showIcons = True
        If mSearchEnabled Then showIcons = True
        Dim cs1 As New RenderStrings
        ' This second pass does not skip venturer clusters and reads the map.rectPaint values
        ' stored by the layout loop.
        For Each cs As XML_NODE In galaxy("connections.clusters").Nodes
            If cs("hidden") Then
                Continue For
            End If
            If cs("connections.sectors") Is Nothing Then Continue For
            For Each sector As XML_NODE In cs("connections.sectors").Nodes
                Dim mapSectorVisible As Boolean = sector("map.visible")

                If mSearchEnabled Then GetSectorSearchExclamation(sector, mSearchMask)
                Dim r1 As Rectangle = sector("map.rectPaint")

                Dim mapSectorViewName As Boolean = sector("map.viewname")
                Dim mapSectorFullView As Boolean = sector("map.fullview")
                Dim printSectorName As Boolean = True

                Dim rs1 As RenderSector = Nothing
                ' rs1 is the sector's RenderSector, found in the buffer under the sector name;
                ' signs can be attached only when it exists.
                If mRenderBuffer.Contains(sector("name")) Then rs1 = mRenderBuffer(sector("name"))


                ' A full-view sector switches the galaxy into sector view mode and gets a detailed
                ' repaint only when its rectangle lies within the current clip.
                If mapSectorFullView Then
                    galaxy("map.sectorViewMode") = True
                    If Not RectangleF.Intersect(g.VisibleClipBounds, r1).IsEmpty Then
                        If mapSectorVisible Then
                            Paint_Sector(g, dx, dy, sector)
                        End If
                    End If
                Else
                    If mapSectorVisible AndAlso Not showIcons Then
                        ' Outside full view, a sector is repainted when it is flagged for redraw,
                        ' when no station list is cached, or when the Khaak setting differs from
                        ' the one it was drawn with; otherwise its cached galaxy-view stations are
                        ' drawn again.
                        If sector("map.needGalaxyViewRedraw") Or sector("map.galaxyViewStations") Is Nothing OrElse Not sector("map.showKhaak") = mSettingsShowKhaakStation Then
                            Paint_Sector(g, dx, dy, sector)
                        Else
                            If Not mSettingsAnalize Or mAnalizedWareId Is Nothing Then
                                For Each cStation As XML_NODE In sector("map.galaxyViewStations").Nodes
                                    Paint_Station(g, cStation, r1)
                                Next
                            End If
                        End If
                    End If
                End If

                Dim stateType As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.Unused
                If mSettingsAnalize And mAnalizedWareId IsNot Nothing And Not mapSectorFullView Then
                    ' The sign is recomputed only when the analysed ware changes. A positive
                    ' amount gives BalancePlus, a negative one BalanceMinus, and zero or no ware
                    ' gives Unused. The ware id is then stored so the next pass reuses the cached
                    ' sign.
                    If Not sector("map.analizedWareId") = mAnalizedWareId Then
                        Dim ware = GetSectorAnalyzerWare(sector, mAnalizedWareId, mSettingsTradeRelation, mRelations)
                        If ware IsNot Nothing AndAlso Not ware("amount") = 0 Then
                            If ware("amount") > 0 Then
                                sector("map.sign") = uiSTYLES_STATE_ICON.BalancePlus
                            Else
                                sector("map.sign") = uiSTYLES_STATE_ICON.BalanceMinus
                            End If
                        Else
                            sector("map.sign") = uiSTYLES_STATE_ICON.Unused
                        End If
                        sector("map.analizedWareId") = mAnalizedWareId
                    End If

                    stateType = sector("map.sign")

                    ' A sign replaces the sector name, and its rectangle gets the drag offset here
                    ' because r1 is offset only further down.
                    If stateType <> uiSTYLES_STATE_ICON.Unused And rs1 IsNot Nothing Then
                        Dim rr = uiGetRectangle(r1.X, r1.Y, r1.Width, r1.Height)
                        rr.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)
                        rs1.addSign(stateType, rr, 0)

                        printSectorName = False
                    End If
                ElseIf mSearchEnabled And Not mapSectorFullView Then
                    GetSectorSearchExclamation(sector, mSearchMask)
                    ' During a search, any sector with a positive match count gets BalancePlus,
                    ' which also suppresses its name.
                    If Val(sector("map.search.count")) > 0 And rs1 IsNot Nothing Then
                        stateType = uiSTYLES_STATE_ICON.BalancePlus
                        sector("map.sign") = stateType

                        Dim rr = uiGetRectangle(r1.X, r1.Y, r1.Width, r1.Height)
                        rr.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)
                        rs1.addSign(stateType, rr, 0)

                        printSectorName = False

                    End If

                End If
                ' From here r1 includes the drag offset, matching the positions where the text
                ' layer is drawn.
                r1.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)

                If printSectorName Then
                    ' In galaxy view the name is centred in the sector and dropped if its wrapped
                    ' height exceeds the rectangle; for example, 45 px of text in a 42 px box is
                    ' skipped.
                    If Not mapSectorViewMode Or Not mapSectorFullView Then
                        Dim cri = GetSectorName(sector)
                        If g.MeasureString(cri, uiF_NORMAL, r1.Width).Height <= r1.Height Then
                            cs1.AddString(cri, r1, uiF_NORMAL, uiSF_CENTER)
                        End If
                    Else
                        ' In full view, and only when viewname is set, the name sits as a strip 4
                        ' px below the sector's top edge, centred on map.x. Only the x offset is
                        ' added because r1.Y already carries the drag offset.
                        If mapSectorFullView And mapSectorViewName Then
                            Dim cri = GetSectorName(sector)
                            Dim size = g.MeasureString(cri, uiF_NORMAL, r1.Width)
                            Dim mr = New RectangleF(sector("map.x") - size.Width / 2, r1.Y + 4, size.Width, size.Height)
                            mr.Offset(mMouseMoveOffsetX, 0)
                            cs1.AddString(cri, mr, uiF_NORMAL, uiSF_CENTER)
                        End If
                    End If
                End If
                ' The redraw flag is cleared for each visited sector, so the next galaxy paint can
                ' reuse its cached stations.
                sector("map.needGalaxyViewRedraw") = False

            Next
        Next

        ' The text layer is added only if at least one name was queued.
        If cs1.Content.Count > 0 Then
            mRenderBuffer.Add(cs1, "text_layer")
        End If
        minfo.Stop()

        ' A tracked item for exclamation tooltips is registered only while exclamations need
        ' updating and no station is being relocated.
        If mUpdateExcalamations And mRelocatedStation Is Nothing Then
            tracked_item = New ui_draw.uiTRACKED_ITEM
            SetStateTooltipCallback(tracked_item, galaxy, "galaxy_exclamations")
            mTrackedItems.Add(tracked_item, "galaxy_info", , , mTrackedItems.Count)
        End If

        ds.Stop()

        ' Wait blocks until the highway task finishes, so cHighways is complete before it is
        ' stored, and an exception thrown inside the task is rethrown here.
        htask.Wait()

        mRenderBuffer.Add(cHighways, "highways_layer", , , galaxyMapIndex)

    End Sub
End Class
