' Builds tooltip lines that list the wares found in a resource area or in a set of resource
' regions. Duplicate wares are merged so that each keeps its highest yield, the list is sorted,
' and a group caption is put in front. For regions inside a sector, each region boundary is
' projected onto the sector map plane as a GDI+ Region and tested against the square of each
' resource area to decide which area yields apply. Yield names are mapped onto a 0–6 scale for
' comparison, and then back to localized text and a color. Axis-aligned rectangle projections of
' sectors and regions are used to clip a region to a sector or to test whether they overlap.
Imports System.Xml

Partial Module module_map

#Region "Minimap Sector Box Sizes"

#End Region

#Region "Resource Area"

    ''' <summary>
    ''' Get all wares in resource area XML node
    ''' </summary>
    ''' <param name="area"></param>
    ''' <returns>collection of the xml nodes</returns>
    ''' <remarks></remarks>
    Public Function GetResourceAreaExclamation(ByVal area As xml_node) As Collection
        ' A null area gives Nothing rather than an empty collection, so callers must check for it.
        If area Is Nothing Then Return Nothing
        Dim item As ToolTipInfoString = Nothing
        Dim result As New Collection

        ' Keyed by ware id so each ware appears once; later nodes for the same ware merge into the
        ' first entry.
        Dim foundWares As New Collection
        Dim n As String, y As Integer
        Dim ware As xml_node
        For Each node As xml_node In area.Nodes
            n = node("id")
            ' Converting to the 0–6 scale makes the comparison below numeric; unknown yield names
            ' become 0.
            y = GetRegionYieldValue(node("yield"))
            If foundWares.Contains(n) Then
                ' Example: nodes for one ware with "low" (2) and "high" (4) leave the entry at 4
                ' in either order; the value is kept at its larger figure the same way.
                If foundWares(n)("yield") < y Then foundWares(n)("yield") = y
                If foundWares(n)("value") < node("value") Then foundWares(n)("value") = node("value")
            Else
                ware = New xml_node("ware")
                ware("id") = n
                ware("name") = Wares(n)("name")
                ware("yield") = y
                ware("value") = node("value")
                foundWares.Add(ware, n)
            End If
        Next
        ' Ordering is applied to the merged ware nodes before they become tooltip items, so the
        ' lines appear in that order.
        SortBalance(foundWares, uiSortMethods.Name)
        For Each node As xml_node In foundWares
            ' Assigning Nothing resets every field of the structure to its default, so nothing
            ' from the previous ware carries into this line.
            item = Nothing
            item.IsGroupCaption = False
            item.Caption = Languages.GetText(node("name"))
            item.CaptionColor = ui_WareTransportColor(CStr(Wares(node("id"))("transport")))
            item.SignState = -1
            ' Status and StatusColor are passed ByRef, so the helper fills them in directly on the
            ' item.
            SetRegionYieldValueParams(node("yield"), item.Status, item.StatusColor)
            result.Add(item)
        Next

        item = Nothing
        item.IsGroupCaption = True
        item.Caption = Languages.GetText("{1001,9210}:") 'Resources
        item.SignState = 17
        ' Collection.Add with a Before index of 1 needs an existing item, so an empty list just
        ' appends. The caption therefore always comes first and is present even when no wares were
        ' found.
        If result.Count = 0 Then result.Add(item) Else result.Add(item, , 1)

        Return result
    End Function

#End Region

