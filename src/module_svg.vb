' Parses the embedded svg_images XML resource into a shared collection of svg objects, keyed by
' each image's id, and returns them by id or alias. Load_SVGImages empties SVGImages, then has
' Load_SVG read the markup with an XmlReader. Load_SVG builds one svg per svg element and one
' shape object per recognised child (line, rect, circle, ellipse, polygon, path), keeping them in
' document order. GetSVG reads that collection under a lock, so Load_SVGImages must have run at
' least once before any lookup. The shape classes store attributes, and polygon and path also turn
' their point text into PointF or GraphicsPath data when constructed.
Imports System.IO
Imports System.Xml

Module module_svg

    ''' <summary>
    ''' Load_SVGImages creates this once and later clears it in place, so the object GetSVG locks on
    ''' stays the same across reloads.
    ''' </summary>
    Public SVGImages As Collection


    ''' <summary>
    ''' Returns True when the resource was read to the end and False on any failure. On failure,
    ''' SVGImages keeps whatever images were added before the error.
    ''' </summary>
    Public Function Load_SVGImages()
        If SVGImages Is Nothing Then SVGImages = New Collection
        ' Clearing first lets a second call reload without Collection.Add hitting a duplicate key.
        SVGImages.Clear()
        If Not Load_SVG() Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Any exception inside the Try ends the load with False. This includes a repeated id on Add
    ''' and a quality or smooth value that will not convert.
    ''' </summary>
    Private Function Load_SVG() As Boolean
        Dim readSuccess As Boolean = False
        Try
            'ConformanceLevel setting is set to Document
            Dim xmlSettings As New XmlReaderSettings
            xmlSettings.ConformanceLevel = ConformanceLevel.Document

            'Create new sring reader to parse the content string Definition
            Dim rh As XmlReader = XmlReader.Create(New StringReader(My.Resources.svg_images), xmlSettings)

            ' Positions the reader on the root element. The first Read in the loop moves past it,
            ' so svg elements are looked for among the nodes after the root's start tag.
            rh.MoveToContent()

            'Loop through the xml content for Element Nodes
            While Not rh.EOF
                With rh
                    .Read()
                    'Start loading the Element "svg" node and the data it holds
                    If .IsStartElement Then
                        Select Case .Name
                            Case "svg"
                                ' Val gives 0 when an attribute is absent and reads only leading
                                ' digits, so "24px" becomes 24.
                                Dim s As New svg(.GetAttribute("id"), Val(.GetAttribute("width")), Val(.GetAttribute("height")), .GetAttribute("quality"), .GetAttribute("smooth"), .GetAttribute("alias"))
                                If Not .IsEmptyElement Then
                                    ' Reads children until the reader sits on a node named svg,
                                    ' normally this element's end tag. Children with other names
                                    ' leave e as Nothing and are dropped.
                                    Do
                                        .Read()
                                        If .IsStartElement Then
                                            Dim e As Object = Nothing
                                            Select Case .Name
                                                Case "line" : e = New svg_line(.GetAttribute("stroke"), Val(.GetAttribute("stroke-width")), Val(.GetAttribute("x1")), Val(.GetAttribute("y1")), Val(.GetAttribute("x2")), Val(.GetAttribute("y2")))
                                                Case "rect" : e = New svg_rect(.GetAttribute("fill"), .GetAttribute("stroke"), Val(.GetAttribute("stroke-width")), Val(.GetAttribute("x")), Val(.GetAttribute("y")), Val(.GetAttribute("width")), Val(.GetAttribute("height")))
                                                Case "circle" : e = New svg_circle(.GetAttribute("fill"), .GetAttribute("stroke"), Val(.GetAttribute("stroke-width")), Val(.GetAttribute("cx")), Val(.GetAttribute("cy")), Val(.GetAttribute("r")))
                                                Case "ellipse" : e = New svg_ellipse(.GetAttribute("fill"), .GetAttribute("stroke"), Val(.GetAttribute("stroke-width")), Val(.GetAttribute("cx")), Val(.GetAttribute("cy")), Val(.GetAttribute("rx")), Val(.GetAttribute("ry")))
                                                Case "polygon" : e = New svg_polygon(.GetAttribute("fill"), .GetAttribute("stroke"), Val(.GetAttribute("stroke-width")), .GetAttribute("points"))
                                                Case "path" : e = New svg_path(.GetAttribute("fill"), .GetAttribute("stroke"), Val(.GetAttribute("stroke-width")), .GetAttribute("d"))
                                            End Select
                                            If e IsNot Nothing Then
                                                s.Items.Add(e)
                                            End If
                                        End If
                                    Loop While .Name <> "svg"
                                End If
                                ' A repeated id makes Collection.Add throw, which aborts the whole
                                ' load.
                                SVGImages.Add(s, s.Id)
                            Case Else
                                ' Other elements are skipped whole, so their descendants are never
                                ' taken for images.
                                If Not .IsEmptyElement Then
                                    .Skip()
                                End If
                        End Select
                    End If
                End With
            End While

            rh.Close()

            Return True

        Catch ex As Exception
            readSuccess = False
        End Try
        Return readSuccess
    End Function


    Public Function GetSVG(id As String) As svg

        Dim result As svg = Nothing

        If id Is Nothing Then Return Nothing

        SyncLock SVGImages
            ' The exact key is tried first, and Collection keys match without regard to case.
            ' Otherwise each Ref is tested with String.Contains, a case-sensitive substring test.
            ' For example, id "arrow" matches a Ref of "arrow_up", and the first such image in
            ' load order wins.
            If SVGImages.Contains(id) Then Return SVGImages(id)
            'Need to check the alias
            For Each s As svg In SVGImages
                If Not s.Ref Is Nothing Then
                    If s.Ref.Contains(id) Then
                        Return s
                    End If
                End If
            Next

        End SyncLock

        ' Reached when nothing matches; result is never assigned, so this returns Nothing.
        Return result

    End Function

