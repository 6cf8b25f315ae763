''' <summary>
''' Shows the host panel's extensions one at a time as a strip of image, buttons and progress bars.
''' The Extensions setter resets the 1-based positions dlcIndex and dlcNextIndex, with 0 meaning
''' nothing is shown, and starts the timer. Each TimerComplete tick moves through Show, FadeOut and
''' FadeIn, and swaps to the next extension at zero opacity. ButtonPressed stops the timer, moves
''' the indexes by hand and restarts the timer unless paused. Every state change calls Painting,
''' which redraws into an off-screen buffer, rebuilds the tracked items for buttons and the image
''' tooltip, and resizes the container to fit what it drew.
''' </summary>
Public Class ui_dlc_panel
    Inherits ui_Page_Template

    'Constants
    Private Const mButtonSize As Integer = 24
    ''' <summary>
    ''' TimerComplete handles only FadeOut, FadeIn and Show, so a tick while in Pause changes no
    ''' state and only repaints.
    ''' </summary>
    Private Enum AnimationStatus
        FadeOut = 1
        FadeIn = 2
        Show = 3
        Pause = 4
    End Enum

    ''' <summary>
    ''' Read by 1-based index, and each item is treated as an ext.Extension that has Id, Image and
    ''' Data.
    ''' </summary>
    Private mExtensions As Collection = Nothing             'contains all the extensions
    Private mTimer As Windows.Forms.Timer
    ''' <summary>
    ''' With mOpacityStep 0.1, a fade takes about ten ticks, roughly 250 ms in each direction.
    ''' </summary>
    Private mTimeAnimate As Integer = 25                           'ms time per animation step
    Private mTimeShow As Integer = 7000                             'ms time to show an image
    Private mAnimation As AnimationStatus = AnimationStatus.Show     'current animation status
    Private mOpacity As Single = 1                                  'current opacity (0..1)
    Private mOpacityStep As Single = 0.1                            'opacity step

    ''' <summary>
    ''' PatchId and Painting check that this is greater than 0 before they index the collection.
    ''' </summary>
    Private dlcIndex As Int32 = 0           'current dlcIndex index
    Private dlcNextIndex As Int32 = 1       'next dlc index


    ''' <summary>
    ''' Assigning a non-empty collection always restarts at the first item at full opacity.
    ''' Assigning Nothing or an empty collection clears the index and stops the timer.
    ''' </summary>
    Public Property Extensions As Object
        Get
            'return the extension collection
            Return mExtensions
        End Get
        Set(value As Object)
            'set the collection
            mExtensions = value
            If Not mExtensions Is Nothing Then
                'there are items
                If mExtensions.Count > 0 Then
                    'start at the beginning
                    dlcIndex = 1
                    ' With a single item the next index stays 1, so any later wrap-around lands on
                    ' the same item.
                    dlcNextIndex = 1
                    If mExtensions.Count > 1 Then dlcNextIndex = 2
                    mOpacity = 1

                    'paint
                    Painting()

                    'start the animation
                    mAnimation = AnimationStatus.Show
                    ' The first switch comes after 5000 ms rather than mTimeShow, and the timer is
                    ' only started when there is something to rotate to.
                    If Not mTimer Is Nothing Then
                        If mExtensions.Count > 1 Then
                            mTimer.Interval = 5000
                            mTimer.Start()
                        End If
                    End If
                End If
            End If

            'stop animation if no extensions
            If mExtensions Is Nothing OrElse mExtensions.Count = 0 Then
                ' Setting 0 makes PatchId return Nothing and makes Painting draw only the black
                ' background.
                dlcIndex = 0
                If Not mTimer Is Nothing Then mTimer.Stop()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the Id of the extension currently on screen, or Nothing when no extension is
    ''' selected.
    ''' </summary>
    Public ReadOnly Property PatchId As String
        Get
            If dlcIndex > 0 Then
                Return mExtensions(dlcIndex).Id
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Any button press cancels a fade in progress. The redraw happens at full opacity, and the
    ''' timer restarts with the full show time unless the new state is Pause.
    ''' </summary>
    Public Sub ButtonPressed(buttonId As String)
        'buttons stop automatic animation
        If Not mTimer Is Nothing Then mTimer.Stop()

        'handle pressed button
        Select Case buttonId
            Case "button_reverse"
                dlcIndex -= 1
                ' Wraps backwards, so with 3 items the index goes from 1 to 3, and the next index
                ' of 4 then wraps to 1.
                If dlcIndex < 1 Then dlcIndex = mExtensions.Count
                dlcNextIndex = dlcIndex + 1
                If dlcNextIndex > mExtensions.Count Then dlcNextIndex = 1
                ' A paused strip stays paused while stepping. Otherwise a half-finished FadeOut or
                ' FadeIn becomes Show, so the new item is not faded.
                If Me.mAnimation <> AnimationStatus.Pause Then mAnimation = ui_dlc_panel.AnimationStatus.Show

            Case "button_forward"
                dlcIndex += 1
                ' Wraps forwards, so with 3 items the index goes from 3 to 1 and the next index
                ' becomes 2.
                If dlcIndex > mExtensions.Count Then dlcIndex = 1
                dlcNextIndex = dlcIndex + 1
                If dlcNextIndex > mExtensions.Count Then dlcNextIndex = 1
                If Me.mAnimation <> AnimationStatus.Pause Then mAnimation = ui_dlc_panel.AnimationStatus.Show

            Case "button_pause"
                mAnimation = AnimationStatus.Pause

            Case "button_play"
                mAnimation = ui_dlc_panel.AnimationStatus.Show

            Case "button_info"
                'show extension info
                Dim data As xml_node = CType(mExtensions(dlcIndex), ext.Extension).Data

        End Select

        'paint
        mOpacity = 1
        ' Opacity is reset here because a press in the middle of a fade would otherwise leave the
        ' image partly transparent.
        Painting()

        'restart timer
        If Not mTimer Is Nothing Then
            ' After a manual change the next fade waits the full mTimeShow, not the 25 ms
            ' animation step.
            If Me.mAnimation = AnimationStatus.Show Then mTimer.Interval = mTimeShow
            If Me.mAnimation <> AnimationStatus.Pause Then mTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' The timer is created before any painting can happen, so the Not Nothing checks elsewhere
    ''' only guard calls made before construction finishes.
    ''' </summary>
    Public Sub New(containerPanel As Windows.Forms.Panel)
        'set id
        mId = "dlc_panel"

        'set container
        Me.Container = containerPanel
        mTimer = New Windows.Forms.Timer()
        mTimer.Interval = 5000
        AddHandler mTimer.Tick, AddressOf TimerComplete

        'add events
        AddHandler Container.Paint, New System.Windows.Forms.PaintEventHandler(AddressOf Paint)
        AddHandler Container.MouseMove, New System.Windows.Forms.MouseEventHandler(AddressOf MouseMove)
        AddHandler Container.MouseLeave, New System.EventHandler(AddressOf MouseLeave)
        AddHandler Container.MouseWheel, New System.Windows.Forms.MouseEventHandler(AddressOf MouseWheel)
        AddHandler Container.MouseClick, New System.Windows.Forms.MouseEventHandler(AddressOf MouseClick)
        AddHandler Container.MouseDoubleClick, New System.Windows.Forms.MouseEventHandler(AddressOf MouseDoubleClick)
        AddHandler Container.MouseDown, New System.Windows.Forms.MouseEventHandler(AddressOf MouseDown)
        AddHandler Container.MouseUp, New System.Windows.Forms.MouseEventHandler(AddressOf MouseUp)
        AddHandler Container.KeyUp, New System.Windows.Forms.KeyEventHandler(AddressOf KeyUp)
        AddHandler Container.KeyDown, New System.Windows.Forms.KeyEventHandler(AddressOf KeyDown)
        AddHandler Container.LostFocus, New System.EventHandler(AddressOf LostFocus)
    End Sub

    ''' <summary>
    ''' Starts the timer with whatever interval was last set, whether or not there are extensions.
    ''' With none, each tick simply restarts the timer.
    ''' </summary>
    Public Overrides Sub Refresh()
        'stop timer
        If Not mTimer Is Nothing Then mTimer.Stop()

        'refresh
        Painting()

        'start timer
        If Not mTimer Is Nothing Then mTimer.Start()
    End Sub


    ''' <summary>
    ''' The timer is stopped first so that interval changes below apply to the next tick, and it is
    ''' restarted at the end on every path.
    ''' </summary>
    Private Sub TimerComplete()
        'stop timer
        mTimer.Stop()

        'remove images / animate
        If Not mExtensions Is Nothing Then
            If mExtensions.Count > 0 Then
                If mExtensions.Count > 1 Then
                    Select Case mAnimation
                        Case AnimationStatus.FadeOut
                            mOpacity -= mOpacityStep
                            ' At zero opacity the displayed item switches. For example, with 3
                            ' items showing item 3, the index becomes 1 and the next index becomes
                            ' 2.
                            If mOpacity <= 0 Then
                                mOpacity = 0
                                mTimer.Interval = mTimeAnimate
                                mAnimation = AnimationStatus.FadeIn
                                ' The index changes while the image is fully transparent, so the
                                ' switch itself is never visible.
                                dlcIndex = dlcNextIndex
                                dlcNextIndex += 1
                                If dlcNextIndex > mExtensions.Count Then dlcNextIndex = 1
                            End If

                        Case AnimationStatus.FadeIn
                            mOpacity += mOpacityStep
                            If mOpacity >= 1 Then
                                mOpacity = 1
                                mTimer.Interval = mTimeShow
                                mAnimation = AnimationStatus.Show
                            End If

                        ' The show period has ended, so ticks now run at the fast animation
                        ' interval until the fade finishes.
                        Case AnimationStatus.Show
                            mAnimation = AnimationStatus.FadeOut
                            mTimer.Interval = mTimeAnimate

                    End Select
                Else
                    ' With a single extension there is nothing to fade to, so it stays fully
                    ' visible.
                    mOpacity = 1
                    mAnimation = AnimationStatus.Show
                End If

                'paint
                Painting()
            End If
        End If

        'start timer
        mTimer.Start()
    End Sub


    ''' <summary>
    ''' Redraws everything from scratch on each call: background, buttons, the faded image, tracked
    ''' items and progress bars. The container's width is set from the positions that were drawn.
    ''' </summary>
    Protected Overrides Sub Painting()
        'painting is not finished -> disable events
        mEventEnabled = False

        If Not Container Is Nothing Then
            Dim buffer As System.Drawing.BufferedGraphics
            Dim g As Graphics
            Dim containerGraphics As Graphics = Nothing
            Dim showToolTip As Boolean = False

            'create grafix
            Try
                containerGraphics = Container.CreateGraphics()
                ' Drawing goes to an off-screen buffer that is rendered in one step, so a frame
                ' with only some of its parts drawn is never shown.
                buffer = BufferedGraphicsManager.Current.Allocate(containerGraphics, Container.DisplayRectangle)
                g = buffer.Graphics
            Catch ex As Exception
                If Not containerGraphics Is Nothing Then containerGraphics.Dispose()
                ' If the graphics cannot be created, nothing is drawn and the tracked items are
                ' left as they were.
                Exit Sub
            End Try

            'init tracking items
            Dim focused As String

            ' The returned id is compared with each button's svgId so the hovered button is drawn
            ' in the active color.
            focused = InitTrackedItems()

            'defaults
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.Clear(Color.Black)

            If dlcIndex > 0 Then
                ' Centres the buttons vertically. For example, a container 40 pixels high with
                ' 24-pixel buttons gives y = 8.
                Dim rc As Rectangle = ui_draw.uiGetRectangle(0, (Container.Height - mButtonSize) / 2, mButtonSize, mButtonSize)

                'paint buttons left
                If mExtensions.Count > 1 Then
                    Paint_Button(g, rc, "button_reverse", focused)
                    rc.X += mButtonSize + 5
                End If
                Paint_Button(g, rc, "button_info", focused)
                rc.X += mButtonSize + 10

                'show current extension
                Dim ext As ext.Extension = mExtensions(dlcIndex)
                ' Ratio of image height to the height available above the progress bars. For
                ' example, a 200-pixel image in a 55-pixel container gives 200 / 40 = 5.
                Dim imgMaxScaleX As Single = ext.Image.Height / (Container.Height - 15)
                Dim rcImage As Rectangle = ui_draw.uiGetRectangle(rc.X, 4, ext.Image.Width, ext.Image.Height)

                ' Without progress bars only 8 pixels are reserved, so the image can be taller.
                If mExtensions.Count < 2 Then imgMaxScaleX = ext.Image.Height / (Container.Height - 8)

                Dim colorMatrix As System.Drawing.Imaging.ColorMatrix = New System.Drawing.Imaging.ColorMatrix()
                Dim imageAttributes As System.Drawing.Imaging.ImageAttributes = New System.Drawing.Imaging.ImageAttributes()

                ' Matrix33 scales the alpha channel, so mOpacity from 0 to 1 fades the whole
                ' image.
                colorMatrix.Matrix33 = mOpacity
                imageAttributes.SetColorMatrix(colorMatrix)
                g.DrawImage(ext.Image, rcImage, 0, 0, CInt(ext.Image.Width * imgMaxScaleX), CInt(ext.Image.Height * imgMaxScaleX), GraphicsUnit.Pixel, imageAttributes)

                'title
                Dim data As xml_node = ext.Data
                Dim imgTitle As String = "DLC """ + data("name") + """"c

                imgTitle &= " (" & dlcIndex & "/" & mExtensions.Count & ")"

                'tracking container for info button
                If mAnimation = AnimationStatus.Show Or mAnimation = AnimationStatus.Pause Then
                    ' The clickable tooltip area exists only in Show or Pause, so no tooltip
                    ' attaches to an image that is fading.
                    Dim ti As ui_draw.uiTRACKED_ITEM = New ui_draw.uiTRACKED_ITEM()

                    ti.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Clickable
                    ' The area is the image size divided by the ratio. For example, a 300x200
                    ' image with ratio 5 gives a 60x40 area.
                    ti.TrackRect = ui_draw.uiGetRectangle(rc.X, 4, ext.Image.Width / imgMaxScaleX, ext.Image.Height / imgMaxScaleX)
                    ti.ToolTip = New ToolTip()
                    ti.Tip = Languages.GetText("{1005,4}: {1001,3223}")
                    With ti
                        .ToolTip.Tag = "dlc_info"
                        .ToolTip.OwnerDraw = True
                        AddHandler .ToolTip.Popup, AddressOf DLC_ToolTip_Popup
                        AddHandler .ToolTip.Draw, AddressOf DLC_ToolTip_Draw
                        .Tag = ext
                    End With

                    'add to collection
                    mTrackedItems.Add(ti)

                    'check if the MouseMove event should be fired
                    Dim ptScreen As Point = Container.PointToScreen(New Point(rcImage.X, rcImage.Y))
                    Dim ptSizeImg As New Point(ext.Image.Width / imgMaxScaleX, ext.Image.Height / imgMaxScaleX)
                    Dim rootRect As New Rectangle(ptScreen, ptSizeImg)

                    If rootRect.Contains(System.Windows.Forms.Cursor.Position) Then
                        showToolTip = True
                    End If
                End If

                'offset
                rc.X += CInt(ext.Image.Width / imgMaxScaleX) + 10

                'paint buttons
                If mExtensions.Count > 1 Then
                    If mAnimation = AnimationStatus.Pause Then
                        Paint_Button(g, rc, "button_play", focused)
                    Else
                        Paint_Button(g, rc, "button_pause", focused)
                    End If
                    rc.X += mButtonSize + 5
                    Paint_Button(g, rc, "button_forward", focused)
                    ' Container width follows the last button plus a 10-pixel margin, so the panel
                    ' grows and shrinks with the image.
                    Container.Width = rc.X + rc.Width + 10
                Else
                    Container.Width = rc.X + 10
                End If

                'dispose image attributes
                imageAttributes.Dispose()

                'paint line control
                If mExtensions.Count > 1 Then
                    ' Fits one bar per extension with 5-pixel gaps. For example, width 215 and 3
                    ' items give (215 - 15 - 10) / 3 = 63.33, which is stored as 63.
                    Dim lWidth As Integer = (Container.Width - 15 - (5 * (mExtensions.Count - 1))) / mExtensions.Count
                    Dim penLine As Pen = New Pen(Color.Gray, 3)

                    penLine.StartCap = Drawing2D.LineCap.Round
                    penLine.EndCap = Drawing2D.LineCap.Round
                    Dim lPosX As Integer = 5
                    Dim lPosY As Integer = Container.Height - 6

                    For i As Integer = 1 To mExtensions.Count
                        ' Only the bar at the current position is highlighted in white.
                        If i = dlcIndex Then
                            penLine.Color = Color.White
                        Else
                            penLine.Color = Color.Gray
                        End If

                        'draw line
                        g.DrawLine(penLine, lPosX, lPosY, lPosX + lWidth, lPosY)

                        'increment x
                        lPosX += lWidth + 5
                    Next

                    penLine.Dispose()
                End If
            End If

            'render
            buffer.Render(containerGraphics)
            ' The buffer is disposed before the graphics it was allocated from.
            buffer.Dispose()
            g.Dispose()
            containerGraphics.Dispose()

            'enable events
            mEventEnabled = True

            'show tooltip
            If showToolTip Then
                ' Sends a synthetic MouseMove at the container's centre, so hover handling runs
                ' again against the tracked items just rebuilt while the cursor rests over the
                ' image.
                MouseMove(Container, New MouseEventArgs(Windows.Forms.MouseButtons.None, 0, Container.Width / 2, Container.Height / 2, 0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws one SVG button and registers it as a tracked item. It is blue when its id matches the
    ''' focused id passed in, and gray otherwise.
    ''' </summary>
    Private Sub Paint_Button(g As Graphics, rc As Rectangle, svgId As String, focused As String)
        Dim svgFocused As Boolean = focused = svgId
        Dim foreColor As Color

        If svgFocused Then
            foreColor = Drawing.Color.DodgerBlue
        Else
            foreColor = Drawing.Color.Gray
        End If

        'draw button
        Dim tiSVG As ui_draw.uiTRACKED_ITEM = ui_draw.uiDRAW_SVG(True, SVGImages(svgId), ImageLayout.Zoom, g, rc, Color.Black, foreColor, False, Nothing, Nothing, False, Nothing)

        'svg with tooltip
        tiSVG.Tag = {tiSVG.Tag, tiSVG.Tag}
        ' The colors, svgId and focus flag are kept on the tracked item so its look can change
        ' later without a full repaint.
        tiSVG.ForeColor = Color.Gray
        tiSVG.ActiveColor = Color.DodgerBlue
        tiSVG.SvgId = svgId
        tiSVG.Focused = svgFocused
        mTrackedItems.Add(tiSVG)
    End Sub

    ' The tip's Tag stays "dlc_info" for the page's hover filter; the shown extension takes its
    ' place only while ext sizes and draws the tip.
    Private Sub DLC_ToolTip_Popup(ByVal sender As Object, ByVal e As PopupEventArgs)
        ' Uses the extension at the current index at the moment the tip opens, not the one that
        ' was showing when the tracked item was created.
        sender.Tag = mExtensions(dlcIndex)
        ext.Extension_ToolTip_Popup(sender, e)
        sender.Tag = "dlc_info"
    End Sub

    Private Sub DLC_ToolTip_Draw(ByVal sender As Object, ByVal e As DrawToolTipEventArgs)
        ' The tag swap happens on every draw, as well as on popup, because the ext routine reads
        ' the extension from the tag each time.
        sender.Tag = mExtensions(dlcIndex)
        ext.Extension_ToolTip_Draw(sender, e)
        sender.Tag = "dlc_info"
    End Sub

End Class
