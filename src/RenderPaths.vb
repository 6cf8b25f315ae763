Imports System.Drawing.Drawing2D
Imports System.Math

Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' Render objects
    ''' </summary>
    Private Class RenderSign
        ''' <summary>
        ''' The icon to draw; NONE makes Paint do nothing.
        ''' </summary>
        Private Sign As uiSTYLES_STATE_ICON
        Private RectPaint As Rectangle
        ''' <summary>
        ''' Zero means no scaling; otherwise the Graphics is scaled by this factor, and RectPaint is
        ''' in the scaled coordinate space.
        ''' </summary>
        Private ScaleFactor As Single

        Public Sub New(sign As uiSTYLES_STATE_ICON, rectPaint As Rectangle, scaleFactor As Single)
            Me.Sign = sign
            Me.RectPaint = rectPaint
            Me.ScaleFactor = scaleFactor
        End Sub

        ''' <summary>
        ''' Draws the state icon shifted by the current pan offset and, when highlighted, moved down
        ''' and right by mHighlightRectValue.
        ''' </summary>
        Public Sub Paint(g As Graphics, Optional highlighted As Boolean = False)
            If Sign = uiSTYLES_STATE_ICON.NONE Then Exit Sub

            Dim rect As Rectangle = Me.RectPaint
            If Me.ScaleFactor = 0 Then
                rect.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)
            Else
                ' The offset is divided because ScaleTransform multiplies coordinates afterwards.
                ' For example, factor 2 and a 10 px pan give an offset of 5, which lands 10 screen
                ' pixels away, so the icon moves with the map.
                rect.Offset(mMouseMoveOffsetX / ScaleFactor, mMouseMoveOffsetY / ScaleFactor)
            End If

            If highlighted Then
                rect.X += mHighlightRectValue
                rect.Y += mHighlightRectValue
            End If

            ' A Single converts to Boolean as nonzero, so the transform is applied only when a
            ' factor is set.
            If ScaleFactor Then g.ScaleTransform(ScaleFactor, ScaleFactor)

            uiDRAW_StateIcon(Me.Sign, g, rect, Color.Transparent)

            ' ResetTransform clears the whole transform, so whenever a factor is set, any
            ' transform on g from before Paint is also gone afterwards.
            If ScaleFactor Then g.ResetTransform()

        End Sub

        ''' <summary>
        ''' Holds no disposable resources; it exists so containers can call Dispose on every render
        ''' object in the same way.
        ''' </summary>
        Public Sub Dispose()

        End Sub

    End Class
    ''' <summary>
    ''' A vector image placed on the map. It is recolored and optionally highlighted according to
    ''' the tracked sector or sector object.
    ''' </summary>
    Private Class RenderSvg
        Private SvgId As String
        Private RectPaint As Rectangle
        Private Angle As Single
        Private ForeColor As Color
        Private ConstColors() As String
        ''' <summary>
        ''' When True, Paint dims or emphasizes the image by tracking state; the containers read
        ''' this flag to decide whether the paint result updates their Highlighted field.
        ''' </summary>
        Public UseHighlight As Boolean
        Private Tag As String

        Public Sub New(svgId As String, rectPaint As Rectangle, angle As Single, foreColor As Color,
                       Optional useHighlight As Boolean = False,
                       Optional constColors() As String = Nothing,
                       Optional tag As String = Nothing)
            Me.SvgId = svgId
            Me.RectPaint = rectPaint
            Me.Angle = angle
            Me.ForeColor = foreColor
            Me.UseHighlight = useHighlight
            Me.ConstColors = constColors
            Me.Tag = tag
        End Sub

        ''' <summary>
        ''' Returns True only when the image was drawn highlighted. Object mode (trackedSectorObject
        ''' given) grows the image and paints it Wheat if it is the tracked object. Sector mode
        ''' draws it opaque for the tracked sector. Images outside the clip return Nothing, which
        ''' reads as False for a Boolean.
        ''' </summary>
        Public Function Paint(g As Graphics,
                              Optional trackedSector As String = Nothing,
                              Optional trackedSectorObject As String = Nothing) As Boolean

            Dim rect As Rectangle = Me.RectPaint
            Dim svgImage As svg = SVGImages(Me.SvgId)
            Dim paintColor As Color = Me.ForeColor
            Dim applyHighlight As Boolean = False
            Dim highLighted As Boolean = False

            If UseHighlight Then

                applyHighlight = True
                If trackedSectorObject IsNot Nothing Then
                    If mTrackedSectorObject IsNot Nothing Then
                        If mTrackedSectorObject = trackedSectorObject Then
                            ' Grows the rect by mHighlightRectValue on every side; with a value of
                            ' 3, a 20x20 rect at (10,10) becomes 26x26 at (7,7).
                            rect.X -= mHighlightRectValue
                            rect.Y -= mHighlightRectValue
                            rect.Width += mHighlightRectValue + mHighlightRectValue
                            rect.Height += mHighlightRectValue + mHighlightRectValue

                            paintColor = Color.Wheat
                            highLighted = True
                        End If
                    End If

                Else
                    If trackedSector IsNot Nothing And mTrackedSector IsNot Nothing AndAlso mTrackedSector = trackedSector Then
                        ' Forces full opacity on the stored color for the tracked sector.
                        paintColor = Color.FromArgb(255, ForeColor)
                        highLighted = True
                    Else
                        ' Images of other sectors, and all images when nothing is tracked, are
                        ' faded to alpha 25 rather than hidden.
                        paintColor = Color.FromArgb(25, ForeColor)
                    End If
                End If
            End If


            If Me.Tag = "relocated_station" Then
                ' The relocated station follows the mouse: its rect is centered on mMouseLocation
                ' before the pan offset is added.
                rect.Location = New Point(mMouseLocation.X - (rect.Width / 2), mMouseLocation.Y - (rect.Height / 2))
            End If

            ' Every image follows panning, and the clip test uses the shifted rect.
            rect.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)
            If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then Return Nothing

            uiDRAW_SVG(True, svgImage, ImageLayout.Zoom, g, rect,
                               Color.Transparent,
                               paintColor,
                               applyHighlight,
                               Me.ConstColors,
                               Me.Angle)

            Return highLighted
        End Function


        Public Sub Dispose()

        End Sub
    End Class
    ''' <summary>
    ''' Groups the images and signs of one sector and paints them in insertion order, recording
    ''' whether the sector's highlight images were drawn highlighted.
    ''' </summary>
    Private Class RenderSector
        Private SectorName As String
        Private RenderedObjects As Collection
        Public Highlighted As Boolean

        Public Sub New(sectorName As String)
            Me.SectorName = sectorName
            Me.RenderedObjects = New Collection
            Me.Highlighted = False
        End Sub

        Public Sub AddSvgImage(svgId As String, rectPaint As Rectangle, angle As Single, foreColor As Color,
                                     Optional useHighlight As Boolean = False,
                                     Optional constColors() As String = Nothing)
            Dim renderObject As New RenderSvg(svgId, rectPaint, angle, foreColor, useHighlight, constColors)
            Me.RenderedObjects.Add(renderObject)
        End Sub

        Public Sub addSign(sign As uiSTYLES_STATE_ICON, rectPaint As Rectangle, scaleFactor As Single)
            Dim renderObject As New RenderSign(sign, rectPaint, scaleFactor)
            Me.RenderedObjects.Add(renderObject)
        End Sub

        Public Sub Paint(g As Graphics)
            Dim isHighlighted As Boolean = False

            For Each rO In Me.RenderedObjects
                If TypeOf (rO) Is RenderSvg Then
                    Dim ro2 As RenderSvg = CType(rO, RenderSvg)
                    ' The sector name is passed as trackedSector, which puts each image in sector
                    ' mode.
                    isHighlighted = ro2.Paint(g, SectorName)
                    ' Only highlight-using images update Highlighted, and the last one painted
                    ' decides the final value.
                    If ro2.UseHighlight Then Me.Highlighted = isHighlighted
                ElseIf TypeOf (rO) Is RenderSign Then
                    Dim ro2 As RenderSign = CType(rO, RenderSign)
                    ro2.Paint(g)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Each item is disposed through late binding. The collection is then cleared and set to
        ''' Nothing, so the sector cannot be painted or added to afterwards.
        ''' </summary>
        Public Sub Dispose()
            For Each rO In Me.RenderedObjects
                rO.Dispose()
            Next

            Me.RenderedObjects.Clear()
            Me.RenderedObjects = Nothing
        End Sub
    End Class
    ''' <summary>
    ''' Groups the images, signs and paths of one map object, identified by ObjectId, and paints
    ''' them with object-level highlighting.
    ''' </summary>
    Private Class RenderSectorObject
        Public ObjectId As String
        Private RenderedObjects As Collection
        Public HaveHighlightObjects As Boolean
        Public Highlighted As Boolean

        Public Sub New(objectId As String)
            Me.ObjectId = objectId
            Me.RenderedObjects = New Collection
            Me.HaveHighlightObjects = False
            Me.Highlighted = False
        End Sub

        Public Sub AddSvgImage(svgId As String, rectPaint As Rectangle, angle As Single, foreColor As Color,
                                     Optional useHighlight As Boolean = False,
                                     Optional constColors() As String = Nothing)
            Dim renderObject As New RenderSvg(svgId, rectPaint, angle, foreColor, useHighlight, constColors)
            Me.RenderedObjects.Add(renderObject)
            ' Records that at least one image responds to tracking; once set, the flag is never
            ' cleared.
            If useHighlight Then Me.HaveHighlightObjects = True
        End Sub

        Public Sub addSign(sign As uiSTYLES_STATE_ICON, rectPaint As Rectangle, scaleFactor As Single)
            Dim renderObject As New RenderSign(sign, rectPaint, scaleFactor)
            Me.RenderedObjects.Add(renderObject)
        End Sub

        ''' <summary>
        ''' Paths added here carry no tag and no clip rect, so RenderPath.Paint both fills and
        ''' outlines them in its default branch.
        ''' </summary>
        Public Sub AddPath(pen As Pen, path As GraphicsPath, Optional objectId As String = Nothing)
            Dim renderObject As New RenderPath(pen, path, objectId)
            Me.RenderedObjects.Add(renderObject)
        End Sub

        Public Sub Paint(g As Graphics)
            Dim isHighlighted As Boolean = False

            For Each rO In Me.RenderedObjects

                If TypeOf (rO) Is RenderSvg Then
                    Dim ro2 As RenderSvg = CType(rO, RenderSvg)
                    ' ObjectId is passed as trackedSectorObject, which puts each image in object
                    ' mode.
                    isHighlighted = ro2.Paint(g, , ObjectId)
                    If ro2.UseHighlight Then Me.Highlighted = isHighlighted
                ElseIf TypeOf (rO) Is RenderPath Then
                    ' Paths are skipped while the map is being dragged; Or on the two integer
                    ' offsets is nonzero when either one is.
                    If mMouseMoveOffsetX Or mMouseMoveOffsetY Then Continue For

                    ' path defined as object
                    Dim ro2 As RenderPath = CType(rO, RenderPath)
                    ro2.Paint(g)
                ElseIf TypeOf (rO) Is RenderSign Then
                    Dim ro2 As RenderSign = CType(rO, RenderSign)
                    ' Signs use Highlighted as it stands at this point. A sign listed after the
                    ' highlight image follows this pass's state, while one listed before it uses
                    ' the previous paint's state.
                    ro2.Paint(g, Me.Highlighted)
                End If
            Next
        End Sub

        Public Sub Dispose()
            For Each rO In Me.RenderedObjects
                rO.Dispose()
            Next

            Me.RenderedObjects.Clear()
            Me.RenderedObjects = Nothing
        End Sub
    End Class
    ''' <summary>
    ''' A text label at a fixed map position, drawn in WhiteSmoke and shifted by the pan offset.
    ''' </summary>
    Private Class RenderString
        Private Text As String
        Private RectPaint As RectangleF
        Private Font As Font
        Private StringFormat As StringFormat
        Public Sub New(text As String, rectPaint As RectangleF, font As Font, stringFormat As StringFormat)
            Me.Text = text
            Me.RectPaint = rectPaint
            Me.Font = font
            Me.StringFormat = stringFormat
        End Sub

        Public Sub Paint(g As Graphics)

            Dim rect As RectangleF = Me.RectPaint
            rect.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)

            ' Labels outside the visible clip are skipped before any brush is created.
            If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then Exit Sub

            Dim brush As SolidBrush = Nothing
            brush = New SolidBrush(Color.WhiteSmoke)
            g.DrawString(Me.Text, Me.Font, brush, rect, Me.StringFormat)
            brush.Dispose()

        End Sub

        Public Sub Dispose()

            ' Only drops the references; the Font and StringFormat themselves are not disposed
            ' here.
            Me.Font = Nothing
            Me.StringFormat = Nothing

        End Sub

    End Class
    Private Class RenderStrings
        Public Content As List(Of RenderString)
        Public Sub New()
            Me.Content = New List(Of RenderString)
        End Sub

        Public Sub AddString(text As String, rectPaint As RectangleF, font As Font, stringFormat As StringFormat)
            Me.Content.Add(New RenderString(text, rectPaint, font, stringFormat))
        End Sub


        Public Sub Paint(g As Graphics)

            For Each l_String As RenderString In Me.Content
                l_String.Paint(g)
            Next

        End Sub

        Public Sub Dispose()

            For Each l_String As RenderString In Me.Content
                l_String.Dispose()
            Next

            Me.Content.Clear()
            Me.Content = Nothing

        End Sub

    End Class
    ''' <summary>
    ''' A vector shape such as a region, highway, border or target marker. Tag selects how it is
    ''' drawn, and ObjectId lets the tracked object be enlarged and recolored.
    ''' </summary>
    Private Class RenderPath
        Private Pen As Pen
        Private Path As GraphicsPath
        Private Tag As String
        Public ObjectId As String
        Private ClipRect As Rectangle

        Public Sub New(pen As Pen, path As GraphicsPath, Optional objectId As String = Nothing, Optional tag As String = Nothing, Optional clipRect As Rectangle = Nothing)
            ' The pen and path are cloned, so this object owns its own copies; Dispose frees those
            ' clones, and the caller keeps and frees the originals.
            Me.Pen = pen.Clone
            Me.Path = path.Clone
            Me.ObjectId = objectId
            Me.Tag = tag
            Me.ClipRect = clipRect
        End Sub

        Public Sub Paint(g As Graphics)
            ' A fresh clone is used on every paint, so scaling and panning never build up in the
            ' stored path.
            Dim paintPath As GraphicsPath = Me.Path.Clone
            paintPath.FillMode = FillMode.Winding

            Dim transform As New Matrix
            Dim paintPen As Pen = Me.Pen.Clone

            Dim brush As SolidBrush
            ' For a hatch pen, the fill uses the hatch background color; otherwise it uses the pen
            ' color.
            If paintPen.PenType = PenType.HatchFill Then
                Dim hBrush As HatchBrush = CType(paintPen.Brush, HatchBrush)
                brush = New SolidBrush(hBrush.BackgroundColor)
                hBrush.Dispose()
            Else
                brush = New SolidBrush(paintPen.Color)
            End If

            If ObjectId IsNot Nothing Then
                If mTrackedSectorObject = ObjectId Then
                    brush.Color = Color.Wheat
                    paintPen.Color = Color.Wheat
                    Dim scale As Single = 2
                    ' The tracked path is doubled around the origin and then moved back so its
                    ' center stays put. For example, bounds X 10, width 4 become X 20, width 8;
                    ' the shift is (10 - 20) + (4 - 8) / 2 = -12, giving X 8, width 8, centered on
                    ' 12 as before.
                    transform.Scale(scale, scale)
                    paintPath.Transform(transform)
                    transform.Reset()
                    transform.Translate((Me.Path.GetBounds.X - paintPath.GetBounds.Left) + ((Me.Path.GetBounds.Width - paintPath.GetBounds.Width) / 2),
                                     (Me.Path.GetBounds.Y - paintPath.GetBounds.Top) + ((Me.Path.GetBounds.Height - paintPath.GetBounds.Height) / 2))

                    paintPath.Transform(transform)
                    transform.Reset()
                    transform.Translate(mMouseMoveOffsetX, mMouseMoveOffsetY)
                Else
                    transform.Translate(mMouseMoveOffsetX, mMouseMoveOffsetY)
                End If
            Else
                transform.Translate(mMouseMoveOffsetX, mMouseMoveOffsetY)
            End If

            paintPath.Transform(transform)
            ' A horizontal or vertical line has zero width or height, and an empty rectangle never
            ' intersects anything; raising the size to 1 keeps straight lines visible.
            Dim limitSize As RectangleF = paintPath.GetBounds
            If limitSize.Width = 0 Then limitSize.Width = 1
            If limitSize.Height = 0 Then limitSize.Height = 1

            If RectangleF.Intersect(g.VisibleClipBounds, limitSize).IsEmpty = False Then

                Select Case Tag
                    ' Area shapes may be clipped to ClipRect, which follows the pan. A zero-width
                    ' pen means the shape is only filled; otherwise only its outline is drawn.
                    Case "region", "resource_area", "test"
                        Dim clipped As Boolean = False
                        Dim rect As Rectangle = Me.ClipRect
                        If Not rect.IsEmpty Then
                            rect.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)
                            g.SetClip(rect)
                            clipped = True
                        End If
                        If paintPen.Width = 0 Then
                            g.FillPath(brush, paintPath)
                        Else
                            g.DrawPath(paintPen, paintPath)
                        End If
                        If clipped Then
                            ' ResetClip restores an unlimited clip, not whatever clip was set
                            ' before this call.
                            g.ResetClip()
                        End If
                    Case "target_location"
                        g.DrawPath(paintPen, paintPath)
                    Case Else
                        ' color highways to tracked sector                    
                        If Me.Tag IsNot Nothing Then
                            ' Highways whose tag contains the tracked sector id are drawn in
                            ' WhiteSmoke. With guidance on, other non-ring highways are drawn only
                            ' if their bounds meet mTrackedMapRectange, and none are drawn while
                            ' that rect is empty. Ring highways, and all highways when guidance is
                            ' off, are always drawn. Highways are outlined only, never filled.
                            If Me.Tag.Contains("jumphighway") Then
                                If mTrackedSector IsNot Nothing Then
                                    If Me.Tag.Contains(mTrackedSector) Then
                                        paintPen.Color = Color.WhiteSmoke
                                    Else
                                        If mSettingsHighwaysGuidance And Not Me.Tag.Contains("ring") Then
                                            If mTrackedMapRectange.IsEmpty Then GoTo OutOfProcedure
                                            If RectangleF.Intersect(mTrackedMapRectange, limitSize).IsEmpty Then GoTo OutOfProcedure
                                        End If
                                    End If
                                Else
                                    If mSettingsHighwaysGuidance And Not Me.Tag.Contains("ring") Then
                                        If mTrackedMapRectange.IsEmpty = False Then
                                            If RectangleF.Intersect(mTrackedMapRectange, limitSize).IsEmpty Then GoTo OutOfProcedure
                                        Else
                                            GoTo OutOfProcedure
                                        End If
                                    End If
                                End If

                                g.DrawPath(paintPen, paintPath)
                                GoTo OutOfProcedure
                            End If
                        End If

                        ' A system border tagged with the active extension's id is outlined in
                        ' white.
                        If Me.ObjectId = "system_border" Then
                            If Me.Tag IsNot Nothing Then
                                If ActiveExtension IsNot Nothing Then
                                    If ActiveExtension.Id = Me.Tag Then paintPen.Color = Color.White
                                End If
                            End If
                        End If

                        g.FillPath(brush, paintPath)
                        g.DrawPath(paintPen, paintPath)

                End Select

' Every branch, including the GoTo exits, reaches the disposal below of the per-paint pen, brush,
' path clone and matrix.
OutOfProcedure:

            End If
            paintPen.Dispose()
            brush.Dispose()

            paintPath.Dispose()
            transform.Dispose()
        End Sub

        ''' <summary>
        ''' Frees the cloned pen and path; Paint must not be called afterwards.
        ''' </summary>
        Public Sub Dispose()
            Me.Pen.Dispose()
            Me.Path.Dispose()
        End Sub
    End Class
    Partial Private Class RenderPaths
        ''' <summary>
        ''' Holds RenderPath items; the constructor creates the list empty.
        ''' </summary>
        Private Paths As List(Of RenderPath)
        Public Sub New()
            Me.Paths = New List(Of RenderPath)
        End Sub

    End Class
End Class
