Partial Public Class page_Map
    Inherits ui_Page_Template



    ''' <summary>
    ''' Lays out every visible cluster and its sectors, builds the border, highway and text
    ''' layers in mRenderBuffer, and assigns an analysis or search sign to each sector. dy is
    ''' declared ByRef but is only read here.
    ''' </summary>
    Private Sub Paint_Galaxy(ByVal g As Graphics,
                            ByVal dx As Integer,
                            ByRef dy As Integer,
                            ByVal galaxy As xml_node)

        Dim sw As New Stopwatch
        sw.Start()


        ' Every unit placement factor is multiplied by this and halved, so sub-sectors sit at
        ' steps of ±0.475 and ±0.95.
        Const cResizeYOffset As Double = 0.95 'Sector H ratio

        ' The SVG's dimensions, scaled by map_scale, set the size of a cluster cell.
        Dim map_img As svg = SVGImages("map_object")
        Dim rect As Rectangle
        Dim map_ratio As Single = 1 / mapScale
        Dim map_scale As Single = 340000 * map_ratio
        ' Example: if mw comes out as 220, then sw_max = 200 and cw_max = 200 / 2.1 = 95.24,
        ' stored as 95 and trimmed to 94 by the even rounding below.
        Dim mw As Integer = map_img.Width / 100 * map_scale
        Dim mh As Integer = map_img.Height / 100 * map_scale
        Dim sw_max As Integer = mw / 1.1F
        Dim sh_max As Integer = mh / 1.1F
        Dim cw_max As Integer = sw_max / 2.1
        Dim ch_max As Integer = sh_max / 2.1

        Dim si As ui_draw.uiTRACKED_ITEM = Nothing
        Dim rx As Integer
        Dim ry As Integer
        Dim sectors As xml_node

        Dim sw_dbg_1 As New Stopwatch
        sw_dbg_1.Start()

        ' Whole cluster and sector sizes are rounded up to an even value and sub-sector sizes
        ' rounded down, so the halves used as centre offsets are whole numbers.
        mw += mw Mod 2
        mh += mh Mod 2
        sw_max += sw_max Mod 2
        sh_max += sh_max Mod 2
        cw_max -= (cw_max Mod 2)
        ch_max -= (ch_max Mod 2)

        mapSectorViewMode = False
        Dim xo As Single = mw / 2
        Dim yo As Single = mh / 2
        Dim xos As Single = sw_max / 2
        Dim yos As Single = sh_max / 2
        Dim xoc As Single = cw_max / 2
        Dim yoc As Single = ch_max / 2
        ' Scale-dependent pen width handed to Paint_System_Borders and Paint_Highways.
        Dim dpd As Single = 1.5 * map_scale

        mRenderClusterSize = mw * 2
        ' The galaxy "map" node must exist before "map.sectorViewMode" is written. A sector in
        ' full view sets that flag back to True further down.
        If galaxy("map") Is Nothing Then galaxy.Nodes.Add(New xml_node("map"))
        galaxy("map.sectorViewMode") = False

        Dim path_layer As New RenderPaths


        ' First pass: computes and caches screen positions for clusters and their sectors, and
        ' adds cluster borders to path_layer.
        For Each cluster As xml_node In galaxy("connections.clusters").Nodes    ' рисование кластеров
            ' Clusters marked hidden or venturer get no border and no sector layout in this
            ' pass.
            If cluster("hidden") Then Continue For
            If cluster("venturer") = 1 Then Continue For

            sectors = cluster("connections.sectors")
            rx = dx
            ry = dy


            ' "Or" evaluates both sides; either a missing cache or a moved map forces
            ' recomputation from the world offset.
            If cluster("map") Is Nothing Or mMapMoved Then
                If cluster("offset") IsNot Nothing Then
                    rx += cluster("offset.position.x") * map_ratio
                    ' World z is negated because screen y grows downward, so a larger z places
                    ' the cluster higher on the map.
                    ry += -cluster("offset.position.z") * map_ratio
                End If


                ' Border rectangle of mw by mh centred on the cluster point, cached without
                ' any pan offset.
                rect = New Rectangle(rx - xo, ry - yo, mw, mh)


                If cluster("map") Is Nothing Then cluster.Nodes.Add(New xml_node("map"))
                cluster("map.x") = rx
                cluster("map.y") = ry
                cluster("map.rectPaint") = rect
            Else
                rx = cluster("map.x")
                ry = cluster("map.y")
                rect = CType(cluster("map.rectPaint"), Rectangle)
            End If

            ' The pan offset is applied only to these working copies. Sector positions
            ' computed below from rx and ry therefore include it.
            rx += mMouseMoveOffsetX
            ry += mMouseMoveOffsetY

            rect.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)

            Dim cc As Color = GetClusterColor(cluster)
            Paint_System_Borders(path_layer, galaxy, cluster, rect, cc, dpd)

            ' Default sector rectangle, sw_max by sh_max around the cluster centre, used as-is
            ' by a single-sector cluster.
            rect = New Rectangle(rx - xos, ry - yos, sw_max, sh_max)

            If sectors IsNot Nothing Then
                Select Case sectors.Nodes.Count

                    Case 3  'станции будут обведены замкнутой рамкой, окружающей всех трёх участников
                        ' SortedList orders the three sectors by world z ascending. Add throws
                        ' on a duplicate key, so the three sectors must have distinct z
                        ' offsets.
                        Dim xml_legacy As New SortedList(Of Single, xml_node)
                        For Each s As xml_node In cluster("connections.sectors").Nodes
                            xml_legacy.Add(s("offset.position.z"), s)
                        Next

                        Dim sector_num As Integer = 0
                        For Each xml_item As KeyValuePair(Of Single, xml_node) In xml_legacy
                            sector_num += 1
                            Dim xml_z = xml_item.Value
                            If xml_z("map") Is Nothing Or mMapMoved Then
                                Dim p As PointF = New PointF()
                                ' The lowest z goes to the lower right (0.475, 0.95), the next
                                ' to the middle left (-0.95, 0) and the highest to the upper
                                ' right (0.475, -0.95).
                                Select Case sector_num
                                    Case 1
                                        p.X = 1 * cResizeYOffset / 2
                                        p.Y = 2 * cResizeYOffset / 2
                                    Case 2
                                        p.X = -2 * cResizeYOffset / 2
                                        p.Y = +0 * cResizeYOffset / 2
                                    Case 3
                                        p.X = 1 * cResizeYOffset / 2
                                        p.Y = -2 * cResizeYOffset / 2
                                End Select

                                ' These named sectors ignore the z-order placement above and
                                ' take fixed slots, replacing whatever slot their rank gave
                                ' them.
                                If xml_z("name") = "cluster_108_sector001_macro" Then
                                    p.X = 2 * cResizeYOffset / 2
                                    p.Y = 0
                                ElseIf xml_z("name") = "cluster_108_sector002_macro" Then
                                    p.X = -1 * cResizeYOffset / 2
                                    p.Y = 2 * cResizeYOffset / 2
                                ElseIf (xml_z("name") = "cluster_108_sector003_macro") Then
                                    p.X = -1 * cResizeYOffset / 2
                                    p.Y = -2 * cResizeYOffset / 2
                                End If

                                'cluster_606_sector001,cluster_606_sector002,cluster_606_sector003)
                                If xml_z("name") = "cluster_606_sector002_macro" Then
                                    p.X = -1 * cResizeYOffset / 2
                                    p.Y = 2 * cResizeYOffset / 2
                                ElseIf (xml_z("name") = "cluster_606_sector003_macro") Then
                                    p.X = 2 * cResizeYOffset / 2
                                    p.Y = 0
                                ElseIf (xml_z("name") = "cluster_606_sector001_macro") Then
                                    p.X = -1 * cResizeYOffset / 2
                                    p.Y = -2 * cResizeYOffset / 2
                                End If


                                ' Factors are scaled by half the gap between cluster and
                                ' sub-sector sizes. With sw_max 200, cw_max 94 and p.X 0.475:
                                ' 106 × 0.475 / 2 ≈ 25.2 pixels right of the cluster centre.
                                Dim xp As Single = rx + (sw_max - cw_max) * p.X / 2
                                Dim yp As Single = ry + (sh_max - ch_max) * p.Y / 2

                                rect = New Rectangle(xp - xoc, yp - yoc, cw_max, ch_max)

                                If xml_z("map") Is Nothing Then xml_z.Nodes.Add(New xml_node("map"))
                                xml_z("map.x") = xp
                                xml_z("map.y") = yp
                                xml_z("map.rectPaint") = rect
                            End If
                        Next
                    Case 2  'будут обведены рамочками два сектора со станциями

                        ' Nodes are indexed from 1 here, so these are the first and second of
                        ' exactly two sectors.
                        Dim id As xml_node = cluster("connections.sectors").Nodes(1)
                        Dim ik As xml_node = cluster("connections.sectors").Nodes(2)

                        ' Layout reruns if either sector lacks its cache, so the two positions
                        ' are always computed together.
                        If id("map") Is Nothing Or ik("map") Is Nothing Or mMapMoved Then

                            If id("map") Is Nothing Then id.Nodes.Add(New xml_node("map"))
                            If ik("map") Is Nothing Then ik.Nodes.Add(New xml_node("map"))

                            ' "map.x" and "map.y" briefly hold unit factors and are replaced
                            ' by pixel coordinates below. The defaults put id at the upper
                            ' right.
                            id("map.x") = 1 * cResizeYOffset / 2
                            id("map.y") = -2 * cResizeYOffset / 2

                            ' If ik lies at positive world x, id moves left and ik right.
                            ' Otherwise ik goes left and id keeps the right slot.
                            If ik("offset.position.x") > 0 Then
                                id("map.x") = -1.0 * cResizeYOffset / 2
                                ik("map.x") = 1 * cResizeYOffset / 2
                            Else
                                ik("map.x") = -1 * cResizeYOffset / 2
                            End If

                            ' A negative world z for ik puts it low (0.95) and leaves id high.
                            ' Otherwise the two swap vertically.
                            If ik("offset.position.z") < 0 Then
                                ik("map.y") = 2 * cResizeYOffset / 2
                            Else
                                id("map.y") = 2 * cResizeYOffset / 2
                                ik("map.y") = -2 * cResizeYOffset / 2
                            End If
                            ' Named overrides applied after the offset rules. Names are
                            ' lower-cased before comparison here, unlike the three-sector
                            ' overrides above.
                            If ik("name").tolower = "cluster_42_sector002_macro" Then
                                id("map.y") = -2 * cResizeYOffset / 2
                                ik("map.y") = 2 * cResizeYOffset / 2
                            End If
                            If id("name").tolower = "cluster_104_sector001_macro" Then
                                id("map.x") = -1.0 * cResizeYOffset / 2
                                ik("map.x") = 1 * cResizeYOffset / 2
                            End If

                            ' Same conversion as the three-sector case: centre plus factor
                            ' times half the size gap, then a cw_max by ch_max box around that
                            ' point.
                            Dim cx As Single = rx + ((sw_max - cw_max) * id("map.x")) / 2
                            Dim cy As Single = ry + ((sh_max - ch_max) * id("map.y")) / 2


                            rect = New Rectangle(cx - xoc, cy - yoc, cw_max, ch_max)

                            id("map.x") = cx
                            id("map.y") = cy
                            id("map.rectPaint") = rect


                            cx = rx + ((sw_max - cw_max) * ik("map.x")) / 2
                            cy = ry + ((sh_max - ch_max) * ik("map.y")) / 2

                            rect = New Rectangle(cx - cw_max / 2, cy - ch_max / 2, cw_max, ch_max)

                            ik("map.x") = cx
                            ik("map.y") = cy
                            ik("map.rectPaint") = rect



                        End If
                    Case 1 'будут обведены рамочек один сектор, в котором и находятся все станции
                        ' A lone sector takes the cluster centre and the full sw_max by sh_max
                        ' rectangle built before the Select.
                        Dim fd As xml_node = cluster("connections.sectors").Nodes(1)
                        If fd("map") Is Nothing Or mMapMoved Then
                            If fd("map") Is Nothing Then fd.Nodes.Add(New xml_node("map"))
                            fd("map.x") = rx
                            fd("map.y") = ry
                            fd("map.rectPaint") = rect

                        End If
                    ' A cluster with zero or more than three sectors is skipped and gets no
                    ' cached sector layout.
                    Case Else
                        Continue For
                End Select
            End If



        Next


        ' Borders are added before Paint_Sectors, so sector content added afterwards follows
        ' them in the buffer.
        mRenderBuffer.Add(path_layer, "system_borders_layer")


        sw_dbg_1.Stop()

        Paint_Sectors(g, galaxy)

        ' Buffer size after Paint_Sectors; the highway layer is later inserted right after
        ' this position, ahead of the text layer.
        Dim rc As Integer = mRenderBuffer.Count

        Dim path_layerHighway As New RenderPaths

        Dim sw_dbg As New Stopwatch
        sw_dbg.Start()

        Dim analizeWares As Boolean = False
        ' Galaxy-wide offer extremes are refreshed only in offer mode with a ware selected.
        If mSettingsAnalize And mAnalizedWareId IsNot Nothing Then
            analizeWares = True
            If mSettingsAnalyzeOffers Then
                GetGalaxyAnalizeExclamations(galaxy, mAnalizedWareId, mSettingsTradeRelation, mRelations, mSettingsAnalyzeOffers)
                Dim analizedOffers As xml_node = galaxy("analyzer.offers")
                ' If the galaxy has no entry for the ware, min_sell_price and max_buy_price
                ' are left unchanged.
                If analizedOffers.Nodes.Contains(mAnalizedWareId) Then
                    analizedOffers = analizedOffers.Nodes(mAnalizedWareId)
                    If analizedOffers("min_sell_price") IsNot Nothing Then
                        min_sell_price = CInt(analizedOffers("min_sell_price"))
                    End If
                    If analizedOffers("max_buy_price") IsNot Nothing Then
                        max_buy_price = CInt(analizedOffers("max_buy_price"))
                    End If
                End If
            End If
        End If

        ' Search also counts as analysis, so cached station repainting in galaxy view is
        ' skipped while searching.
        If mSearchEnabled Then analizeWares = True


        Dim rs As New RenderStrings
        ' Second pass: paints sector contents, computes signs and collects name labels into
        ' rs.
        For Each cluster As xml_node In galaxy("connections.clusters").Nodes
            If cluster("hidden") Then Continue For
            If cluster("connections.sectors") Is Nothing Then Continue For
            For Each sector As xml_node In cluster("connections.sectors").Nodes


                Dim vis As Boolean = sector("map.visible")
                If mSearchEnabled Then GetSectorSearchExclamation(sector, mSearchMask)

                Dim rectp As Rectangle = CType(sector("map.rectPaint"), Rectangle)
                Dim sectorViewName As Boolean = sector("map.viewname")
                Dim sectorFullView As Boolean = sector("map.fullview")
                Dim info As Boolean = True
                Dim rs_sector As RenderSector = Nothing
                ' rs_sector stays Nothing when the buffer has no entry for this sector name,
                ' and then no sign can be drawn for it.
                If mRenderBuffer.Contains(sector("name")) Then rs_sector = mRenderBuffer(sector("name"))


                ' A sector in full view switches the galaxy into sector view mode and is
                ' painted only when visible and when its unpanned rectangle meets the clip
                ' bounds.
                If sectorFullView = True Then
                    galaxy("map.sectorViewMode") = True
                    If Not System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, rectp).IsEmpty = True Then
                        If vis = True Then Paint_Sector(g, dx, dy, sector)
                    End If
                Else
                    If vis = True And analizeWares = False Then
                        ' A full repaint happens when a redraw is flagged, no station list is
                        ' cached, or the Khaak setting differs from the one cached on the
                        ' sector. Otherwise the cached stations are redrawn one by one.
                        If (sector("map.needGalaxyViewRedraw") Or sector("map.galaxyViewStations") Is Nothing) _
                            OrElse Not sector("map.showKhaak") = mSettingsShowKhaakStation Then

                            Paint_Sector(g, dx, dy, sector)

                        ElseIf mSettingsAnalize = False Or mAnalizedWareId Is Nothing Then
                            For Each station As xml_node In sector("map.galaxyViewStations").Nodes
                                Paint_Station(g, station, rectp)
                            Next

                        End If
                    End If

                End If

                Dim isi As ui_draw.uiSTYLES_STATE_ICON = ui_draw.uiSTYLES_STATE_ICON.Unused

                If mSettingsAnalize And mAnalizedWareId IsNot Nothing And sectorFullView = False Then
                    ' Signs are cached on the sector and recomputed only when the ware or
                    ' either offer setting differs from the values stored at the last
                    ' computation.
                    If (sector("map.analizedWareId") <> mAnalizedWareId) _
                        Or (sector("map.analizedOffers") <> mSettingsAnalyzeOffers) _
                    Or (sector("map.analizedOffersBest") <> mSettingsAnalyzeOffersBest) Then
                        Dim wx As xml_node
                        wx = GetSectorAnalyzerWare(sector, mAnalizedWareId, mSettingsTradeRelation, mRelations)
                        If mSettingsAnalyzeOffers = True Then
                            wx = sector("analyzer.offers")
                            If wx.Nodes.Contains(mAnalizedWareId) Then
                                wx = wx.Nodes(mAnalizedWareId)
                            End If
                        End If
                        ' v starts as the ware amount. In offer mode it becomes the sign of
                        ' sell minus buy, e.g. sell 5 and buy 8 give -1, and stays the amount
                        ' when sell equals buy.
                        Dim v As Integer = 0
                        Dim fmin As Boolean = False
                        If wx IsNot Nothing Then
                            v = wx("amount")


                            If mSettingsAnalyzeOffers = True Then
                                Dim s As Integer = wx("sell") - wx("buy")
                                If s < 0 Then v = -1
                                If s > 0 Then v = 1

                                ' fmin (gray icon) holds unless this sector matches the
                                ' galaxy's minimum sell price or maximum buy price.
                                fmin = True
                                If wx("min_sell_price") IsNot Nothing Then
                                    If wx("min_sell_price") = min_sell_price Then fmin = False
                                End If
                                If wx("max_buy_price") IsNot Nothing Then
                                    If wx("max_buy_price") = max_buy_price Then fmin = False
                                End If

                            End If


                            If (wx IsNot Nothing) AndAlso (v <> 0) Then
                                If mSettingsAnalyzeOffers Then
                                    If v > 0 Then
                                        sector("map.sign") = ui_draw.uiSTYLES_STATE_ICON.OfferPlus
                                        If fmin Then sector("map.sign") = ui_draw.uiSTYLES_STATE_ICON.OfferPlusGray
                                    Else
                                        sector("map.sign") = ui_draw.uiSTYLES_STATE_ICON.OfferMinus
                                        If fmin Then sector("map.sign") = ui_draw.uiSTYLES_STATE_ICON.OfferMinusGray
                                    End If
                                    ' With the best-offers option, sectors that do not hold a
                                    ' best price get no icon at all.
                                    If fmin = True And mSettingsAnalyzeOffersBest = True Then
                                        sector("map.sign") = ui_draw.uiSTYLES_STATE_ICON.NONE
                                    End If
                                Else
                                    If v > 0 Then
                                        sector("map.sign") = ui_draw.uiSTYLES_STATE_ICON.BalancePlus
                                        If fmin Then sector("map.sign") = ui_draw.uiSTYLES_STATE_ICON.BalancePlusGray
                                    Else
                                        sector("map.sign") = ui_draw.uiSTYLES_STATE_ICON.BalanceMinus
                                        If fmin Then sector("map.sign") = ui_draw.uiSTYLES_STATE_ICON.BalanceMinusGray
                                    End If
                                End If

                            Else
                                ' A zero value yields Unused, which suppresses the sign and
                                ' keeps the name label.
                                sector("map.sign") = ui_draw.uiSTYLES_STATE_ICON.Unused
                            End If
                            sector("map.analizedWareId") = mAnalizedWareId
                        Else
                            sector("map.sign") = ui_draw.uiSTYLES_STATE_ICON.Unused
                            sector("map.analizedWareId") = mAnalizedWareId
                        End If

                        sector("map.analizedOffers") = mSettingsAnalyzeOffers
                        sector("map.analizedOffersBest") = mSettingsAnalyzeOffersBest
                    End If
                    ' The cached sign is drawn into the sector's renderer, shifted by the pan
                    ' offset, and the name label is then omitted.
                    isi = CType(sector("map.sign"), ui_draw.uiSTYLES_STATE_ICON)
                    If (isi <> ui_draw.uiSTYLES_STATE_ICON.Unused) And rs_sector IsNot Nothing Then
                        Dim trc As Rectangle = ui_draw.uiGetRectangle(rectp.X, rectp.Y, rectp.Width, rectp.Height)
                        trc.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)
                        rs_sector.addSign(isi, trc, 0)
                        info = False
                    End If
                ElseIf mSearchEnabled And sectorFullView = False Then
                    ' Searching takes effect only when no ware analysis applies. Any positive
                    ' match count shows the plus icon.
                    GetSectorSearchExclamation(sector, mSearchMask)
                    If Val(sector("map.search.count")) > 0 And rs_sector IsNot Nothing Then
                        isi = ui_draw.uiSTYLES_STATE_ICON.BalancePlus
                        sector("map.sign") = isi
                        Dim trc As Rectangle = ui_draw.uiGetRectangle(rectp.X, rectp.Y, rectp.Width, rectp.Height)
                        trc.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)
                        rs_sector.addSign(isi, trc, 0)
                        info = False
                    End If

                End If

                ' Labels use the panned rectangle; sign rectangles were offset separately
                ' above.
                rectp.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)

                If info = True Then
                    If mapSectorViewMode = False Or sectorFullView = False Then
                        Dim txt As String = GetSectorName(sector)
                        Dim hh As SizeF = g.MeasureString(txt, ui_draw.uiF_NORMAL, rectp.Width)
                        ' The name is measured wrapped to the sector width and dropped when it
                        ' would be taller than the sector box.
                        If Not hh.Height > rectp.Height Then
                            rs.AddString(txt, rectp, ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER)
                        End If

                    ElseIf sectorFullView And sectorViewName Then
                        Dim txt As String = GetSectorName(sector)
                        Dim hh As SizeF = g.MeasureString(txt, ui_draw.uiF_NORMAL, rectp.Width)

                        ' In full view the label is centred on the sector's cached x and
                        ' placed 4 pixels below the panned top edge. Only x needs the pan
                        ' offset here, because rectp.Y already includes it.
                        Dim rect_text As RectangleF = New RectangleF(sector("map.x") - (hh.Width / 2), rectp.Y + 4, hh.Width, hh.Height)
                        rect_text.Offset(mMouseMoveOffsetX, 0)
                        rs.AddString(txt, rect_text, ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER)
                    End If
                End If


                ' Clearing the flag lets later paints reuse the cached station list instead of
                ' calling Paint_Sector.
                sector("map.needGalaxyViewRedraw") = False
            Next
        Next

        ' The text layer is appended last, so labels end up after both path layers in the
        ' buffer.
        If rs.Content.Count > 0 Then mRenderBuffer.Add(rs, "text_layer")

        sw_dbg.Stop()


        ' The tooltip item is registered only when exclamation updates are requested and no
        ' station is being relocated.
        If mUpdateExcalamations And mRelocatedStation Is Nothing Then
            si = New ui_draw.uiTRACKED_ITEM

            SetStateTooltipCallback(si, galaxy, "galaxy_exclamations")
            mTrackedItems.Add(si, "galaxy_info", , mTrackedItems.Count)
        End If

        sw.Stop()


        ' Highways are computed after the sector loop above, as both walk the same cluster,
        ' sector and zone collections; their layer is inserted after position rc.
        Paint_Highways(path_layerHighway, galaxy, dpd)
        mRenderBuffer.Add(path_layerHighway, "highways_layer", , rc)

    End Sub


End Class