#Region "Resource Region"

    ''' <summary>
    ''' Get sorted wares of the regions
    ''' </summary>
    ''' <param name="regions">collection of the xml nodes</param>
    ''' <param name="sector"></param>
    ''' <returns>collection of the xml nodes</returns>
    ''' <remarks></remarks>
    Public Function GetRegionsExclamation(ByVal regions As Collection, Optional ByVal sector As xml_node = Nothing) As Collection
        ' As with areas, a null input gives Nothing, not an empty collection.
        If regions Is Nothing Then Return Nothing
        Dim item As ToolTipInfoString = Nothing
        Dim result As New Collection

        Dim foundWares As New Collection
        Dim y As Integer
        For Each node As xml_node In regions
            ' Пропуск регионов без ресурсов (добытые раритеты)
            If node("resources") Is Nothing OrElse node("resources").Nodes.Count = 0 Then Continue For
            ' With sector resource-area data, yields come from the area squares that overlap the
            ' region's shapes; otherwise they come from the region's own resource list.
            If sector IsNot Nothing AndAlso sector("resourceareas") IsNot Nothing Then
                ' Для регионов секций
                Dim waresString As String = Nothing
                ' The space-joined ware ids serve as a substring membership test for the area
                ' wares at the check below.
                For Each n As xml_node In node("resources").Nodes
                    waresString &= " " & n("ware")
                Next
                waresString = waresString.Trim()
                y = 0
                ' The Regions are in sector map units (world units / 1000, z flipped) and hold
                ' GDI+ handles, so they are disposed after testing.
                Dim regionPath = GetRegionPathsCollection(node, sector)
                Dim regionVisible As Boolean = False
                For Each area As xml_node In sector("resourceareas").Nodes
                    ' Example: area x=40000, z=10000 gives (40000-32000)/1000 = 8 and
                    ' -(10000-32000)/1000 = 22, with a size of 64 by 64.
                    Dim areaRect = uiGetRectangle((area("x") - 32000) / 1000, (-(area("z") - 32000)) / 1000, 64, 64)
                    For Each f As Region In regionPath
                        ' IsVisible is true when any part of the area rectangle lies inside this
                        ' boundary shape.
                        If f.IsVisible(areaRect) Then
                            For Each resWare As xml_node In area.Nodes
                                Dim resWareStr As String = resWare("id")
                                If waresString.Contains(resWareStr) Then
                                    y = GetRegionYieldValue(resWare("yield"))
                                    ' regionVisible is set only when this region adds a ware that
                                    ' is not yet listed, not when it only raises the yield of an
                                    ' existing one.
                                    If Not foundWares.Contains(resWareStr) Then
                                        Dim ware = New xml_node("resource")
                                        ware("id") = resWareStr
                                        ware("name") = Wares(resWareStr)("name")
                                        ware("yield") = y
                                        foundWares.Add(ware, resWareStr)
                                        regionVisible = True
                                    Else
                                        Dim resNode As xml_node = foundWares(resWareStr)
                                        If y > resNode("yield") Then
                                            resNode("yield") = y
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
                For Each f As Region In regionPath
                    f.Dispose()
                Next
                ' This falls back to the region's own listed yields when no overlapping area added
                ' a ware for it.
                If Not regionVisible Then
                    ' Ресурсы за границами сектора учитываются
                    For Each resWare As xml_node In node("resources").Nodes
                        Dim resWareStr As String = resWare("ware")
                        y = GetRegionYieldValue(resWare("yield"))
                        If Not foundWares.Contains(resWareStr) Then
                            Dim ware = New xml_node("resource")
                            ware("id") = resWareStr
                            ware("name") = Wares(resWareStr)("name")
                            ware("yield") = y
                            foundWares.Add(ware, resWareStr)
                        Else
                            Dim resNode As xml_node = foundWares(resWareStr)
                            If y > resNode("yield") Then
                                resNode("yield") = y
                            End If
                        End If
                    Next
                End If
            Else
                ' Without sector data, wares are merged as in GetResourceAreaExclamation, keeping
                ' the highest yield but no value.
                For Each resWare As xml_node In node("resources").Nodes
                    Dim resWareStr As String = resWare("ware")
                    y = GetRegionYieldValue(resWare("yield"))
                    If foundWares.Contains(resWareStr) Then
                        If foundWares(resWareStr)("yield") < y Then foundWares(resWareStr)("yield") = y
                    Else
                        Dim ware As xml_node
                        ware = New xml_node("ware")
                        ware("id") = resWareStr
                        ware("name") = Wares(resWareStr)("name")
                        ware("yield") = y
                        foundWares.Add(ware, resWareStr)
                    End If
                Next
            End If
        Next
        ' From here the output is built exactly as for a resource area; only the caption text key
        ' differs.
        SortBalance(foundWares, uiSortMethods.Name)
        For Each node As xml_node In foundWares
            item = Nothing
            item.IsGroupCaption = False
            item.Caption = Languages.GetText(node("name"))
            item.CaptionColor = ui_WareTransportColor(CStr(Wares(node("id"))("transport")))
            item.SignState = -1
            SetRegionYieldValueParams(node("yield"), item.Status, item.StatusColor)
            result.Add(item)
        Next

        item = Nothing
        item.IsGroupCaption = True
        item.Caption = Languages.GetText("{1001,8616}:") 'Resources
        item.SignState = 17
        If result.Count = 0 Then result.Add(item) Else result.Add(item, , 1)

        Return result
    End Function

    ''' <summary>
    ''' Returns one Region per boundary of the region, placed relative to the sector offset in units
    ''' of 1000 with z negated. Callers own and must dispose the returned Regions.
    ''' </summary>
    Private Function GetRegionPathsCollection(ByVal regionNode As xml_node, Optional ByVal sector As xml_node = Nothing) As Collection
        Dim result As New Collection
        Dim boundaries As Collection = GetRegionBoundaries(regionNode)

        Dim regionRectangle As Rectangle
        Dim x, z, regionRadius As Single
        Dim sectorX As Integer = 0
        Dim sectorZ As Integer = 0
        ' Регион не на координатах сектора, а на координатах Кластера
        ' Сектор - сетка, на кратных 1000 координатах которой строятся секторы.
        ' координаты этой сетки сдвинуты относительно 0,0,0 на величину offset.position
        If Not sector Is Nothing Then
            sectorX = sector("offset.position.x")
            sectorZ = sector("offset.position.z")
        End If
        ' Координаты центра региона с учётом, что питч и рол равны 0
        x = (CSng(regionNode("offset.position.x")) - sectorX) / 1000
        z = -(CSng(regionNode("offset.position.z")) - sectorZ) / 1000
        For Each node As xml_node In boundaries
            Dim graphicPath As New Drawing2D.GraphicsPath
            Select Case node("class")
                Case "cylinder", "sphere" ' Для сферы и цилиндра рисуем прямоугольник
                    ' В режиме круговых можно было бы оставить эллипсы цилиндров, а сферы серые круги, но пока не вижу вообще смысла отличать цилиндры от сфер
                    Dim diameter As Single = (CSng(node("size.r")) * 2) / 1000
                    regionRadius = diameter
                    regionRectangle = New Rectangle(x - diameter / 2, z - regionRadius / 2, diameter, regionRadius)
                    graphicPath.StartFigure()
                    graphicPath.AddEllipse(regionRectangle)
                Case "box"
                    ' size.x and size.z are doubled to get the full width and depth, which are
                    ' then centered on the region position the same way.
                    Dim width As Single = (CSng(node("size.x")) * 2) / 1000
                    regionRadius = (CSng(node("size.z")) * 2) / 1000
                    regionRectangle = New Rectangle(x - width / 2, z - regionRadius / 2, width, regionRadius)
                    graphicPath.StartFigure()
                    graphicPath.AddRectangle(regionRectangle)
                Case "splinetube"
                    ' The spline point offsets are scaled by this cosine; a rotation of 60 degrees
                    ' gives c = 0.5 and halves every offset.
                    Dim c As Single = Math.Cos(CSng(regionNode("rotation")) * Math.PI / 180) ' sin(bound)=cos(region)
                    ' Declared Long, so the thickness is rounded to a whole number; a radius of
                    ' 1500 gives 3.
                    Dim thickness As Long = 0
                    Dim points As PointF() = {}
                    For Each pointNode As xml_node In node.Nodes
                        If pointNode.Name = "size" Then
                            thickness = CSng(pointNode("r") * 2) / 1000
                        Else
                            ' The array grows by one slot for each point node, and the new last
                            ' slot is filled below.
                            ReDim Preserve points(points.Length)
                            points(points.Length - 1).X = x + (pointNode("x") * c) / 1000
                            points(points.Length - 1).Y = z - (pointNode("z") * c) / 1000
                        End If
                    Next
                    graphicPath.StartFigure()
                    ' AddCurve adds a curve through the points, and Widen turns that line into an
                    ' outline of the pen's thickness, so IsVisible tests against a band rather
                    ' than a thin line.
                    graphicPath.AddCurve(points)
                    Using widenPen As New Pen(Color.Red, thickness)
                        graphicPath.Widen(widenPen)
                    End Using
            End Select
            ' The Region is built from the path, so the path can be disposed right after.
            result.Add(New Region(graphicPath))
            graphicPath.Dispose()
        Next
        Return result
    End Function

    ''' <summary>
    ''' Several raw names share a level, for example "low" through "lowextra" all give 2. Anything
    ''' unlisted, including Nothing, falls through to 0, the same as "lowest".
    ''' </summary>
    Function GetRegionYieldValue(ByVal [yield] As String) As Integer
        Select Case [yield]
            Case "lowest"
                Return 0
            Case "verylow"
                Return 1
            Case "low", "lowminus", "lowplus", "lowextra"
                Return 2
            Case "medlow", "medium", "medminus", "medplus"
                Return 3
            Case "medhigh", "high", "highlow"
                Return 4
            Case "highplus", "highest"
                Return 5
            Case "veryhigh"
                Return 6
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Maps the 0–6 scale to display text and color: gray for 0–2, black for 3, green for 4–6. Any
    ''' other number shows a red placeholder.
    ''' </summary>
    Private Sub SetRegionYieldValueParams(ByVal [yield] As Integer, ByRef text As String, ByRef statusColor As Color)
        Select Case [yield]
            Case 0
                text = Languages.GetText("{1001,2851}") 'Very Low
                statusColor = Color.Gray
            Case 1
                text = Languages.GetText("{1001,2852}") 'Low
                statusColor = Color.Gray
            Case 2
                text = Languages.GetText("{1001,2853}") 'Average
                statusColor = Color.Gray
            Case 3
                text = Languages.GetText("{1001,2854}") 'Good
                statusColor = Color.Black
            Case 4
                text = Languages.GetText("{1001,2855}") 'High
                statusColor = Color.Green
            Case 5
                text = Languages.GetText("{1001,2856}") 'Very High
                statusColor = Color.Green
            Case 6
                text = Languages.GetText("{1001,2857}") 'Extreme
                statusColor = Color.Green
            Case Else
                text = "* unknown *"
                statusColor = Color.Red
        End Select
    End Sub

    Public Function RegionToSectorProjection(sector As xml_node, ByVal region As xml_node) As RectangleF
        ' Returning Nothing from a RectangleF function yields an empty rectangle.
        If sector Is Nothing Or region Is Nothing Then Return Nothing
        ' Получим проекцию региона на плоскость сектора
        Dim sectorRectXZ As RectangleF
        ' Only the XZ projection is needed; the other two ByRef arguments receive throwaway
        ' rectangles.
        GetSectorProjections(sector,
                             sectorRectXZ,
                             New RectangleF,
                             New RectangleF)
        Dim regionRectXZ As RectangleF
        GetRegionProjections(
            region,
            regionRectXZ,
            New RectangleF,
            New RectangleF
            )
        ' Intersect returns an empty rectangle when the region's footprint lies outside the
        ' sector's.
        RegionToSectorProjection = RectangleF.Intersect(regionRectXZ, sectorRectXZ)
    End Function

    ''' <summary>
    ''' True only when the projections overlap on all three planes XZ, XY and YZ, which is an
    ''' overlap test of the two axis-aligned bounding boxes.
    ''' </summary>
    Public Function SectorIntersectRegion(sector As xml_node, region As xml_node) As Boolean
        SectorIntersectRegion = False
        If Not (sector Is Nothing Or region Is Nothing) Then
            Dim sectorRectXZ As RectangleF
            Dim sectorRectXY As RectangleF
            Dim sectorRectYZ As RectangleF
            GetSectorProjections(sector, sectorRectXZ, sectorRectXY, sectorRectYZ)
            Dim regionRectXZ As RectangleF
            Dim regionRectXY As RectangleF
            Dim regionRectYZ As RectangleF
            GetRegionProjections(region, regionRectXZ, regionRectXY, regionRectYZ)
            If Not RectangleF.Intersect(regionRectXZ, sectorRectXZ).IsEmpty And
                    Not RectangleF.Intersect(regionRectXY, sectorRectXY).IsEmpty And
                    Not RectangleF.Intersect(regionRectYZ, sectorRectYZ).IsEmpty Then SectorIntersectRegion = True
        End If
    End Function


    ''' <summary>
    ''' Each rectangle is centered on the sector offset, using sectorMaxWidth along x,
    ''' sectorMaxHeight along z and sectorMaxLength along y. Example: x=0 with a width of 20000
    ''' gives a left edge of -10000. Nothing is assigned when sector is null.
    ''' </summary>
    Public Sub GetSectorProjections(ByVal sector As xml_node, ByRef sectorRectXZ As RectangleF, ByRef sectorRectXY As RectangleF, ByRef sectorRectYZ As RectangleF)
        If sector Is Nothing Then Exit Sub
        Dim sectorX As Long = sector("offset.position.x")
        Dim sectorZ As Long = sector("offset.position.z")
        Dim sectorY As Long = sector("offset.position.y")

        ' смещение плоскости XZ относительно секторной сетки, для перехода (0;0) в верхний левый угол вставить -sectorX + sectorMaxWidth / 2; -sectorZ + sectorMaxHeight / 2
        sectorRectXZ = New Rectangle(CInt(sectorX - sectorMaxWidth / 2), CInt(sectorZ - sectorMaxHeight / 2), CInt(sectorMaxWidth), CInt(sectorMaxHeight))
        ' CInt rounds each bound, so all three projections lie on whole world units.
        sectorRectXY = New Rectangle(CInt(sectorX - sectorMaxWidth / 2), CInt(sectorY - sectorMaxLength / 2), CInt(sectorMaxWidth), CInt(sectorMaxLength))
        sectorRectYZ = New Rectangle(CInt(sectorY - sectorMaxLength / 2), CInt(sectorZ - sectorMaxHeight / 2), CInt(sectorMaxLength), CInt(sectorMaxHeight))

    End Sub

#End Region

End Module
