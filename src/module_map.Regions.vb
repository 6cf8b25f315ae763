Imports System.Drawing.Drawing2D

Partial Module module_map

    'Returns collection of tooltips entries for sector region resources 
    Public Function GetRegionsExclamation(ByVal regions As Collection, Optional ByVal sector As xml_node = Nothing) As Collection
        ' Callers must handle Nothing here; an empty regions collection instead returns a
        ' collection holding just the caption entry.
        If regions Is Nothing Then Return Nothing

        Dim entry As ui_draw.ToolTipInfoString = New ui_draw.ToolTipInfoString
        Dim result As New Collection
        Dim resources As New Collection

        ' Results are merged across all regions by ware id, so each ware appears once with the
        ' highest yield seen in any region.
        For Each region As xml_node In regions   'for each region in the list
            If region("resources") Is Nothing Then Continue For
            If (region("resources").Nodes.Count = 0) Then Continue For

            'get yield value and resources available for the region
            '...this region has resources and there are resource areas in the sector node
            If Not sector Is Nothing AndAlso Not sector("resourceareas") Is Nothing Then
                ' Space-separated list of the region's ware ids; the area resources below are
                ' matched against it with a substring test.
                Dim ids As String = Nothing         'preset resource Ids list
                For Each resource As xml_node In region("resources").Nodes        'for each resource in the region
                    ids &= " " & resource("ware")               'add resource Id to ids collection
                Next
                ids = ids.Trim
                Dim value As Integer = 0
                ' The region's shapes are placed relative to the sector offset, in the same scaled
                ' and Z-flipped units as the area squares built below.
                Dim regionPaths As Collection = GetRegionPathsCollection(region, sector)    'get region paths list
                Dim yieldFound As Boolean = False
                For Each area As xml_node In sector("resourceareas").Nodes      'for each area in the sector
                    ' Area coordinates are shifted by 32000, divided by 1000 and Z is negated,
                    ' e.g. x=40000, z=30000 gives a 64 by 64 square at (8, 2).
                    Dim areaRect As Rectangle = ui_draw.uiGetRectangle((area("x") - 32000) / 1000, -(area("z") - 32000) / 1000, 64, 64)
                    For Each path As Region In regionPaths          'for each region in the list
                        ' Region.IsVisible is true when any part of the square lies inside the
                        ' shape, so an area that only partly touches the region still counts.
                        If path.IsVisible(areaRect) Then            'region is visible
                            For Each resource As xml_node In area.Nodes      'for each resource in the area
                                Dim resId As String = resource("id")
                                If ids.Contains(resId) Then
                                    ' The area's own yield word wins over the region's listed
                                    ' yield, and the largest value across matching areas is kept.
                                    value = GetRegionYieldValue(resource("yield"))
                                    If Not resources.Contains(resId) Then
                                        Dim cursource As xml_node = New xml_node("resource")
                                        cursource("id") = resId
                                        cursource("name") = module_ware.Wares(resId)("name")
                                        cursource("yield") = value
                                        resources.Add(cursource, resId)
                                        ' yieldFound is set only when a ware is added for the
                                        ' first time, so a region whose matched wares were all
                                        ' added by earlier regions still runs the fallback below.
                                        yieldFound = True
                                    Else
                                        Dim cursource As xml_node = DirectCast(resources(resId), xml_node)
                                        If value > cursource("yield") Then
                                            cursource("yield") = value
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
                For Each path As Region In regionPaths
                    path.Dispose()
                Next
                ' Fallback when no area square added a ware: the yields come from the region's own
                ' resource list, as in the branch without resource areas.
                If yieldFound = False Then
                    For Each res As xml_node In region("resources").Nodes
                        Dim resId As String = res("ware")
                        ' Before version 9 the yield word sits on the region resource itself; from
                        ' version 9 it is taken from the sector's resource area references.
                        If main.distVersion < 9 Then
                            value = GetRegionYieldValue(res("yield"))
                        Else
                            value = GetRegionYieldValue9(sector, resId)
                        End If
                        If Not resources.Contains(resId) Then
                            Dim cursource As xml_node = New xml_node("resource")
                            cursource("id") = resId
                            cursource("name") = module_ware.Wares(resId)("name")
                            cursource("yield") = value
                            resources.Add(cursource, resId)
                        Else
                            Dim cursource As xml_node = DirectCast(resources(resId), xml_node)
                            If value > cursource("yield") Then
                                cursource("yield") = value
                            End If
                        End If
                    Next
                End If
            Else
                ' No sector or no resource areas: the region's own resource list is used directly,
                ' keeping the highest yield per ware.
                For Each res As xml_node In region("resources").Nodes
                    Dim resId As String = res("ware")
                    Dim value As Integer = 0
                    If main.distVersion < 9 Then
                        value = GetRegionYieldValue(res("yield"))
                    Else
                        value = GetRegionYieldValue9(sector, resId)
                    End If
                    If resources.Contains(resId) Then
                        ' Example: one region gives a ware yield 3 and a later region gives 5, so
                        ' the stored yield becomes 5; a lower later value leaves it unchanged.
                        If resources(resId)("yield") < value Then
                            resources(resId)("yield") = value
                        End If
                    Else
                        Dim cursource As xml_node = New xml_node("ware")
                        cursource("id") = resId
                        cursource("name") = module_ware.Wares(resId)("name")
                        cursource("yield") = value
                        resources.Add(cursource, resId)
                    End If

                Next
            End If
            '...this region has no resources (nothing to do)
        Next

        'sorting wares alphabetically
        SortBalance(resources, ui_draw.uiSortMethods.Name)

        'creating summary for region resources 
        For Each resource As xml_node In resources
            ' Entries are built after SortBalance so the tooltip lines follow the name order.
            entry = New ui_draw.ToolTipInfoString
            entry.IsGroupCaption = False
            entry.Caption = Languages.GetText(resource("name"))
            entry.CaptionColor = ui_draw.ui_WareTransportColor(Wares(resource("id"))("transport"))
            entry.SignState = uiSTYLES_STATE_ICON.NONE
            ' entry.Status and entry.StatusColor are passed ByRef, so the yield text and its
            ' colour are written back into the entry.
            SetRegionYieldValueParams(resource("yield"), entry.Status, entry.StatusColor)
            result.Add(entry)
        Next

        'adding summary list caption
        entry = New ui_draw.ToolTipInfoString
        entry.IsGroupCaption = True
        entry.Caption = Languages.GetText("{1001,8616}:")
        entry.SignState = 19
        ' Inserting before position 1 puts the caption first, above the ware lines that were added
        ' before it.
        If result.Count = 0 Then
            result.Add(entry)
        Else
            result.Add(entry, Nothing, 1)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Every shape becomes its own Region, so a region made of several boundaries returns several
    ''' items that callers test one by one.
    ''' </summary>
    Private Function GetRegionPathsCollection(ByVal region As xml_node, Optional ByVal sector As xml_node = Nothing) As Collection
        'returns collection of objects, describing region objects as a set of rectangles, ellipses and curves
        Dim result As New Collection
        Dim s, cent As Single
        ' Each boundary node gives one path; a class other than the three handled leaves its path
        ' empty, so an empty Region is still added for it.
        Dim boundaries As Collection = GetRegionBoundaries(region)  'get region objects list
        Dim rect As Rectangle
        Dim sectorOffsetX As Integer = 0
        Dim sectorOffsetZ As Integer = 0

        'get sector offset on coordinate plane
        If Not sector Is Nothing Then
            ' Without a sector the offsets stay 0 and the region is placed by its absolute
            ' position.
            sectorOffsetX = sector("offset.position.x")
            sectorOffsetZ = sector("offset.position.z")
        End If

        'get region object paths
        Dim regionOffsetX As Single = (region("offset.position.x") - sectorOffsetX) \ 1000
        ' Integer division by 1000 truncates, and negating Z flips its axis, matching the area
        ' squares in GetRegionsExclamation.
        Dim regionOffsetZ As Single = -(region("offset.position.z") - sectorOffsetZ) \ 1000
        For Each b As xml_node In boundaries   'for every object 
            Dim result_path As GraphicsPath = New GraphicsPath  'create object path
            Select Case b("class")
                Case "cylinder", "sphere"                                          'for "cylinders" and "spheres"
                    '...these objects is always spheres
                    s = b("size.r") * 2 \ 1000
                    ' Spheres and cylinders both become a circle of diameter 2r, e.g. r=15000
                    ' gives s=30, centred on the region offset.
                    cent = s
                    rect = New Rectangle(regionOffsetX - s \ 2, regionOffsetZ - cent \ 2, s, cent)
                    result_path.StartFigure()
                    result_path.AddEllipse(rect)
                Case "box"
                    ' Boxes use double the half-sizes, e.g. size.x=5000 and size.z=2000 give a 10
                    ' by 4 rectangle centred on the region offset.
                    s = b("size.x") * 2 \ 1000                                       'for "boxes"
                    cent = b("size.z") * 2 \ 1000
                    rect = New Rectangle(regionOffsetX - s \ 2, regionOffsetZ - cent \ 2, s, cent)
                    result_path.StartFigure()
                    result_path.AddRectangle(rect)
                Case "splinetube"                                                  'for "splinetube"
                    ' The rotation is in degrees (multiplied by pi/180) and its cosine scales both
                    ' X and Z of the curve points, e.g. 60 degrees gives k=0.5.
                    Dim k As Single = Math.Cos(region("rotation") * 0.017453292519943295) 'get angle "cosine" value
                    Dim pathWidth As Long = 0, pts() As PointF = {}
                    '...get object parameters
                    For Each c As xml_node In b.Nodes
                        '...get pipe width and offsets of curve
                        If c.Name = "size" Then
                            pathWidth = c("r") * 2 \ 1000
                        Else
                            ' The point array grows by one element per point node, so its order
                            ' follows the child nodes and gives the order of the curve.
                            ReDim Preserve pts(pts.Length)
                            ' Example: regionOffsetX=5, x=20000 and k=0.5 give 5 + 10000 \ 1000 =
                            ' 15.
                            pts(pts.Length - 1).X = regionOffsetX + c("x") * k \ 1000
                            pts(pts.Length - 1).Y = regionOffsetZ - c("z") * k \ 1000
                        End If
                    Next
                    '...draw object path
                    result_path.StartFigure()
                    result_path.AddCurve(pts)
                    ' Widen turns the curve into a band as wide as the tube diameter, so IsVisible
                    ' tests against the tube's area and not only its centre line; the pen colour
                    ' has no effect on the shape.
                    Using widenPen As New Pen(Color.Red, pathWidth)
                        result_path.Widen(widenPen)
                    End Using
            End Select
            '...append object path to list
            result.Add(New Region(result_path))
            result_path.Dispose()
        Next

        Return result
    End Function

    ''' <summary>
    ''' Turns a yield word into the 0–6 scale used by SetRegionYieldValueParams; an unknown word
    ''' gives 0, the same as "lowest".
    ''' </summary>
    Public Function GetRegionYieldValue(ByVal yield As String) As Integer
        Dim value As Integer = 0

        ' Before version 9 several spellings share one level, e.g. "lowplus" and "low" both give
        ' 2; version 9 knows five words, giving 1 to 5.
        If main.distVersion < 9 Then
            '...this is the X4 version earlier than version 9
            Select Case yield
                Case "lowest"
                    value = 0
                Case "verylow"
                    value = 1
                Case "low", "lowminus", "lowplus", "lowextra"
                    value = 2
                Case "medlow", "medium", "medminus", "medplus"
                    value = 3
                Case "medhigh", "high", "highlow"
                    value = 4
                Case "highplus", "highest"
                    value = 5
                Case "veryhigh"
                    value = 6
            End Select
        Else

            'this is X4 version 9
            Select Case yield
                Case "verylow"
                    value = 1
                Case "low"
                    value = 2
                Case "medium"
                    value = 3
                Case "high"
                    value = 4
                Case "veryhigh"
                    value = 5
            End Select
        End If

        Return value

    End Function

    ''' <summary>
    ''' Yields in version 9 are read from the sector's resource area references, and the highest one
    ''' found for the ware is returned.
    ''' </summary>
    Public Function GetRegionYieldValue9(ByVal sector As xml_node, ByVal wareId As String) As Integer
        If sector Is Nothing Or wareId Is Nothing Then Return 0
        If sector("properties.resourceareas") Is Nothing Then Return 0
        ' Returns 0 whenever RegionYields is empty, even if matching areas exist.
        If RegionYields Is Nothing OrElse RegionYields.Count = 0 Then Return 0

        Dim value As Integer = 0

        For Each area As xml_node In sector("properties.resourceareas").Nodes
            If area("ref") Is Nothing Then Continue For
            If area("ref").Length = 0 Then Continue For
            ' A reference must split into exactly five parts on "_", e.g. "aa_bb_ore_high_2" gives
            ' ware "ore" and yield "high", which is 4 on the version 9 scale.
            Dim ref() As String = CStr(area("ref")).Split(New Char() {"_"c})
            If ref.Length <> 5 Then Continue For   'the area id must contain 5 parts divided by "_": bgs,s_<region_name>_<ware_id>_<yield_value>_<index>
            Dim areaRegion As String = ref(0) & "_" & ref(1)  'region id included in area id
            Dim areaWare As String = ref(2)          'ware id included in area id
            Dim areaYield As String = ref(3)          'region yield included in area id
            Dim areaIndex As String = ref(4)          'index of resource area region
            If areaWare <> wareId Then Continue For
            ' Only the yield part is used; the region and index parts are read but take no part in
            ' the result.
            Dim yieldValue As Integer = GetRegionYieldValue(areaYield)
            If value < yieldValue Then
                value = yieldValue
            End If
        Next

        Return value

    End Function

    ''' <summary>
    ''' Sets the tooltip text and colour for a yield level: 0–2 grey, 3 black, 4–6 green.
    ''' </summary>
    Private Sub SetRegionYieldValueParams(ByVal yield As Integer, ByRef text As String, ByRef color As Color)
        Select Case yield
            Case 0
                text = Languages.GetText("{1001,2851}")  'lowest
                color = Color.Gray

            Case 1
                text = Languages.GetText("{1001,2852}")  'very low
                color = Color.Gray

            Case 2
                text = Languages.GetText("{1001,2853}")  'low
                color = Color.Gray

            Case 3
                text = Languages.GetText("{1001,2854}")  'medium
                color = Color.Black

            Case 4
                text = Languages.GetText("{1001,2855}")
                color = Color.Green

            Case 5
                text = Languages.GetText("{1001,2856}")
                color = Color.Green

            Case 6
                text = Languages.GetText("{1001,2857}")
                color = Color.Green

            ' Any value outside 0–6 is shown as unknown in red.
            Case Else
                text = "* unknown *"
                color = Color.Red

        End Select
    End Sub

    ''' <summary>
    ''' Only the XZ projections are intersected; RectangleF.Intersect returns Empty when the two do
    ''' not overlap, as does a Nothing argument.
    ''' </summary>
    Public Function RegionToSectorProjection(ByVal sector As xml_node, ByVal region As xml_node) As RectangleF
        'returns region intersection projection with a sector rectangle
        If sector Is Nothing Or region Is Nothing Then Return Nothing

        Dim sectorRect1, sectorRect2, sectorRect3 As RectangleF
        Dim regionRect1, regionRect2, regionRect3 As RectangleF

        'get sector projections
        GetSectorProjections(sector, sectorRect1, sectorRect2, sectorRect3)

        'get region projections
        GetRegionProjections(region, regionRect1, regionRect2, regionRect3)

        'get sector intersection with region 
        Return RectangleF.Intersect(regionRect1, sectorRect1)

    End Function

    Public Function SectorIntersectRegion(ByVal sector As xml_node, ByVal region As xml_node) As Boolean
        'returns True if the region and sector intersect
        Dim result As Boolean = False
        If sector Is Nothing Or region Is Nothing Then Return result

        Dim sectorRect1 As RectangleF
        Dim sectorRect2 As RectangleF
        Dim sectorRect3 As RectangleF
        Dim regionRect1 As RectangleF
        Dim regionRect2 As RectangleF
        Dim regionRect3 As RectangleF

        'get sector and region projections on coordinates planes
        GetSectorProjections(sector, sectorRect1, sectorRect2, sectorRect3)
        ' The region counts as intersecting only if its projections overlap the sector's on all
        ' three planes, and rectangles that only touch give an empty, not counted, intersection.
        GetRegionProjections(region, regionRect1, regionRect2, regionRect3)

        'determine whether the region and sector intersect
        If Not RectangleF.Intersect(regionRect1, sectorRect1).IsEmpty And Not RectangleF.Intersect(regionRect2, sectorRect2).IsEmpty And Not RectangleF.Intersect(regionRect3, sectorRect3).IsEmpty Then
            result = True
        End If

        Return result

    End Function

    ''' <summary>
    ''' Each projection is a box of the module's sector extents centred on the sector offset, e.g.
    ''' offset x=100000 and width 200000 give a left edge of 0; with a Nothing sector the ByRef
    ''' rectangles are left unchanged.
    ''' </summary>
    Public Sub GetSectorProjections(ByVal sector As xml_node,
                                ByRef sectorRectXZ As RectangleF,
                                ByRef sectorRectXY As RectangleF,
                                ByRef sectorRectYZ As RectangleF)

        'returns sector projections on coordinate planes
        If sector Is Nothing Then Return
        Dim sectorOffsetX As Long = sector("offset.position.x")
        Dim sectorOffsetY As Long = sector("offset.position.y")
        Dim sectorOffsetZ As Long = sector("offset.position.z")

        sectorRectXZ = New Rectangle(sectorOffsetX - sectorMaxWidth / 2, sectorOffsetZ - sectorMaxHeight / 2, sectorMaxWidth, sectorMaxHeight)
        sectorRectXY = New Rectangle(sectorOffsetX - sectorMaxWidth / 2, sectorOffsetY - sectorMaxLength / 2, sectorMaxWidth, sectorMaxLength)
        sectorRectYZ = New Rectangle(sectorOffsetY - sectorMaxLength / 2, sectorOffsetZ - sectorMaxHeight / 2, sectorMaxLength, sectorMaxHeight)

    End Sub

    ''' <summary>
    ''' Each projection is the union of the projections of all the region's boundaries; with no
    ''' boundaries all three stay Empty.
    ''' </summary>
    Public Sub GetRegionProjections(ByVal region As xml_node,
                                ByRef regionRectXZ As RectangleF,
                                ByRef regionRectXY As RectangleF,
                                ByRef regionRectYZ As RectangleF)

        'returns region projections on coordinate planes
        If region Is Nothing Then Return
        Dim regionOffsetX As Long = region("offset.position.x")
        Dim regionOffsetY As Long = region("offset.position.y")
        Dim regionOffsetZ As Long = region("offset.position.z")
        ' Cosine of the rotation in degrees, passed on so each boundary projection can be scaled
        ' the same way as the paths in GetRegionPathsCollection.
        Dim rotationCosine As Single = Math.Cos(region("rotation") * 0.017453292519943295)
        Dim regionObjects As Collection = GetRegionBoundaries(region)
        regionRectXZ = RectangleF.Empty
        regionRectXY = RectangleF.Empty
        regionRectYZ = RectangleF.Empty
        Dim done As Boolean = False

        For Each boundary As xml_node In regionObjects
            Dim rectXZ, rectXY, rectYZ As RectangleF
            rectXZ = RectangleF.Empty
            rectXY = RectangleF.Empty
            rectYZ = RectangleF.Empty
            GetRegionBoundaryProjections(regionOffsetX, regionOffsetY, regionOffsetZ, rotationCosine, boundary, rectXZ, rectXY, rectYZ)
            ' The first boundary is taken as it stands because a union with Empty would stretch to
            ' the origin, e.g. Empty with (10, 10, 5, 5) gives (0, 0, 15, 15).
            If Not done Then
                regionRectXZ = rectXZ
                regionRectXY = rectXY
                regionRectYZ = rectYZ
                done = True
            Else
                ' Later boundaries widen the running bounding box on each plane.
                regionRectXZ = RectangleF.Union(regionRectXZ, rectXZ)
                regionRectXY = RectangleF.Union(regionRectXY, rectXY)
                regionRectYZ = RectangleF.Union(regionRectYZ, rectYZ)
            End If
        Next

    End Sub

End Module
