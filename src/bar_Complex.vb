''' <summary>
''' Draws a one-row toolbar into a host Panel: "new" and "open" buttons on the left, three import
''' toggle icons on the right, and the active complex's name in the space between. The constructor
''' takes the panel's colours and hooks its paint, mouse and resize events. Setting Complex or
''' IOBlocked, calling Update, resizing the panel and the complex node's Updated event all lead to
''' Painting. Painting moves itself onto the UI thread when needed and draws off-screen before
''' copying the result to the panel. Each icon drawn while enabled is stored in mTrackedItems with a
''' tag, tip text and ToolTip; blocked or disabled icons are drawn without such an entry.
''' </summary>
Public Class bar_Complex
    Inherits ui_Page_Template


    Public Sub New(ByVal container As Panel)
        MyBase.New()

        MyBase.Container = container

        'not applicable
        MyBase.Scroll = Nothing
        ' Filter is cleared for the same reason as Scroll above.
        MyBase.Filter = Nothing

        ' These defaults stay in effect only when no container is given; otherwise the panel's own
        ' colours replace them below.
        MyBase.mForeColor = Color.Black
        MyBase.mBackColor = Color.White

        If MyBase.Container IsNot Nothing Then
            MyBase.mForeColor = MyBase.Container.ForeColor
            MyBase.mBackColor = MyBase.Container.BackColor

            ' Every handler is attached only when a container exists, so a bar built with Nothing
            ' never paints or reacts to input.
            AddHandler MyBase.Container.Paint, AddressOf Me.Paint

            'mouse actions
            AddHandler MyBase.Container.MouseMove, AddressOf Me.MouseMove
            AddHandler MyBase.Container.MouseLeave, AddressOf Me.MouseLeave
            AddHandler MyBase.Container.MouseWheel, AddressOf Me.MouseWheel

            AddHandler MyBase.Container.MouseClick, AddressOf Me.MouseClick

            'other events
            AddHandler MyBase.Container.Resize, AddressOf Me.Container_Resize
        End If

        'init all state groups that can be expanded or collapsed via UI and which needs to be saved
        MyBase.mGroupsState = New Collection

        MyBase.mEventEnabled = True
        ' The bar starts unblocked, so the first paint draws clickable icons.
        mIOBlocked = False
    End Sub


    Private mIOBlocked As Boolean
    Public WriteOnly Property IOBlocked As Boolean
        Set(value As Boolean)
            mIOBlocked = value
            ' Repainting at once swaps between clickable icons and grey ones that get no tracked
            ' entry.
            Me.Painting()
        End Set
    End Property


    Private WithEvents mActiveComplex As xml_node
    Public Property Complex As xml_node
        Get
            Return mActiveComplex
        End Get
        Set(value As xml_node)
            mActiveComplex = value

            ' The WithEvents field also makes the new node's Updated event trigger a repaint, via
            ' mActiveComplex_Updated.
            Me.Painting()
        End Set
    End Property


#Region "Drawing"

    'this sub handles the drawing of the complexes bar
    Protected Overrides Sub Painting()
        If Not MyBase.Container Is Nothing Then
            ' A call from a worker thread falls to the Else branch, which re-runs this sub on the
            ' container's thread through a blocking Invoke.
            If Not MyBase.Container.InvokeRequired Then
                'init the rectangle for tracker frame
                MyBase.InitTrackedItems()

                'enable double buffering to reduce image flickering
                Dim myBuffer As BufferedGraphics
                Dim gfx As Graphics
                Dim myTargetGfx As Graphics = Nothing
                Try
                    myTargetGfx = MyBase.Container.CreateGraphics()
                    ' The buffer covers the container's DisplayRectangle, so the whole bar is
                    ' redrawn off-screen before anything reaches the panel.
                    myBuffer = BufferedGraphicsManager.Current.Allocate(myTargetGfx, Me.Container.DisplayRectangle)
                    gfx = myBuffer.Graphics
                Catch ex As Exception
                    ' If the graphics or buffer cannot be created, the target graphics is released
                    ' and this paint is skipped; the old image stays on screen.
                    If myTargetGfx IsNot Nothing Then myTargetGfx.Dispose()
                    Exit Sub
                End Try

                'create a pen
                Dim myGridPen As New Pen(Color.LightGray, 1.0F)

                '---------------------------------------------------------------------------
                'actual drawings

                'clear screen
                gfx.Clear(MyBase.mBackColor)

                ' Paint_Bar adds every enabled icon to mTrackedItems, so those entries are rebuilt
                ' on each paint after InitTrackedItems has run.
                Me.Paint_Bar(gfx, mActiveComplex)

                '---------------------------------------------------------------------------
                'end of actual drawing

                'render buffer
                Dim myRenderGfx As Graphics = MyBase.Container.CreateGraphics()
                ' The finished image is copied in one step to a fresh graphics of the container,
                ' so no half-drawn bar is ever shown.
                myBuffer.Render(myRenderGfx)
                myRenderGfx.Dispose()

                'release pen
                myGridPen.Dispose()

                'release drawing buffer
                gfx.Dispose()
                ' The buffer is released before the target graphics it was allocated against.
                myBuffer.Dispose()
                myTargetGfx.Dispose()
            Else
                'recall this sub on proper thread
                MyBase.Container.Invoke(New PaintDelegate(AddressOf Painting))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lays out from both ends: the left buttons advance myBaseOffset and the right icons walk
    ''' leftwards from the width. With width 400 the import icons sit at 377, 357 and 337, and
    ''' myOffset ends at 334. The caption then gets x 38 to 334, leaving a 3-pixel gap before the
    ''' auto icon.
    ''' </summary>
    Private Sub Paint_Bar(ByVal g As Graphics, ByVal complex As xml_node)
        Dim myRectangle As Rectangle = New Rectangle()
        Dim myTrackedItem As ui_draw.uiTRACKED_ITEM = Nothing

        'get initial offset
        Dim myOffset As Integer = MyBase.Container.Width
        Dim myBaseOffset As Integer = 0

        '--------------------------------------------------------------------------------------

        'complex new
        myBaseOffset += 19
        myRectangle = ui_draw.uiGetRectangle(myBaseOffset, CInt((MyBase.Container.Height - 16) / 2), 16, 16)
        ' Shifting back by 3 + 16 turns offset 19 into x 0 and offset 38 into x 19: two 16-pixel
        ' buttons with a 3-pixel gap, each centred vertically.
        myRectangle.X = myRectangle.X - 3 - 16

        Dim myIconOffset As Integer
        Dim mySize As Integer
        Dim myIcon As String
        Dim myCaption As String

        Dim myEnabled As Boolean
        Dim myTooltipAddition As String

        If mIOBlocked = False Then
            myTrackedItem = ui_draw.uiDRAW_SVG(True, SVGImages.Item("button_new"), ImageLayout.Zoom, g, myRectangle, MyBase.mBackColor, Nothing)
            ' The first tag entry names the image and the second names the action; the tooltip
            ' shows the shortcut, here Ctrl + N.
            myTrackedItem.Tag = New String() {"button_new", "complex_new"}
            myTrackedItem.Tip = Languages.GetText("{1001,3106}: {20102,1011}").Trim
            myTrackedItem.Tip += vbCr + Replace(Languages.GetText("{1001,2673}"), "%s", "Ctrl + N")
            myTrackedItem.ToolTip = New ToolTip()
            Me.mTrackedItems.Add(myTrackedItem)
        Else
            ' When blocked the icon is tinted dark grey and gets no tracked entry, so it has no
            ' tooltip entry and no click target.
            ui_draw.uiDRAW_SVG(True, SVGImages.Item("button_new"), ImageLayout.Zoom, g, myRectangle, MyBase.mBackColor, Color.DarkGray)
        End If

        'complex load
        myBaseOffset += 19
        myRectangle = ui_draw.uiGetRectangle(myBaseOffset, CInt((MyBase.Container.Height - 16) / 2), 16, 16)
        myRectangle.X = myRectangle.X - 3 - 16

        If mIOBlocked = False Then
            myTrackedItem = ui_draw.uiDRAW_SVG(True, SVGImages.Item("button_open"), ImageLayout.Zoom, g, myRectangle, MyBase.mBackColor, Nothing)
            myTrackedItem.Tag = New String() {"button_open", "complex_open"}
            myTrackedItem.Tip = Languages.GetText("{1001,8966}: {20102,1011}").Trim
            myTrackedItem.Tip += vbCr + Replace(Languages.GetText("{1001,2673}"), "%s", "Ctrl + O")
            myTrackedItem.ToolTip = New ToolTip()
            Me.mTrackedItems.Add(myTrackedItem)
        Else
            ui_draw.uiDRAW_SVG(True, SVGImages.Item("button_open"), ImageLayout.Zoom, g, myRectangle, MyBase.mBackColor, Color.DarkGray)
        End If


        '--- import ships
        'start further left
        myIconOffset = myOffset - 3
        myIcon = Nothing
        myCaption = Nothing
        mySize = 20

        'move left before each icon
        myIconOffset -= mySize

        If globalImportShips Then
            myIcon = "button_import_ships"
            myCaption = "{1001,5000}"
        Else
            myIcon = "button_import_no_ships"
            myCaption = "{1001,5001}"
        End If

        myRectangle = ui_draw.uiGetRectangle(myIconOffset, CInt((MyBase.Container.Height - mySize) / 2), mySize, mySize)

        'draw icon
        If mIOBlocked = False Then
            myTrackedItem = ui_draw.uiDRAW_SVG(True, SVGImages.Item(myIcon), ImageLayout.Zoom, g, myRectangle, MyBase.mBackColor, Nothing)
            ' Both tag entries are the icon name, so the action reflects the current on/off state
            ' of the ship import setting.
            myTrackedItem.Tag = New String() {myIcon, myIcon}
            myTrackedItem.Tip = Languages.GetText("{1001,405}").Trim
            ' The caption reference is joined into the string given to Languages.GetText, so a
            ' single call resolves both references.
            myTrackedItem.Tip += vbCr + Languages.GetText("{1001,6}: " + myCaption).Trim
            myTrackedItem.ToolTip = New ToolTip()
            Me.mTrackedItems.Add(myTrackedItem)
        Else
            ui_draw.uiDRAW_SVG(True, SVGImages.Item(myIcon), ImageLayout.Zoom, g, myRectangle, MyBase.mBackColor, Color.DarkGray)
        End If


        '--- import equipments
        'start further left
        myOffset -= mySize

        'move left before each icon
        myIconOffset -= mySize

        If globalImportEquipments Then
            myIcon = "button_import_equip"
            myCaption = "{1001,5000}"
        Else
            myIcon = "button_import_no_equip"
            myCaption = "{1001,5001}"
        End If

        myRectangle = ui_draw.uiGetRectangle(myIconOffset, CInt((MyBase.Container.Height - mySize) / 2), mySize, mySize)

        'draw icon
        If mIOBlocked = False Then
            myTrackedItem = ui_draw.uiDRAW_SVG(True, SVGImages.Item(myIcon), ImageLayout.Zoom, g, myRectangle, MyBase.mBackColor, Nothing)
            myTrackedItem.Tag = New String() {myIcon, myIcon}
            myTrackedItem.Tip = Languages.GetText("{1001,405}").Trim
            myTrackedItem.Tip += vbCr + Languages.GetText("{1001,7935}: " + myCaption).Trim
            myTrackedItem.ToolTip = New ToolTip()
            Me.mTrackedItems.Add(myTrackedItem)
        Else
            ui_draw.uiDRAW_SVG(True, SVGImages.Item(myIcon), ImageLayout.Zoom, g, myRectangle, MyBase.mBackColor, Color.DarkGray)
        End If


        '--- import auto
        'start further left
        myOffset -= mySize + 3

        'move left before each icon
        myIconOffset -= mySize

        myEnabled = True
        myTooltipAddition = Nothing

        If globalImportAuto Then
            myIcon = "button_import_auto"
            myCaption = "{1001,5000}"

            ' Both file-watcher values must be set before the watched complex and file are
            ' appended to the tooltip; otherwise the addition stays Nothing and adds no text.
            If My.Forms.Form_Main.FileWatcherComplex IsNot Nothing And My.Forms.Form_Main.FileWatcherFile IsNot Nothing Then
                myTooltipAddition = vbCr + Languages.GetText("{20102,1011}: ") + GetComplexName(My.Forms.Form_Main.FileWatcherComplex, False)
                myTooltipAddition += vbCr + Languages.GetText("{1001,2604}: ") + My.Forms.Form_Main.FileWatcherFile
            End If

        Else
            myIcon = "button_import_no_auto"
            myCaption = "{1001,5001}"

            ' Automatic import that is switched off can only be turned on with an active complex,
            ' so without one the icon is drawn disabled.
            If complex Is Nothing Then
                myEnabled = False
            End If

        End If

        'draw icon
        myRectangle = ui_draw.uiGetRectangle(myIconOffset, CInt((MyBase.Container.Height - mySize) / 2), mySize, mySize)

        If mIOBlocked = False Then
            myTrackedItem = ui_draw.uiDRAW_SVG(myEnabled, SVGImages.Item(myIcon), ImageLayout.Zoom, g, myRectangle, MyBase.mBackColor, Nothing)
            ' A disabled auto icon is drawn but not tracked, so it cannot be clicked.
            If myEnabled Then
                myTrackedItem.Tag = New String() {myIcon, myIcon}
                myTrackedItem.Tip = Languages.GetText("{1001,405}").Trim
                myTrackedItem.Tip += vbCr + Languages.GetText("{1001,2498}: " + myCaption).Trim + myTooltipAddition
                myTrackedItem.ToolTip = New ToolTip()
                Me.mTrackedItems.Add(myTrackedItem)
            End If
        Else
            ' While blocked the auto icon is always drawn grey, whatever myEnabled holds.
            ui_draw.uiDRAW_SVG(True, SVGImages.Item(myIcon), ImageLayout.Zoom, g, myRectangle, MyBase.mBackColor, Color.DarkGray)
        End If

        'start further left
        myOffset -= mySize + 3

        'write complex caption
        If complex IsNot Nothing Then
            ' The caption fills the full height between the left buttons and the right icons,
            ' starting at myBaseOffset (38 after two buttons).
            myRectangle = ui_draw.uiGetRectangle(myBaseOffset, 0, myOffset - myBaseOffset, Container.Height)
            ui_draw.uiDRAW_Text(GetComplexName(complex, True), g, myRectangle, MyBase.mForeColor, MyBase.mBackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Lets outside code force a redraw, for example after a global import setting has changed.
    ''' </summary>
    Public Sub Update()
        Me.Painting()
    End Sub

    Private Sub Container_Resize(sender As Object, e As EventArgs)
        Me.Painting()
    End Sub

    ''' <summary>
    ''' Raised by the active complex node, so changes to the complex show without setting Complex
    ''' again.
    ''' </summary>
    Private Sub mActiveComplex_Updated() Handles mActiveComplex.Updated
        Painting()
    End Sub
End Class