End Module


''' <summary>
''' One image: canvas size, rendering hints and its shapes in Items, held in source order in a
''' 1-based Collection.
''' </summary>
<Serializable>
Public Class svg

    Public Id As String
    Public Width As Single
    Public Height As Single
    Public Quality As Drawing2D.CompositingQuality
    Public Smooth As Drawing2D.SmoothingMode
    Public Items As Collection
    Public Ref As String


    ''' <summary>
    ''' Items is 1-based, so Items(1) is the first shape. Access to its members is late-bound
    ''' because the Collection holds Object.
    ''' </summary>
    Public ReadOnly Property TrackedPolygon As PointF()
        Get
            'In the SVG Image, the first item MUST be the path or polygon, if not, we return nothing
            If Items Is Nothing OrElse Items.Count = 0 Then Return Nothing

            If TypeOf Items(1) Is svg_path Then
                Return Items(1).Path.PathPoints.Clone
            ElseIf TypeOf Items(1) Is svg_polygon Then
                Return Items(1).Points.Clone
            End If

            Return Nothing
        End Get
    End Property

    Public Sub New(id As String, width As Single, height As Single, quality As String, smooth As String, ref As String)
        Me.Id = id
        Me.Width = width
        Me.Height = height
        Me.Items = New Collection
        Me.Quality = Drawing2D.CompositingQuality.Default
        Me.Smooth = Drawing2D.SmoothingMode.Default

        ' Quality and smooth arrive as attribute text and are converted implicitly to the enums.
        ' Text that cannot be converted throws, and Load_SVG turns that into a failed load. A
        ' missing alias leaves Ref as Nothing.
        If quality IsNot Nothing Then Me.Quality = quality
        If smooth IsNot Nothing Then Me.Smooth = smooth
        If ref IsNot Nothing Then Me.Ref = ref

    End Sub

End Class

''' <summary>
''' Circle attributes as read by Load_SVG: a missing fill or stroke stays Nothing and missing
''' numbers are 0.
''' </summary>
<Serializable>
Public Class svg_circle

    Public Fill As String
    Public Stroke As String
    Public StrokeWidth As Single
    Public CX As Single
    Public CY As Single
    Public R As Single

    Public Sub New(fill As String, stroke As String, strokeWidth As Single, cx As Single, cy As Single, r As Single)
        Me.Fill = fill
        Me.Stroke = stroke
        Me.StrokeWidth = strokeWidth
        Me.CX = cx
        Me.CY = cy
        Me.R = r
    End Sub

End Class


