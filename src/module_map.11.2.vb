' Turns XML region nodes into 2D bounding rectangles on the XZ, XY and YZ planes, and turns a
' quaternion into a flat direction vector. GetRegionProjections reads the region offset and a
' rotation-derived scale factor, gets the boundary nodes from GetRegionBoundaries, and passes each
' one to GetRegionBoundaryProjections. It then merges the per-boundary rectangles into one
' rectangle per plane. Splinetube boundaries first go through GetRegionSplinetubeData, which
' builds aligned point arrays that are fitted with curves and measured.
Partial Module module_map

    ''' <summary>
    ''' Each instance gets its own three collections, created empty.
    ''' </summary>
    Public Class MapGlobalParams
        Public Jumpgates As Collection = New Collection
        Public Zonehighways As Collection = New Collection
        Public Sechighways As Collection = New Collection
    End Class

    Public Class Vector3
        Public x As Single
        Public y As Single
        Public z As Single

        Public Sub New(Optional x As Single = 0.0F, Optional y As Single = 0.0F, Optional z As Single = 0.0F)
            Me.x = x
            Me.y = y
            Me.z = z
        End Sub
    End Class

    Public Class Quaternion
        Public qx As Double
        Public qy As Double
        Public qz As Double
        Public qw As Double

        ''' <summary>
        ''' A missing node gives all four components as zero, and no XML is read.
        ''' </summary>
        Public Sub New(ref_quaternion As xml_node)
            If ref_quaternion Is Nothing Then
                Me.qx = 0
                Me.qy = 0
                Me.qz = 0
                Me.qw = 0
                Return
            End If

            Me.qx = CDbl(ref_quaternion("qx"))
            Me.qy = CDbl(ref_quaternion("qy"))
            Me.qz = CDbl(ref_quaternion("qz"))
            Me.qw = CDbl(ref_quaternion("qw"))
        End Sub

        ''' <summary>
        ''' The Single arguments are widened into the Double fields.
        ''' </summary>
        Public Sub New(qx As Single, qy As Single, qz As Single, qw As Single)
            Me.qx = qx
            Me.qy = qy
            Me.qz = qz
            Me.qw = qw
        End Sub

        'This function adapted from http://answers.unity3d.com/questions/11363/converting-matrix4x4-to-quaternion-vector3.html
        Public Function GetMapVector() As Vector3
            ' The squares are stored as Single, so the Double components lose precision here. For
            ' a unit quaternion, mag adds up to 1.
            Dim sqw As Single = Me.qw * Me.qw
            Dim sqx As Single = Me.qx * Me.qx
            Dim sqy As Single = Me.qy * Me.qy
            Dim sqz As Single = Me.qz * Me.qz
            Dim mag As Single = sqx + sqy + sqz + sqw
            ' This is the value tested for the two near-singular cases. The thresholds scale with
            ' mag, so a quaternion that is not normalised is judged by its proportions.
            Dim xy As Single = (Me.qx * Me.qw) - (Me.qy * Me.qz)
            Dim euler As New Vector3(0, 0, 0)

            ' Near the positive singularity, x is pinned to pi/2 rounded to 5 places (1.5708), y
            ' comes from one atan2, and z is zeroed.
            If xy > 0.4995F * mag Then
                euler.y = Math.Round(2 * Math.Atan2(Me.qy, Me.qx), 5)
                euler.x = Math.Round(Math.PI / 2, 5)
                euler.z = 0
            ElseIf xy < (-0.4995F * mag) Then
                euler.y = Math.Round(-2 * Math.Atan2(Me.qy, Me.qx), 5)
                euler.x = Math.Round(-Math.PI / 2, 5)
                euler.z = 0
            Else
                ' The copy sends each component through CSng, so the general formulas work on
                ' single-precision values.
                Dim tmp As New Quaternion(CSng(Me.qx), CSng(Me.qy), CSng(Me.qz), CSng(Me.qw))
                ' Each argument is rounded to 6 places. A value such as 1.0000001 becomes 1.0, so
                ' Asin below gets no argument past ±1, which would give NaN.
                euler.y = Math.Atan2(Math.Round(2 * tmp.qx * tmp.qw + 2 * tmp.qy * tmp.qz, 6), Math.Round(1 - 2 * (tmp.qz * tmp.qz + tmp.qw * tmp.qw), 6))
                euler.x = Math.Asin(Math.Round(2 * (tmp.qx * tmp.qz - tmp.qw * tmp.qy), 6))
                euler.z = Math.Atan2(Math.Round(2 * tmp.qx * tmp.qy + 2 * tmp.qz * tmp.qw, 6), Math.Round(1 - 2 * (tmp.qy * tmp.qy + tmp.qz * tmp.qz), 6))
            End If

            ' Only the sum of x and y, together with z, shape the result. Worked example with
            ' identity (0,0,0,1): y = Atan2(0,-1) = pi, x = 0, z = 0, so a = pi and the vector is
            ' (0,0,-1) once the tiny sine term rounds to 0.
            Dim a As Single = (euler.x + euler.y)
            Dim b As Single = euler.z
            Dim v As New Vector3(0.0F, 0.0F, 1.0F)
            v.x = Math.Round(-Math.Sin(a) * Math.Cos(b), 6)
            ' The vector always lies in the XZ plane. Its length is 1 only when b is 0.
            v.y = 0.0F
            v.z = Math.Round(Math.Cos(a), 6)

            Return v
        End Function
    End Class

    ''' <summary>
    ''' The three rectangles are ByRef outputs. A missing region returns at once and leaves the
    ''' caller's values untouched.
    ''' </summary>
    Public Sub GetRegionProjections(region As xml_node, ByRef regionRectXZ As RectangleF, ByRef regionRectXY As RectangleF, ByRef regionRectYZ As RectangleF)
        If region Is Nothing Then Return

        ' CLng rounds each offset to the nearest whole number, with ties going to even.
        Dim regionX As Long = CLng(region("offset.position.x"))
        Dim regionY As Long = CLng(region("offset.position.y"))
        Dim regionZ As Long = CLng(region("offset.position.z"))
        ' The rotation is read in degrees, and its cosine becomes a scale factor for every
        ' boundary size. For example, 60 gives 0.5, so a radius of 1000 becomes 500.
        Dim regionRotation As Single = Math.Cos(region("rotation") * (Math.PI / 180))
        Dim boundaries As Collection = GetRegionBoundaries(region)

        regionRectXZ = New RectangleF
        regionRectXY = New RectangleF
        regionRectYZ = New RectangleF
        ' The first boundary is assigned rather than unioned. A union with the empty starting
        ' rectangle would stretch the bounds to include the origin. With no boundaries, all three
        ' outputs stay empty rectangles.
        Dim first As Boolean = False

        For Each boundary As xml_node In boundaries
            Dim tempRectXZ As New RectangleF
            Dim tempRectXY As New RectangleF
            Dim tempRectYZ As New RectangleF

            GetRegionBoundaryProjections(regionX, regionY, regionZ, regionRotation, boundary, tempRectXZ, tempRectXY, tempRectYZ)

            If first = False Then
                regionRectXZ = tempRectXZ
                regionRectXY = tempRectXY
                regionRectYZ = tempRectYZ
                first = True
            Else
                regionRectXZ = RectangleF.Union(regionRectXZ, tempRectXZ)
                regionRectXY = RectangleF.Union(regionRectXY, tempRectXY)
                regionRectYZ = RectangleF.Union(regionRectYZ, tempRectYZ)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A "boundaries" node wins over a single "boundary" node. If neither exists, the empty
    ''' collection is returned.
    ''' </summary>
    Public Function GetRegionBoundaries(region As xml_node) As Collection
        Dim boundaries As New Collection

        If region("boundaries") IsNot Nothing Then
            For Each boundary As xml_node In region("boundaries").Nodes
                boundaries.Add(boundary)
            Next
        ElseIf region("boundary") IsNot Nothing Then
            boundaries.Add(region("boundary"))
        End If

        Return boundaries
    End Function

    Private Sub GetRegionBoundaryProjections(regionX As Long, regionY As Long, regionZ As Long, regionRotation As Single, boundary As xml_node, ByRef regionRectXZ As RectangleF, ByRef regionRectXY As RectangleF, ByRef regionRectYZ As RectangleF)
        Dim inverted As Boolean = If(boundary("invert") = True, True, False)

        ' A class not listed here leaves the ByRef rectangles as the caller passed them.
        Select Case boundary("class")
            Case "sphere"
                ' The radius is scaled, then rounded to Long. Each plane gets a square of side 2r
                ' around the offset. Example: r 1000 with factor 1 at offset x 5000 gives XZ X
                ' from 4000, width 2000.
                Dim rxz As Long = CLng(boundary("size.r") * regionRotation)
                regionRectXZ = New RectangleF(regionX - rxz, regionZ - rxz, rxz * 2, rxz * 2)
                regionRectXY = New RectangleF(regionX - rxz, regionY - rxz, rxz * 2, rxz * 2)
                regionRectYZ = New RectangleF(regionY - rxz, regionZ - rxz, rxz * 2, rxz * 2)
            Case "cylinder"
                Dim rxz As Long = CLng(boundary("size.r") * regionRotation)
                ' The radius bounds the XZ circle. The linear size runs along Y, centred on the
                ' offset, so linear 400 spans y-200 to y+200.
                Dim szy As Long = CLng(boundary("size.linear") * regionRotation)
                regionRectXZ = New RectangleF(regionX - rxz, regionZ - rxz, rxz * 2, rxz * 2)
                regionRectXY = New RectangleF(CSng(regionX - rxz), CSng(regionY - (szy / 2)), CSng(rxz * 2), CSng(szy))
                regionRectYZ = New RectangleF(CSng(regionY - (szy / 2)), CSng(regionZ - rxz), CSng(szy), CSng(rxz * 2))
            Case "box"
                ' The sizes are used as half-extents, since each rectangle is twice the size on
                ' every side of the offset.
                Dim sx As Long = CLng(boundary("size.x") * regionRotation)
                Dim sy As Long = CLng(boundary("size.y") * regionRotation)
                Dim sz As Long = CLng(boundary("size.z") * regionRotation)
                regionRectXZ = New RectangleF(regionX - sx, regionZ - sz, sx * 2, sz * 2)
                regionRectXY = New RectangleF(regionX - sx, regionY - sy, sx * 2, sy * 2)
                regionRectYZ = New RectangleF(regionY - sy, regionZ - sz, sy * 2, sz * 2)
            Case "splinetube"
                Dim r As Long = 0
                Dim pointsXZ() As PointF = {}
                Dim pointsXY() As PointF = {}
                Dim pointsYZ() As PointF = {}
                GetRegionSplinetubeData(regionX, regionY, regionZ, regionRotation, boundary, r, pointsXZ, pointsXY, pointsYZ)

                Dim externalPath As Drawing2D.GraphicsPath
                externalPath = New Drawing2D.GraphicsPath
                ' The curve is a cardinal spline through the points and can bulge past them. Its
                ' bounds are then grown by the tube radius on every side.
                externalPath.AddCurve(pointsXZ)
                regionRectXZ = externalPath.GetBounds()
                externalPath.Dispose()
                regionRectXZ.Inflate(r, r)

                Dim internalPath As Drawing2D.GraphicsPath
                internalPath = New Drawing2D.GraphicsPath
                internalPath.AddCurve(pointsXY)
                regionRectXY = internalPath.GetBounds()
                internalPath.Dispose()
                regionRectXY.Inflate(r, r)

                Dim internalPath2 As Drawing2D.GraphicsPath
                internalPath2 = New Drawing2D.GraphicsPath
                internalPath2.AddCurve(pointsYZ)
                regionRectYZ = internalPath2.GetBounds()
                internalPath2.Dispose()
                regionRectYZ.Inflate(r, r)
        End Select

        Return
    End Sub

    ' "points" node for isolating and scaling the point based data
    ' r is "size"."r" node
    ' pointsXZ: will be used for left-right, and front-back views and project the same points based off that rect
    ' pointsXY: will be used for left-right, bottom-up, and planar-cross-section views as well
    ' pointsYZ: will be used for front-back, bottom-up, and planar-cross-section views as well
    Private Sub GetRegionSplinetubeData(regionX As Long, regionY As Long, regionZ As Long, regionRotation As Single, boundary As xml_node, ByRef r As Long, ByRef pointsXZ() As PointF, ByRef pointsXY() As PointF, ByRef pointsYZ() As PointF)
        ' The outputs are reset, so anything the caller passes in is discarded.
        r = 0
        pointsXZ = {}
        pointsXY = {}
        pointsYZ = {}

        For Each node As xml_node In boundary.Nodes
            ' A later "size" node overwrites an earlier one. Every other child is taken as a point
            ' with x, y and z attributes.
            If node.Name = "size" Then
                r = CLng(node("r"))
            Else
                ' Each point grows all three arrays by one, which keeps their indices aligned.
                ' Example: point (100,0,-50) at offset (1000,0,2000) with factor 1 gives XZ
                ' (1100,1950).
                ReDim Preserve pointsXZ(pointsXZ.Length)
                pointsXZ(pointsXZ.Length - 1).X = regionX + (node("x") * regionRotation)
                pointsXZ(pointsXZ.Length - 1).Y = regionZ + (node("z") * regionRotation)

                ReDim Preserve pointsXY(pointsXY.Length)
                pointsXY(pointsXY.Length - 1).X = regionX + (node("x") * regionRotation)
                pointsXY(pointsXY.Length - 1).Y = regionY + (node("y") * regionRotation)

                ReDim Preserve pointsYZ(pointsYZ.Length)
                pointsYZ(pointsYZ.Length - 1).X = regionY + (node("y") * regionRotation)
                pointsYZ(pointsYZ.Length - 1).Y = regionZ + (node("z") * regionRotation)
            End If
        Next
    End Sub

End Module
