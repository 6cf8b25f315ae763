' Draws a custom vertical scroll bar by hand and maps between a numeric value and a rounded slider
' that the mouse can drag. DrawScrollBar paints into a buffered surface on every property change,
' resize, paint and mouse interaction. It also refreshes mSlider, the hit rectangle, and
' mSliderHeight. The mouse handlers then read both of those on later events. mSliderMove stays
' true between a mouse-down on the slider and the next mouse-up; during that time pointer movement
' rewrites the value and raises ValueChanged, while the Value setter raises Scrolling.
Imports X4Builder.ui_draw

Public Class myVScrollBar

    Private mWidth As Integer = 14
    ''' <summary>
    ''' Stays Nothing until a draw finds a positive range, and goes back to Nothing when it does
    ''' not, so every mouse handler tests it before hit testing.
    ''' </summary>
    Private mSlider As uiTRACKED_ITEM = Nothing
    ''' <summary>
    ''' Recomputed on each draw; 42 only applies to a drag that happens before the first draw.
    ''' </summary>
    Private mSliderHeight As Integer = 42
    Private mSliderMove As Boolean = False
    Private mSmallChange As Integer = 1
    Private mLargeChange As Integer = 10
    Private mMin As Long = 0
    Private mMax As Long = 100
    Private mValue As Long = 50

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Width = mWidth
        Me.BackColor = SystemColors.Control

    End Sub

    Public Event Scrolling(sender As Object)
    Public Event ValueChanged(sender As Object)

    Public Property Minimum() As Long
        Get
            Return mMin
        End Get
        Set(ByVal value As Long)
            ' A value above Maximum is silently ignored, so raising both bounds needs Maximum set
            ' first: with 0..100, setting Minimum to 200 does nothing, but after Maximum = 300 it
            ' succeeds.
            If value <= mMax Then
                mMin = value
                DrawScrollBar(Me, False)
            End If
        End Set
    End Property

    Public Property Maximum() As Long
        Get
            Return mMax
        End Get
        Set(ByVal value As Long)
            If value >= mMin Then
                mMax = value
                DrawScrollBar(Me, False)
            End If
        End Set
    End Property

    Public Property Value() As Long
        Get
            Return mValue
        End Get
        Set(ByVal value As Long)
            ' Out-of-range values are dropped without redrawing or raising an event.
            If value >= mMin And value <= mMax Then
                mValue = value
                DrawScrollBar(Me, False)
                RaiseEvent Scrolling(Me)
            End If
        End Set
    End Property

    Public Property SmallChange() As Integer
        Get
            Return mSmallChange
        End Get
        Set(ByVal value As Integer)
            ' Stored without validation; nothing in this class reads SmallChange or LargeChange.
            mSmallChange = value
        End Set
    End Property

    Public Property LargeChange() As Integer
        Get
            Return mLargeChange
        End Get
        Set(ByVal value As Integer)
            mLargeChange = value
        End Set
    End Property

    Private Sub Me_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        ' Forcing the width back on every resize leaves only the height adjustable.
        Me.Width = mWidth
        ' Me_Paint ignores its PaintEventArgs, so Nothing is acceptable here.
        Me_Paint(sender, Nothing)

    End Sub

    Private Sub Me_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        DrawScrollBar(sender, False)
    End Sub

    Private Sub Me_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        If mSliderMove Then
            ' A pointer at Y = 0 is skipped rather than mapped.
            If e.Y <> 0 Then
                Dim height As Integer = Me.Height - 10 - mSliderHeight
                Dim valueRange As Long = mMax - mMin
                ' Pointer Y is mapped back to a value with the slider height from the last draw.
                ' With Height 100 and slider 42 the track is 48, so Y 50 in range 100 gives (50 -
                ' 5 - 21) * 100 / 48 = 50.
                mValue = (e.Y - 5 - mSliderHeight / 2) * valueRange / height
                If mValue < mMin Then
                    mValue = mMin
                End If
                If mValue > mMax Then
                    mValue = mMax
                End If
                DrawScrollBar(Me, True)
                RaiseEvent ValueChanged(Me)
            End If
        Else
            ' Hover tracking redraws only when the focus state flips, not on every pointer move.
            If mSlider IsNot Nothing Then
                If mSlider.TrackRect.Contains(e.Location) Then
                    If Not mSlider.Focused Then
                        mSlider.Focused = True
                        DrawScrollBar(Me, True)
                    End If
                Else
                    If mSlider.Focused Then
                        mSlider.Focused = False
                        DrawScrollBar(Me, False)
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub Me_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        If mSlider IsNot Nothing AndAlso mSlider.TrackRect.Contains(e.Location) And Not mSliderMove Then
            mSliderMove = True
            mSlider.Focused = True
            DrawScrollBar(Me, True)
        End If

    End Sub

    Private Sub Me_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        If mSlider IsNot Nothing And mSliderMove Then
            mSliderMove = False
            ' After release, the highlight stays only if the pointer is still over the slider.
            mSlider.Focused = mSlider.TrackRect.Contains(e.Location)
            DrawScrollBar(Me, mSlider.Focused)
        End If

    End Sub

    Private Sub DrawScrollBar(ByVal sender As Object, Optional ByVal mouseOverSlider As Boolean = False)

        Dim bufGraphics As BufferedGraphics
        Dim graphics As Graphics
        Dim screenGraphics As Graphics = Nothing

        ' Get access to the drawing surfaces.
        Try
            ' Drawing happens outside Paint through CreateGraphics and a buffer to avoid flicker;
            ' if allocation throws, the draw is skipped entirely.
            screenGraphics = Me.CreateGraphics()
            bufGraphics = BufferedGraphicsManager.Current.Allocate(screenGraphics, Me.DisplayRectangle)
            graphics = bufGraphics.Graphics
        Catch ex As Exception
            If screenGraphics IsNot Nothing Then screenGraphics.Dispose()
            Return
        End Try

        Dim drawSlider As Boolean = True
        ' Leaves a 5-pixel margin at the top and bottom of the track.
        Dim height As Integer = Me.Height - 10
        Dim valueRange As Integer = mMax - mMin

        ' ForeColor at alpha 100 gives a translucent fill and outline, which hover replaces with
        ' the HotTrack colour.
        Dim backBrush As New SolidBrush(Color.FromArgb(100, Me.ForeColor.R, Me.ForeColor.G, Me.ForeColor.B))
        Dim pen As New Pen(backBrush.Color)

        If mouseOverSlider Then
            pen.Color = SystemColors.HotTrack
            backBrush.Color = Color.FromArgb(100, SystemColors.HotTrack)
        End If

        ' On a black background, the fill becomes opaque ForeColor.
        If Me.BackColor = Color.Black Then
            backBrush.Dispose()
            backBrush = New SolidBrush(Me.ForeColor)
            backBrush.Color = Me.ForeColor
        End If

        Dim sliderGraphicPath As New System.Drawing.Drawing2D.GraphicsPath
        Dim sliderRect As New Rectangle

        If valueRange <= 0 Then
            drawSlider = False
        Else
            ' The slider shrinks as the range grows, with a floor of 14. With Height 110 the track
            ' is 100: a range of 4 gives 25, and a range of 100 gives 1, which is raised to 14.
            mSliderHeight = height / valueRange
            If mSliderHeight < 14 Then mSliderHeight = 14


            ' This is the slider centre: top margin plus half the slider plus the value's share of
            ' the free travel. With track 100, slider 14 and value 50 of 100: 86 * 50 / 100 + 5 +
            ' 7 = 55, so the top is at 48.
            Dim sliderTop As Integer = (height - mSliderHeight) * mValue / valueRange + 5 + mSliderHeight / 2
            Dim sliderWidth = mWidth - 4
            ' Centres the slider horizontally: width 14 gives sliderWidth 10, x = 7 - 5 = 2, and a
            ' drawn width of 9.
            sliderRect = uiGetRectangle((mWidth / 2) - sliderWidth / 2, ((sliderTop - mSliderHeight / 2)),
                                        sliderWidth - 1, mSliderHeight)
            ' Builds a pill shape: a top semicircle whose diameter is the slider width, the left
            ' side, a bottom semicircle, then the right side.
            sliderGraphicPath.AddArc(sliderRect.X, sliderRect.Y, sliderRect.Width, sliderRect.Width, 0, -180)
            sliderGraphicPath.AddLine(sliderRect.X, sliderRect.Y + sliderRect.Width, sliderRect.X, sliderRect.Y + sliderRect.Height - sliderRect.Width)
            sliderGraphicPath.AddArc(sliderRect.X, sliderRect.Height + sliderRect.Y - sliderRect.Width, sliderRect.Width, sliderRect.Width, -180, -180)
            sliderGraphicPath.AddLine(sliderRect.X + sliderRect.Width, sliderRect.Y + sliderRect.Height - sliderRect.Width, sliderRect.X + sliderRect.Width, sliderRect.Y + sliderRect.Width)
            sliderGraphicPath.CloseFigure()

        End If

        ' The background is always cleared; when the range is zero or negative, only the
        ' background is shown.
        graphics.Clear(Me.BackColor)
        If drawSlider Then
            graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            graphics.FillPath(backBrush, sliderGraphicPath)
            graphics.DrawPath(pen, sliderGraphicPath)
        End If

        ' Send the contents of the BufferedGraphics object to
        ' the display.
        bufGraphics.Render(screenGraphics)

        ' Clean up.
        graphics.Dispose()
        bufGraphics.Dispose()
        screenGraphics.Dispose()
        backBrush.Dispose()
        pen.Dispose()
        sliderGraphicPath.Dispose()

        ' The hit rectangle follows the rectangle just drawn, so mouse hit tests match what is on
        ' screen.
        If drawSlider Then
            If mSlider Is Nothing Then
                mSlider = New uiTRACKED_ITEM
                mSlider.Style = uiSTYLES_TRACKED_ITEM.Undefined
            End If
            mSlider.TrackRect = sliderRect
            mSlider.DrawRect = sliderRect
        Else
            mSlider = Nothing
        End If


    End Sub

End Class