''' <summary>
''' Ellipse attributes, with separate horizontal and vertical radii. Missing numbers arrive as 0.
''' </summary>
<Serializable>
Public Class svg_ellipse

    Public Fill As String
    Public Stroke As String
    Public StrokeWidth As Single
    Public CX As Single
    Public CY As Single
    Public RX As Single
    Public RY As Single

    Public Sub New(fill As String, stroke As String, strokeWidth As Single, cx As Single, cy As Single, rx As Single, ry As Single)
        Me.Fill = fill
        Me.Stroke = stroke
        Me.StrokeWidth = strokeWidth
        Me.CX = cx
        Me.CY = cy
        Me.RX = rx
        Me.RY = ry
    End Sub

End Class


<Serializable>
Public Class svg_line

    ''' <summary>
    ''' Always Nothing: a line has no fill, but uiDRAW_SVG reads Fill of every item.
    ''' </summary>
    Public Fill As String
    Public Stroke As String
    Public StrokeWidth As Single
    Public X1 As Single
    Public Y1 As Single
    Public X2 As Single
    Public Y2 As Single

    Public Sub New(stroke As String, strokeWidth As Single, x1 As Single, y1 As Single, x2 As Single, y2 As Single)
        Me.Stroke = stroke
        Me.StrokeWidth = strokeWidth
        Me.X1 = x1
        Me.Y1 = y1
        Me.X2 = x2
        Me.Y2 = y2
    End Sub

End Class

''' <summary>
''' Parses a points attribute of space-separated "x,y" pairs, so "0,0 10,0 10,5" gives three PointF
''' values. With empty or missing text, Points stays Nothing.
''' </summary>
<Serializable>
Public Class svg_polygon

    Public Fill As String
    Public Stroke As String
    Public StrokeWidth As Single
    Public Points() As PointF

    Public Sub New(fill As String, stroke As String, strokeWidth As Single, pointsStr As String)

        Me.Fill = fill
        Me.Stroke = stroke
        Me.StrokeWidth = strokeWidth

        If pointsStr Is Nothing OrElse pointsStr.Trim.Length = 0 Then Exit Sub

        pointsStr = pointsStr.Trim

        Dim coords() As String = pointsStr.Split(" ")
        Dim i As Integer = 0

        If coords.Length <> 0 Then
            For Each point As String In coords
                Dim s() As String = point.Split(",") ' Format is groups of "x,y"
                ' Val reads each coordinate, so a non-numeric part becomes 0.
                Dim p As New PointF(Val(s(0)), Val(s(1)))
                ReDim Preserve Me.Points(i) ' increase the array size by 1
                Me.Points(i) = p ' store the value
                i += 1
            Next
        End If

    End Sub


End Class

''' <summary>
''' A path element. Its data d holds SVG path commands (M, L, H, V, C, Q, A, Z and their relative
''' forms), which the Svg package's path builder turns into Path. Without data Path stays empty.
''' </summary>
<Serializable>
Public Class svg_path

    Public Fill As String
    Public Stroke As String
    Public StrokeWidth As Single
    Public Path As Drawing2D.GraphicsPath

    Public Sub New(fill As String, stroke As String, strokeWidth As Single, d As String)
        Me.Fill = fill
        Me.Stroke = stroke
        Me.StrokeWidth = strokeWidth
        Me.Path = New Drawing2D.GraphicsPath

        If d Is Nothing OrElse d.Trim.Length = 0 Then Exit Sub

        ' Each segment starts where the one before it ended.
        Dim segments As Global.Svg.Pathing.SvgPathSegmentList = Global.Svg.SvgPathBuilder.Parse(d)
        ' The first segment gets the origin as its current point.
        Dim start As PointF = PointF.Empty
        For Each segment In segments
            start = segment.AddToPath(Me.Path, start, segments)
        Next
    End Sub

End Class

''' <summary>
''' Rectangle attributes as read by Load_SVG: top-left corner plus size, with missing numbers as 0.
''' </summary>
<Serializable>
Public Class svg_rect

    Public Fill As String
    Public Stroke As String
    Public StrokeWidth As Single
    Public X As Single
    Public Y As Single
    Public Width As Single
    Public Height As Single

    Public Sub New(fill As String, stroke As String, strokeWidth As Single, x As Single, y As Single, width As Single, height As Single)
        Me.Fill = fill
        Me.Stroke = stroke
        Me.StrokeWidth = strokeWidth
        Me.X = x
        Me.Y = y
        Me.Width = width
        Me.Height = height
    End Sub

End Class
