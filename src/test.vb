''' <summary>
''' Test form that loads the SVG image set on startup and draws four 16-pixel SVG buttons, plus a
''' group caption given the button_add and button_remove images, straight onto the form. drawPath
''' runs on every Paint and every mouse click. It paints through its own Graphics from
''' CreateGraphics, not the event's, so each click draws over what is already there.
''' </summary>
Public Class test

    Private Sub test_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' End stops the application outright when the images fail to load, because drawPath looks
        ' images up by key in SVGImages.
        If Not Load_SVGImages() Then End

    End Sub

    Private Sub test_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint

        drawPath()

    End Sub

    Private Sub test_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick

        drawPath()

    End Sub
    Private Sub drawPath()

        Dim r As Rectangle = New Rectangle(40, 40, 16, 16)
        Dim g As Graphics = CreateGraphics()

        uiDRAW_SVG(True, SVGImages("button_save_as"), ImageLayout.Zoom, g, r, BackColor, Nothing, False, Nothing, 0, False, Nothing)

        r = New Rectangle(60, 40, 16, 16)
        uiDRAW_SVG(True, SVGImages("button_save"), ImageLayout.Zoom, g, r, BackColor, Nothing, True, Nothing, 0, False, Nothing)

        r = New Rectangle(40, 60, 16, 16)
        uiDRAW_SVG(True, SVGImages("button_open"), ImageLayout.Zoom, g, r, BackColor, Nothing, True, Nothing, 0, False, Nothing)

        r = New Rectangle(60, 60, 16, 16)
        uiDRAW_SVG(True, SVGImages("button_new"), ImageLayout.Zoom, g, r, BackColor, Nothing, True, Nothing, 0, False, Nothing)

        Dim c1 As New uiGROUP_COLUMN("Column1", uiF_NORMAL, uiSF_CENTER, SystemColors.Control, ForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim c() As uiGROUP_COLUMN = {c1}
        r = New Rectangle(10, 10, 500, uiSIZE_GROUP_HEIGHT)
        Dim buttons() As String = {"button_add", "button_remove"}

        uiDraw_GroupCaption(True, "Test button", c, True, g, r, uiF_BOLD, SystemColors.Control, ForeColor, False, False, buttons, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

        ' The Graphics from CreateGraphics belongs to this method and must be disposed here.
        g.Dispose()

    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs)

        Dim p As New Drawing2D.GraphicsPath()
        p.AddEllipse(0, 0, 100, 200)
        e.Graphics.DrawPath(Pens.Black, p)
        Dim m As New Drawing2D.Matrix()
        m.Translate(100, 0)
        ' Transform moves the path's own points, so the red outline is the same 100 by 200 ellipse
        ' shifted 100 pixels right.
        p.Transform(m)
        e.Graphics.DrawPath(New Pen(Color.Red, 2), p)

    End Sub

End Class
