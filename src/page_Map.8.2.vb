' Draws the galaxy-map layer of the map page and steers its view. Paint_Station places a station
' icon relative to its sector's centre, stores that rectangle on the station node and queues the
' icon in mRenderBuffer. When the icon is visible, it also draws it at once and registers a
' tracked tooltip area. Paint_System_Borders builds a cached hexagon of edges for a cluster and
' strokes only the sides that face no nearby cluster of the same system. SetGalaxy, Update and
' ShowSector set the shared flags mMapMoved and mUpdateExcalamations, which those paint routines
' read, before calling Painting. The tooltip helpers choose an exclamation source for a galaxy,
' sector or station from the same mode fields.
Imports System.Drawing.Drawing2D
Imports System.Math

Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' ShowSector zooms onto a sector only when it fills less than this fraction of the view's
    ''' height, or its width if the view is taller than wide, unless the caller forces a view
    ''' update.
    ''' </summary>
    Private Const sectorViewValue As Single = 0.8F

    ''' <summary>
    ''' Paints one station of the galaxy map inside the rectangle of its sector. The position and
    ''' size come from that rectangle, the node's offsetX/offsetY and the current drag offset.
    ''' </summary>
    Private Sub Paint_Station(g As Graphics, stationMapObject As xml_node, sectorRect As Rectangle)
        ' если передано хоть что то пустое - вываливаемся
        If g Is Nothing Or stationMapObject Is Nothing Then Exit Sub

        Dim stationTag As xml_node

        stationTag = stationMapObject("tag")
        ' Without a tag node there is nowhere to store the paint rectangle or the tooltip state,
        ' so the station is skipped.
        If stationTag Is Nothing Then Exit Sub

        Dim table As New List(Of String)
        table.Add("black")

        Dim svg As svg

        Dim offset As PointF
        Dim color As Color

        svg = stationMapObject("svg")
        color = CType(stationMapObject("color"), Color)

        offset = New PointF(CSng(stationMapObject("offsetX")), CSng(stationMapObject("offsetY")))

        Dim offsetX As Integer
        Dim offsetY As Integer

        ' Station coordinates are relative to the sector centre, and the icon side is the sector
        ' size divided by 3.2.
        offsetX = CInt(sectorRect.X + sectorRect.Width / 2)
        offsetY = CInt(sectorRect.Y + sectorRect.Height / 2)

        Dim widthX As Integer
        Dim widthY As Integer

        widthX = CInt(sectorRect.Width / 3.2)
        widthY = CInt(sectorRect.Height / 3.2)

        Dim stationX As Integer, stationY As Integer

        ' The node offsets are scaled by half the icon size, then the drag offset is added.
        ' Example: sector (0,0,320,320) gives centre (160,160) and an icon size of 100, so offsetX
        ' 1 with no drag puts stationX at 210.
        stationX = CInt(offsetX + (widthX * offset.X) / 2 + mMouseMoveOffsetX)
        stationY = CInt(offsetY + (widthY * offset.Y) / 2 + mMouseMoveOffsetY)

        Dim rectPaint As Rectangle

        ' Centres the icon on the station point, so in the example above rectPaint spans x from
        ' 160 to 260.
        rectPaint = New Rectangle(CInt(stationX - widthX / 2), CInt(stationY - widthY / 2), widthX, widthY)

        ' для правильной работы функции поиска подсказок
        ' проставляем отрисованным объектам область действия
        stationTag("map.rectPaint") = rectPaint
        stationTag("map.view") = "galaxy"

        Dim stationId As String

        stationId = CStr(stationTag("id"))
        ' A station without an id falls back to its name, and that string names both the render
        ' object and its key in mRenderBuffer.
        If stationId Is Nothing Then stationId = CStr(stationTag("name"))

        Dim station As New RenderSectorObject(stationId)

        ' The station is queued before the visibility test below, so the buffer holds every
        ' station while only visible ones are drawn now.
        station.AddSvgImage(svg.Id, rectPaint, 0, color, True, table.ToArray)
        mRenderBuffer.Add(station, stationId)

        ' глактическая карта — отрисовываем только станции
        ' расположенные в видимой части (ускорение при больших галактиках)
        If RectangleF.Intersect(g.VisibleClipBounds, rectPaint).IsEmpty Then Exit Sub

        ' проверяем — если объект лежит в объекде ObjectInfo тогда
        If mObjectInfo IsNot Nothing AndAlso mObjectInfo("key") = stationTag("key") Then
            ' ставим цвет выделения отрисовки
            color = Color.White
        End If

        ' The colour turns white for the selected object only after the buffer entry was made, so
        ' the highlight appears in this direct draw but not in the buffered RenderSectorObject.
        Dim info As ui_draw.uiTRACKED_ITEM

        ' вывод самого объекта на галактическую карту
        info = ui_draw.uiDRAW_SVG(True, svg, ImageLayout.Zoom, Nothing, rectPaint, Color.Transparent, color, True, table.ToArray, 0, False, Nothing)

        ' если идет обновление перерисовки и нам передали задачу обновить ощибки то
        If mUpdateExcalamations And mRelocatedStation Is Nothing AndAlso info IsNot Nothing Then
            ' проверяем нужно ли текущее обновление удалить все ошибки у объекта
            ' если передаи ошибки удаляем принудительно
            ' иначе система при выводе в подсказку в методах возвращаяющие ошибки
            ' объекта воспользуется уже сохраненными значениями и не будет обновлять их
            If mFullUpdateExclamations And stationTag("analyzer.exclamations") IsNot Nothing Then
                ' Dropping the stored exclamations makes the tooltip methods rebuild them.
                ' mFullUpdateExclamations is set only for the duration of the Painting call in
                ' Update.
                stationTag("analyzer").RemoveSubNodes({"exclamations"})
            End If
            ' привязываем к ярлыку станции расположение Tooltip
            SetStateTooltipCallback(info, stationTag, stationTag("id"))

            '  в любом случае тут обновляем полигин
            ' потому что координаты объекта могли поменяться (меняется отрисовка интерфейса)
            info.Polygon = ScalePolygon(svg.TrackedPolygon, rectPaint.Location, rectPaint.Width / svg.Width, rectPaint.Height / svg.Height)

            ' The svg's tracked polygon is mapped into rectPaint by the ratio of sizes. Example: a
            ' 50-unit-wide svg drawn 100 px wide has its x coordinates doubled, then shifted to
            ' rectPaint's corner.
            mTrackedItems.Add(info, , 1)
        End If

    End Sub

    ''' <summary>
    ''' Adds to paths the hexagon edges of a cluster that have no same-system neighbour. The six
    ''' edge segments are cached on the cluster node and rebuilt only after the map moves. The
    ''' choice of sides is cached and worked out only once per cluster node.
    ''' </summary>
    Private Sub Paint_System_Borders(paths As RenderPaths, galaxy As xml_node, cluster As xml_node, rectPaint As Rectangle, clusterColor As Color, systemBorderPenWidth As Single)
        Dim clusterPen As New Pen(clusterColor, systemBorderPenWidth)
        clusterPen.EndCap = LineCap.Round
        clusterPen.StartCap = LineCap.Round

        Dim points As New List(Of List(Of Point))
        Dim radiusX As Integer

        Dim RectStartX As Integer
        Dim rectStartY As Integer
        Dim rectCenterX As Integer
        Dim rectCenterY As Integer
        Dim vX, vZ As Integer
        Dim angleDegree As Integer
        Dim angleRADR As Single
        Dim pointX As Integer
        Dim pointY As Integer
        Dim roundX As Integer
        Dim roundY As Integer

        Dim posX As Long
        Dim posY As Long
        Dim systemCenter As Integer

        Dim systems As Collection
        Dim borderNW As Boolean
        Dim borderN As Boolean
        Dim borderNE As Boolean
        Dim borderSE As Boolean
        Dim borderS As Boolean
        Dim borderSW As Boolean

        Dim item As xml_node
        Dim otherX As Long
        Dim otherZ As Object

        ' Points are recomputed after any map move because they are screen coordinates, and also
        ' on first use when no cached list exists.
        If mMapMoved Or mMapWasMoved Or cluster("map.system_border_points") Is Nothing Then
            ' размер окружности.
            radiusX = CInt(rectPaint.Width / 2)

            ' координаты прямоугольника в котором расположена наша окрружность
            RectStartX = rectPaint.X
            ' The circle diameter equals the rectangle width and is centred vertically. Example:
            ' rect (10,20,100,140) gives radius 50, top 40 and centre (60,90).
            rectStartY = rectPaint.Top + CInt(rectPaint.Height / 2) - radiusX

            ' координаты центра окружности в которой распологаем точки.
            rectCenterX = CInt(RectStartX + radiusX)
            rectCenterY = CInt(rectStartY + radiusX)

            ' координаты первого вычисляемого угла окружности
            vX = RectStartX
            vZ = rectCenterY

            ' для отрисовки полигона будем использовть координаты
            ' книв сохраняем в переменные начала наших линий
            roundX = vX
            roundY = vZ

            ' The loop starts at the circle's leftmost point and rotates it by 60° each step,
            ' making seven segments. Segments 0 to 5 are NW, N, NE, SE, S and SW in that order,
            ' and the seventh repeats the first edge.
            For angleDegree = 1 To 7
                ' With screen y pointing down, rotating the left point (-r,0) by 60° gives
                ' (-r/2,-0.87r), which is up and to the left. That is why segment 0 is the
                ' north-west edge.
                angleRADR = CSng((angleDegree * 60) * PI / 180)

                ' сохраняем координаты точек которые расчитали
                ' эти точки будут концулм входа следующей линии
                pointX = CInt((vX - rectCenterX) * Cos(angleRADR) - (vZ - rectCenterY) * Sin(angleRADR) + rectCenterX)
                pointY = CInt((vX - rectCenterX) * Sin(angleRADR) + (vZ - rectCenterY) * Cos(angleRADR) + rectCenterY)

                Dim line As New List(Of Point)
                points.Add(line)

                line.Add(New Point(roundX, roundY))
                line.Add(New Point(pointX, pointY))

                ' переносим рассчет на новую точку
                ' эта точка теперь стала начальной для новой линии в нашем
                roundX = pointX
                roundY = pointY
            Next

            ' Creates the map and system_border_points nodes on demand, so the cache assignment
            ' below has a target.
            If cluster("map") Is Nothing Then
                cluster.Nodes.Add(New xml_node("map"))
            End If

            If cluster("map.system_border_points") Is Nothing Then
                cluster("map").Nodes.add(New xml_node("system_border_points"))
            End If

            cluster("map.system_border_points") = points
        Else
            points = cluster("map.system_border_points")
        End If

        ' Unlike the points, the side selection is kept until the system_border node is removed.
        If cluster("map.system_border") Is Nothing Then

            posX = CLng(cluster("offset.position.x"))
            ' z is negated so that a larger z lands higher on screen, which makes a smaller value
            ' mean north in the comparisons below.
            posY = CLng(-cluster("offset.position.z"))

            systemCenter = CInt(cluster("properties.identification.system"))

            systems = New Collection

            ' проверяем есть ли в галактике кластеры этой же системы, лежащие рядом
            If cluster("properties.identification.system") IsNot Nothing Then
                For Each item In CType(galaxy("connections.clusters").Nodes, IEnumerable)
                    ' Only other clusters with the same system id count as neighbours. The name
                    ' test excludes the cluster itself.
                    If item("properties.identification.system") = systemCenter AndAlso Not item("name") = cluster("name") Then
                        otherX = CLng(item("offset.position.x"))
                        otherZ = -item("offset.position.z")

                        ' Neighbours must lie within 2 * 10000 * 1000 = 20,000,000 units of this
                        ' cluster's position.
                        If CLng(Sqrt((otherX - posX) ^ 2 + (otherZ - posY) ^ 2)) <= 2 * 10000 * 1000 Then
                            systems.Add(item, CStr(item("name")))
                        End If

                    End If
                Next
            End If

            ' All six sides start as drawn, and each neighbour removes the side that faces it.
            borderNW = True
            borderN = True
            borderNE = True
            borderSE = True
            borderS = True
            borderSW = True

            For Each item In systems
                otherX = CLng(item("offset.position.x"))
                otherZ = -item("offset.position.z")

                ' Example: a cluster at (0,0) and a neighbour at x -5,000,000 and z 3,000,000 give
                ' otherZ -3,000,000, which is below posY. That hides the NW side.
                If otherX < posX And otherZ < posY Then
                    ' NW
                    borderNW = False
                End If

                If otherX = posX And otherZ < posY Then
                    ' N
                    borderN = False
                End If

                If otherX > posX And otherZ < posY Then
                    ' NE
                    borderNE = False
                End If

                If otherX > posX And otherZ > posY Then
                    ' SE
                    borderSE = False
                End If

                If otherX = posX And otherZ > posY Then
                    ' S
                    borderS = False
                End If

                If otherX < posX And otherZ > posY Then
                    ' SW
                    borderSW = False
                End If
            Next

            If cluster("map.system_border") Is Nothing Then
                cluster("map").Nodes.add(New xml_node("system_border"))
            End If

            ' The node is emptied first so that sides from an earlier pass do not linger.
            cluster("map.system_border").Nodes.Clear()

            ' Each integer stored is the index of that side's segment in points, and the drawing
            ' loop below reads it back.
            If borderNW Then cluster("map.system_border").Nodes.Add(0, "NW")
            If borderN Then cluster("map.system_border").Nodes.Add(1, "N")
            If borderNE Then cluster("map.system_border").Nodes.Add(2, "NE")
            If borderSE Then cluster("map.system_border").Nodes.Add(3, "SE")
            If borderS Then cluster("map.system_border").Nodes.Add(4, "S")
            If borderSW Then cluster("map.system_border").Nodes.Add(5, "SW")

        End If

        If cluster("map.system_border") IsNot Nothing And cluster("map.system_border_points") IsNot Nothing Then
            Dim path As New GraphicsPath

            ' Each side starts its own figure, so separate edges are not joined by connecting
            ' lines.
            For Each key As Integer In cluster("map.system_border").Nodes
                path.StartFigure()
                path.AddLine(points(key)(0), points(key)(1))
            Next

            Dim patchType As String = Nothing
            If cluster("patch") IsNot Nothing Then patchType = CStr(cluster("patch"))

            ' The cluster's patch value, when present, goes along with the path so the render step
            ' can tell border paths apart.
            paths.AddPath(clusterPen, path, "system_border", patchType, Nothing)
            path.Dispose()
        End If

        clusterPen.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a target marker: a ring around rectPaint with four crosshair lines. It is added to
    ''' mRenderBuffer as a RenderPaths entry keyed "target_location".
    ''' </summary>
    Private Sub Paint_Target_Location(g As Graphics, rectPaint As Rectangle)
        Dim penTarget As New Pen(Color.Goldenrod, 3)

        ' Grows the rectangle by 4 px on each side. Example: (10,10,20,20) becomes (6,6,28,28),
        ' with centre (20,20).
        rectPaint.Offset(-4, -4)
        rectPaint.Width += 8
        rectPaint.Height += 8

        Dim rectCenterX As Integer
        Dim rectCenterY As Integer

        rectCenterX = CInt(rectPaint.X + rectPaint.Width / 2)
        rectCenterY = CInt(rectPaint.Y + rectPaint.Height / 2)

        Dim paths As New RenderPaths

        ' The first pass draws a 3 px goldenrod stroke, and the second draws a 1 px yellow stroke
        ' over it, giving an outlined look.
        For index = 1 To 2
            If index = 2 Then
                penTarget.Color = Color.Yellow
                penTarget.Width = 1
            End If

            Dim gp As New GraphicsPath

            gp.StartFigure()
            gp.AddEllipse(rectPaint)

            gp.StartFigure()
            ' Each line starts 5 px outside the ring and reaches one ring size further out. In the
            ' example, the top line runs from y 1 to y -22.
            gp.AddLine(rectCenterX, rectPaint.Y - 5, rectCenterX, rectPaint.Y - rectPaint.Height)

            gp.StartFigure()
            gp.AddLine(rectCenterX, rectPaint.Y + rectPaint.Height + 5, rectCenterX, rectPaint.Y + rectPaint.Height + rectPaint.Height)

            gp.StartFigure()
            gp.AddLine(rectPaint.X - 5, rectCenterY, rectPaint.X - rectPaint.Width, rectCenterY)

            gp.StartFigure()
            gp.AddLine(rectPaint.X + rectPaint.Width + 5, rectCenterY, rectPaint.X + rectPaint.Width + rectPaint.Width, rectCenterY)

            paths.AddPath(penTarget, gp, Nothing, "target_location", Nothing)
            gp.Dispose()
        Next

        ' и сразу добавляем буфер после ссылок перед объектами игры
        mRenderBuffer.Add(paths, "target_location")

        penTarget.Dispose()
    End Sub

    ''' <summary>
    ''' Switches the map to another galaxy. It clears selections, groups and the ship panel, sets
    ''' the map parameters, marks geometry and exclamations for rebuilding, reapplies the search and
    ''' repaints.
    ''' </summary>
    Public Sub SetGalaxy(galaxy As xml_node)
        ' сбрасываем все подсказки на объекты
        mObjectInfo = Nothing
        mHighlightObject = Nothing
        mShipInfo = Nothing
        mUniverse = galaxy

        mGroups.Clear()
        mGroupsState.Clear()

        SetMapParams()

        mMapMoved = True
        mUpdateExcalamations = True

        ' With no search mask, the search parameters are refreshed with an empty string.
        If mSearchMask IsNot Nothing Then
            GalaxyUpdateSearchParams(mUniverse, mSearchMask)
        Else
            GalaxyUpdateSearchParams(mUniverse, "")
        End If

        Painting()

        ' mGalaxyComplex changes only when the galaxy names a complex found in Complexes.
        ' Otherwise it keeps its previous value.
        If galaxy IsNot Nothing AndAlso galaxy("complex") IsNot Nothing AndAlso Complexes.Contains(CStr(galaxy("complex"))) Then
            mGalaxyComplex = CType(Complexes.Item(galaxy("complex")), xml_node)
        End If
    End Sub

    ''' <summary>
    ''' Repaints after outside data changes. For this one Painting call it forces geometry,
    ''' exclamations and full exclamation removal, and it also refreshes available wares and the
    ''' search parameters.
    ''' </summary>
    Public Sub Update()
        ' при перезагрузке просмотра галактики — нужно:
        ' обновить подсопставлением сложных объектов в вывод
        ' при обновлении галактики на 100% перерисовать пометки
        ' на объекты (обновления из вне, не из подсказок а извне)
        mMapMoved = True
        mUpdateExcalamations = True
        mFullUpdateExclamations = True

        mShipInfo = Nothing

        ' обновляем список доступных товаров из характеристик
        setAvailableWares()

        If mSearchMask IsNot Nothing Then
            GalaxyUpdateSearchParams(mUniverse, mSearchMask)
        Else
            GalaxyUpdateSearchParams(mUniverse, "")
        End If

        Painting()

        ' Reset after painting, so later repaints reuse the stored exclamations again.
        mFullUpdateExclamations = False
    End Sub

    ''' <summary>
    ''' Calls Painting when no render buffer exists yet, and otherwise calls Rendering on the
    ''' existing buffer.
    ''' </summary>
    Public Sub Redraw()
        If mRenderBuffer Is Nothing Then
            Painting()
        Else
            Rendering()
        End If
    End Sub

    ''' <summary>
    ''' Centres and zooms the map on a sector. offset may hold a position inside the sector, a final
    ''' zoom factor and a node to highlight.
    ''' </summary>
    Public Sub ShowSector(sector As xml_node, Optional updateView As Boolean = False, Optional offset As Object = Nothing, Optional TurnOnShowShips As Boolean = False)
        If mUniverse Is Nothing Then Exit Sub

        If sector Is Nothing Then Exit Sub

        ' map.rectPaint is written by an earlier paint, so a sector that has never been painted
        ' cannot be shown.
        If sector("map.rectPaint") Is Nothing Then
            Exit Sub
        End If

        Dim sectorSize As Rectangle
        Dim graph As Graphics
        Dim scaleObject As Single

        sectorSize = CType(sector("map.rectPaint"), Rectangle)

        graph = Container.CreateGraphics()

        ' Example: a 200 px tall sector in an 800 px tall view gives 0.25, which is below 0.8 and
        ' triggers the zoom.
        scaleObject = CSng(sectorSize.Height / graph.VisibleClipBounds.Height)
        If graph.VisibleClipBounds.Height > graph.VisibleClipBounds.Width Then
            scaleObject = CSng(sectorSize.Width / graph.VisibleClipBounds.Width)
        End If

        If TurnOnShowShips = True Then mSettingsShowShips = True

        If updateView = True Or scaleObject < sectorViewValue Then
            mHighlightObject = Nothing

            Dim scale As Single
            ' The zoom makes the sector fill 90% of the view height; in the example that is 0.9 /
            ' 0.25 = 3.6. It always uses the height ratio, even when scaleObject came from the
            ' widths.
            scale = 0.9F / (sectorSize.Height / graph.VisibleClipBounds.Height)

            Dim scroll As Single
            scroll = 0

            Dim scrollY As Single
            scrollY = 0

            Dim scaleFinal As Single
            scaleFinal = 1

            Dim sectorX As Integer
            Dim sectorY As Integer

            ' offset(0) and offset(1) are a position in sector units, offset(2) multiplies the
            ' zoom, and an optional offset(3) is the node to highlight.
            If Not offset Is Nothing AndAlso offset.Length >= 3 Then

                Dim sectorScale As Single
                sectorScale = GetSectorFullViewScale(sector)

                Dim mapSize As Size
                mapSize = CType(sector("map.size"), Size)

                ' Converts the sector's map size and sizeRect into the screen origin used to turn
                ' offset into scroll values.
                sectorX = CInt((-mapSize.Width / 2 - sector("map.sizeRect").X) / sectorScale)
                sectorY = CInt((-mapSize.Height / 2 - sector("map.sizeRect").y) / sectorScale)

                scroll = CSng(offset(0) / sectorScale + sectorX)
                scrollY = CSng(-offset(1) / sectorScale - sectorY)
                scaleFinal = CSng(offset(2))

                If offset.Length >= 4 Then mHighlightObject = CType(offset(3), xml_node)

                ' при переходе от клика по юниту в тултипе и переходе на сектор
                ' таким образом отключаем те или иные фильтры на карте
                mSearchEnabled = False
                mFilterEnabled = False
                RaiseEvent FilterOrSearchDisabled()
            End If

            ' Shifts the map so the sector point lands at the view centre under the new zoom, and
            ' divides mapScale by the same factor.
            mapOffsetX = CLng((mapOffsetX - sector("map.x") - scroll) * scale * scaleFinal + graph.VisibleClipBounds.Width / 2)
            mapOffsetY = CLng((mapOffsetY - sector("map.y") - scrollY) * scale * scaleFinal + graph.VisibleClipBounds.Height / 2)
            mapScale /= scale * scaleFinal

            mMapMoved = True
            mUpdateExcalamations = True

            Painting()
        End If

        ' The Graphics from CreateGraphics is released whether or not the view changed.
        graph.Dispose()
    End Sub

    ''' <summary>
    ''' Creates the buffer on first use. Later calls dispose each queued render object before
    ''' emptying the collection.
    ''' </summary>
    Private Sub ClearRenderBuffer()
        If mRenderBuffer Is Nothing Then
            mRenderBuffer = New Collection
        Else
            For Each item In mRenderBuffer
                item.Dispose()
            Next
            mRenderBuffer.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Scales the distance from (x,y) to (viewX,viewY) by z and returns it as a two-element Single
    ''' array. It clamps the length to 100 and treats anything under 5 as zero.
    ''' </summary>
    Private Function GetEclipticOffset(x As Single, y As Single, ByRef z As Single, viewX As Single, viewY As Single) As Object
        ' работаем по горизонтали и вертикали
        ' расстояние от лесдвига до текущей линии x и y
        ' например 100, -200 
        Dim deltaX As Single
        Dim deltaY As Single

        deltaX = (viewX - x) * z
        deltaY = (viewY - y) * z

        ' ищим длину расстояния точки от нашей линии
        ' делаем диагональ на основе дельт получаем максимально возможное расстояние
        Dim hypotenuse As Single
        hypotenuse = CSng(Sqrt(deltaX * deltaX + deltaY * deltaY))

        ' расстояние не превышает лимит ничего не делаем и продолжаем
        ' если превышает
        '  1) прибавляем коэфициент уменьшения (70 / расстояние)
        '  2) обводок иконок при возврате в прежний вид

        If hypotenuse > 100 Then
            ' расстояние больше 100 нужно уменьшить коэфициянт
            Dim val As Single
            ' Example: view (300,400), point (0,0) and z 1 give deltas (300,400) and a length of
            ' 500. The factor 0.2 then yields (60,80), keeping the direction.
            val = 100 / hypotenuse

            deltaX = deltaX * val
            deltaY = deltaY * val
        ElseIf hypotenuse < 5 Then
            ' z is passed ByRef, so the caller also sees its z set to 0 when the offset is
            ' dropped.
            deltaX = 0
            deltaY = 0
            z = 0
        End If

        Return {deltaX, deltaY}
    End Function

    ''' <summary>
    ''' Chooses the galaxy exclamations by priority: ware analysis if a ware is chosen, then search,
    ''' then balance mode, then the default list. Returns Nothing for a null galaxy.
    ''' </summary>
    Private Function GetGalaxyToolTipExclamations(galaxy As xml_node) As Collection
        If galaxy Is Nothing Then Return Nothing

        Dim res As Collection = Nothing

        If mSettingsAnalize And mAnalizedWareId IsNot Nothing Then
            res = GetGalaxyAnalizeExclamations(galaxy, mAnalizedWareId, mSettingsTradeRelation, mRelations)
        ElseIf mSearchEnabled Then
            res = CType(GetGalaxySearchExclamation(galaxy, mSearchMask), Collection)
        ElseIf mTooltipBalanceMode Then
            res = GetGalaxyBalanceExclamations(galaxy, mSettingsTradeRelation, mRelations)
        Else
            res = GetGalaxyExclamations(galaxy, mSettingsTradeRelation, mRelations, mSettingsShowResourceAreas)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Same priority as the galaxy version, applied to one sector.
    ''' </summary>
    Private Function GetSectorToolTipExclamations(sector As xml_node) As Collection
        If sector Is Nothing Then Return Nothing
        Dim res As Collection = Nothing

        If mSettingsAnalize And mAnalizedWareId IsNot Nothing Then
            res = GetSectorAnalizeExclamation(sector, mAnalizedWareId, mSettingsTradeRelation, mRelations)
        ElseIf mSearchEnabled Then
            res = GetSectorSearchExclamation(sector, mSearchMask)
        ElseIf mTooltipBalanceMode Then
            res = GetSectorBalanceExclamations(sector, mSettingsTradeRelation, mRelations)
        Else
            res = GetSectorExclamations(sector, mSettingsTradeRelation, mRelations, mSettingsShowResourceAreas)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Stations have no search branch. In analysis mode, a station without a "calculator.balance"
    ''' node falls back to the normal station exclamations.
    ''' </summary>
    Private Function GetStationToolTipExclamations(station As xml_node) As Microsoft.VisualBasic.Collection
        If station Is Nothing Then Return Nothing
        Dim exclamations As Microsoft.VisualBasic.Collection = Nothing
        ' Analysis mode applies only when a ware id has been chosen. Otherwise balance mode or the
        ' default list is used.
        If mSettingsAnalize And mAnalizedWareId IsNot Nothing Then
            If station("calculator.balance") IsNot Nothing Then
                exclamations = GetStationAnalizeExclamation(station, mAnalizedWareId, mSettingsTradeRelation, mRelations, mSettingsAnalyzeOffers)
            Else
                exclamations = GetStationExclamations(station, True, True, True, True, False)
            End If
        ElseIf mTooltipBalanceMode Then
            exclamations = GetStationBalanceExclamations(station)
        Else
            ' The default branch returns its result directly, with the same flags as the analysis
            ' fallback above.
            Return GetStationExclamations(station, True, True, True, True, False)
        End If
        Return exclamations
    End Function

End Class
