Imports System.Drawing.Drawing2D

''' <summary>
''' Draws one terraforming project onto the container panel. Each Paint_ section method receives dx
''' by value and dy by reference, so any indent a section adds stays inside that section while the
''' vertical position keeps growing. The page records hoverable and clickable regions in
''' mTrackedItems and reads each section's collapsed flag from mGroups.
''' </summary>
Public Class page_TerraformingProperties
    Inherits ui_Page_Template

    ''' <summary>
    ''' Node of the project being shown. While it is Nothing, a paint only clears the panel to the
    ''' background color.
    ''' </summary>
    Private mProject As xml_node

    ''' <summary>
    ''' Either argument may be Nothing. Without a container, handlers are not wired and Painting
    ''' exits at once. Without a scroll bar, the page always paints from scroll offset 0.
    ''' </summary>
    Sub New(container As Panel, scroll As myVScrollBar)

        'save properties
        Me.Container = container
        Me.Scroll = scroll

        'set default colors
        mForeColor = Color.Black
        mBackColor = Color.White

        'assign panel events
        If Me.Container IsNot Nothing Then
            ' The container's colors replace the black-on-white defaults, so the page matches the
            ' panel that hosts it.
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor
            ' Painting, mouse tracking, wheel scrolling and clicks for the whole page all arrive
            ' through the panel's events.
            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
        End If

        'assign scroll events
        If Me.Scroll IsNot Nothing Then
            ' Starts with an empty range; the range is only widened when UpdateScroll runs after a
            ' paint.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            ' A finished value change and a live drag both go to the same Scrolling handler.
            AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
        End If

        'init
        mGroupsState = New Collection
        mGroups = New Collection
        mEventEnabled = True

    End Sub

    ''' <summary>
    ''' Repaints with the current project and scroll position and changes no state, for callers that
    ''' only need a redraw.
    ''' </summary>
    Public Sub Update()

        Painting()

    End Sub


    ''' <summary>
    ''' Accepts either a project node or a project id string. A string is looked up in the projects
    ''' node list before use, and every assignment ends with a repaint.
    ''' </summary>
    Public Property Project As Object
        Get
            Return mProject
        End Get
        Set(value As Object)
            If TypeOf value Is String Then
                value = module_terraforming.Terraforming("projects").Nodes(value)
            End If
            ' Projects are compared by their id attribute. Assigning the same project again, even
            ' as a different node or as its id string, keeps the current scroll position and only
            ' repaints.
            If mProject Is Nothing OrElse (Not (mProject("id") = value("id"))) Then
                mProject = value
                ' Reset scroll every page change
                mEventEnabled = False
                ' mEventEnabled is cleared around this reset and then restored. Painting checks
                ' the same flag before it calls UpdateScroll.
                If Me.Scroll IsNot Nothing Then Me.Scroll.Value = 0
                mEventEnabled = True
            End If
            Painting()
        End Set
    End Property

    ''' <summary>
    ''' Builds a full frame off-screen and then copies it to the panel in one render. Tracked items
    ''' are rebuilt from scratch on every paint, so hover and click regions always match what was
    ''' last drawn.
    ''' </summary>
    Protected Overrides Sub Painting()

        If Me.Container Is Nothing Then Exit Sub

        ' get variables
        Dim mScrollY As Long = 0
        ' The scroll value is how many pixels of content lie above the panel's top edge.
        If Me.Scroll IsNot Nothing Then mScrollY = Me.Scroll.Value


        ' The starting y is shifted up by the scroll offset. With a top padding of 10 and a scroll
        ' value of 200, drawing starts at -190, and rows above the visible area fall outside the
        ' clip and are skipped.
        Dim mWindowY As Integer = Me.Container.Padding.Top - mScrollY
        Dim mWindowX As Integer = Me.Container.Padding.Left

        'clear variables
        InitTrackedItems()

        ' get drawing canvas
        Dim mDrawingCanvas As BufferedGraphics
        Dim mDrawingGraphic As Graphics
        Dim mContainerGraphic As Graphics = Nothing
        Try
            ' The buffer covers the panel's DisplayRectangle, and that area becomes
            ' g.VisibleClipBounds for every visibility test in the section methods.
            mContainerGraphic = Me.Container.CreateGraphics
            mDrawingCanvas = BufferedGraphicsManager.Current.Allocate(mContainerGraphic, Me.Container.DisplayRectangle)
            mDrawingGraphic = mDrawingCanvas.Graphics
        Catch ex As Exception
            If mContainerGraphic IsNot Nothing Then mContainerGraphic.Dispose()
            'error: most likely the app is closing or switching to another page
            Exit Sub
        End Try
        ' get drawing tools: pens n brushes
        Dim mGridPen As New Pen(Color.LightGray, 1)

        'clear canvas
        mDrawingGraphic.Clear(mBackColor)

        ' paint project
        If mProject IsNot Nothing Then
            ' mWindowY is passed by reference. After this call it holds the y just below the last
            ' row, and that value is what UpdateScroll receives.
            Paint_Project(mDrawingGraphic, mWindowX, mWindowY, mProject)
        End If


        ' finish paint cooy to buffer render to page
        mDrawingCanvas.Render(mContainerGraphic)

        ' free resources    
        mGridPen.Dispose()
        ' The Graphics belongs to the buffered canvas, so it is disposed before the canvas itself.
        mDrawingGraphic.Dispose()
        mDrawingCanvas.Dispose()
        mContainerGraphic.Dispose()

        ' UpdateScroll gets the offset used for this frame together with the final content bottom.
        ' It is skipped while mEventEnabled is False.
        If mEventEnabled Then
            UpdateScroll(mScrollY, mWindowY)
        End If

    End Sub

    ''' <summary>
    ''' Draws the header line (name and id) and the description group, then the remaining sections
    ''' in a fixed order. Each section appends its rows below the previous one through the shared
    ''' dy.
    ''' </summary>
    Private Sub Paint_Project(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)

        'load default brushes and pens
        Dim mFontBrush As New SolidBrush(mForeColor)
        Dim mGridPen As New Pen(Color.LightGray, 1)
        ' load default variables
        Dim mRect As Rectangle
        Dim mTrackedItem As uiTRACKED_ITEM
        Dim mGroupTrackedItems() As uiTRACKED_ITEM
        Dim mGroupColumn As uiGROUP_COLUMN
        Dim mGroupColumns() As uiGROUP_COLUMN

        ' draw name
        mTrackedItem = Nothing
        mGroupColumn = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        mGroupColumns = Nothing

        ' name
        mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
        ' Rows that do not intersect the visible area are not drawn or tracked, but dy still
        ' advances below. This keeps the total content height correct for the scroll bar no matter
        ' where the view is scrolled.
        If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
            mTrackedItem = uiDRAW_Text(Languages.GetText(project("name") & ":"), g, mRect, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT)
            ' The bold name label's measured width moves the rectangle right, so the id is drawn
            ' directly after the label in green.
            mRect.X += mTrackedItem.TrackRect.Width
            mRect.Width -= mTrackedItem.TrackRect.Width
            mTrackedItem = uiDRAW_Text(project("id"), g, mRect, Color.Green, mBackColor, uiF_NORMAL, uiSF_LEFT)
            ' The id becomes a clipboard item whose Tag holds the id text.
            mTrackedItem.Tag = project("id")
            mTrackedItem.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
            mTrackedItems.Add(mTrackedItem)
        End If
        ' Advances by the full cell height even when the line was off-screen.
        dy += mRect.Height

        ' description
        Dim mDescription As String = Languages.GetText(project("description"))
        ' The whole description group, caption included, is left out when the description text is
        ' Nothing.
        If mDescription IsNot Nothing Then
            ' draw category
            mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            ' set group information
            SetGroup("description", Nothing)
            If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                ' The caption shows the collapse state stored for the "description" key. That key
                ' is registered by the SetGroup call just before it.
                mGroupTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, mGroups("description").Collapsed, g, mRect, uiF_BOLD, mGroupBackColor, mForeColor)
                ' Tracking is done by hand here instead of through SetTrackedItems. Index 0 is the
                ' collapser and is tagged with the group object, and index 1 is added only when it
                ' has tooltip text.
                mGroupTrackedItems(0).Tag = mGroups("description")
                mTrackedItems.Add(mGroupTrackedItems(0))
                If mGroupTrackedItems(1).Tip.Length Then
                    mGroupTrackedItems(1).ToolTip = New ToolTip
                    mTrackedItems.Add(mGroupTrackedItems(1))
                End If
            End If
            dy += mRect.Height

            ' draw description
            If Not mGroups("description").Collapsed AndAlso mDescription IsNot Nothing Then
                Dim mSize As SizeF
                Dim mMaxWidth As Integer

                ' The text width leaves room for one cell-height indent on the left and a 5 pixel
                ' margin on the right.
                mMaxWidth = g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT
                ' MeasureString wraps at mMaxWidth, so mSize.Height covers all wrapped lines. Fix
                ' drops the fraction and 3 pixels are added; a measured 47.6 gives a 50 pixel tall
                ' rectangle.
                mSize = g.MeasureString(mDescription, uiF_NORMAL, mMaxWidth, uiSF_LEFT)
                mRect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, mMaxWidth, Fix(mSize.Height) + 3)
                If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                    mTrackedItem = uiDRAW_Text(mDescription, g, mRect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False)
                    mTrackedItem.Tag = mDescription
                    mTrackedItem.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    If mTrackedItem.Tip.Length Then
                        mTrackedItem.ToolTip = New ToolTip
                    End If
                    mTrackedItems.Add(mTrackedItem)
                End If
                dy += mRect.Height
                ' A grid line is drawn one pixel below the text, and the extra 3 pixels of dy keep
                ' the next section below that line.
                g.DrawLine(mGridPen, mRect.X, mRect.Y + mRect.Height + 1, mRect.X + mRect.Width, mRect.Y + mRect.Height + 1)
                dy += 3
            End If
        End If

        ' This call order decides the vertical order of the sections on the page.
        Paint_ProjectInfo(g, dx, dy, project)

        Paint_Project_RemovedProjects(g, dx, dy, project)
        Paint_Project_Conditions(g, dx, dy, project)
        Paint_Project_Effects(g, dx, dy, project)
        Paint_Project_SideEffects(g, dx, dy, project)
        Paint_Project_Rebates(g, dx, dy, project)

        Paint_Project_Resources(g, dx, dy, project)
        Paint_Project_Deliveries(g, dx, dy, project)


        'clear graphic tools
        mFontBrush.Dispose()
        mGridPen.Dispose()

    End Sub

    ''' <summary>
    ''' Exits without drawing a caption when none of duration, a non-zero repeat cooldown, chance,
    ''' version or research is present. Because And is used rather than AndAlso, every part of the
    ''' test is evaluated.
    ''' </summary>
    Private Sub Paint_ProjectInfo(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)

        If (project("duration") Is Nothing _
        And (project("repeatcooldown") Is Nothing OrElse project("repeatcooldown") = 0) _
        And project("chance") Is Nothing _
        And project("version") Is Nothing _
        And project("research") Is Nothing) Then Exit Sub

        'load default brushes
        Dim mFontBrush As New SolidBrush(mForeColor)
        ' load default variables
        Dim mRect As Rectangle
        Dim mGroupTrackedItems() As uiTRACKED_ITEM
        ' A single bold right-aligned value column, two cells plus 3 pixels wide. It is reused for
        ' every row by only changing its Text.
        Dim mGroupColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2 + 3)
        Dim mGroupColumns() As uiGROUP_COLUMN = Nothing
        Dim mObject As Object = Nothing

        ' draw category
        mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' set group information
        SetGroup("properties", Nothing)
        If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
            mGroupTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,1201}"), Nothing, mGroups("properties").Collapsed, g, mRect, uiF_BOLD, mGroupBackColor, mForeColor)
            SetTrackedItems(mGroupTrackedItems, "properties")
        End If
        dy += mRect.Height
        ' Rows inside the group are indented by one cell height. dx is by value, so the caller's
        ' indent is unchanged.
        dx += uiSIZE_CELL_HEIGHT

        If Not mGroups("properties").Collapsed Then

            ' draw research
            mObject = project("research")
            If mObject IsNot Nothing Then
                ' The research value is a ware id. The row appears only when Wares.Item finds that
                ' ware, and it shows the ware's translated name.
                Dim mWare As xml_node = Wares.Item(mObject)
                If mWare IsNot Nothing Then
                    mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                    ' set group information
                    If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                        mGroupColumn.Text = Languages.GetText(mWare("name"))
                        mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn}
                        mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText("{1001,3846}").Trim, mGroupColumns, g, mRect, uiF_NORMAL, mBackColor, mForeColor)
                        SetTrackedItems(mGroupTrackedItems)
                    End If
                    dy += mRect.Height
                End If
            End If

            ' draw duration
            mObject = project("duration")
            If mObject IsNot Nothing Then
                mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' set group information
                If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                    ' The raw duration is converted to Integer and formatted by ui_FormatTime.
                    mGroupColumn.Text = ui_FormatTime(CInt(mObject), True)
                    mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn}
                    mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText("{1001,3813}").Trim, mGroupColumns, g, mRect, uiF_NORMAL, mBackColor, mForeColor)
                    SetTrackedItems(mGroupTrackedItems)
                End If
                dy += mRect.Height
            End If

            ' draw repeat cooldown
            mObject = project("repeatcooldown")
            ' A cooldown of 0 is treated as absent, which matches the early-exit test at the top
            ' of the method.
            If mObject IsNot Nothing AndAlso Not (mObject = 0) Then
                mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' set group information
                If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                    mGroupColumn.Text = ui_FormatTime(CInt(mObject), True)
                    If mObject = 0 Then mGroupColumn.Text = "---"
                    mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn}
                    mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText("{1001,3814}").Trim, mGroupColumns, g, mRect, uiF_NORMAL, mBackColor, mForeColor)
                    SetTrackedItems(mGroupTrackedItems)
                End If
                dy += mRect.Height
            End If

            ' draw chance
            mObject = project("chance")
            If mObject IsNot Nothing Then
                mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' set group information
                If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                    ' The chance is shown as stored with a percent sign appended, so 25 is shown
                    ' as "25%".
                    mGroupColumn.Text = mObject.ToString & "%"
                    mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn}
                    mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText("{1001,3818}").Trim, mGroupColumns, g, mRect, uiF_NORMAL, mBackColor, mForeColor)
                    SetTrackedItems(mGroupTrackedItems)
                End If
                dy += mRect.Height
            End If

        End If

        'clear graphic tools
        mFontBrush.Dispose()

    End Sub

    ''' <summary>
    ''' Lists each effect node's stat with its signed change. The stat is looked up by id in the
    ''' stats node list. The method exits without a caption when there is no effects node or it has
    ''' no children.
    ''' </summary>
    Private Sub Paint_Project_Effects(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)

        If project("effects") Is Nothing Then Exit Sub
        If project("effects").Nodes.Count = 0 Then Exit Sub

        'load default brushes
        Dim mFontBrush As New SolidBrush(mForeColor)
        ' load default variables
        Dim mRect As Rectangle
        Dim mGroupTrackedItems() As uiTRACKED_ITEM
        Dim mGroupColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2 + 3)
        Dim mGroupColumns() As uiGROUP_COLUMN = Nothing

        ' draw category
        mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' set group information
        SetGroup("effects", Nothing)
        If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
            mGroupTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,3811}"), mGroupColumns, mGroups("effects").Collapsed, g, mRect, uiF_BOLD, mGroupBackColor, mForeColor)
            SetTrackedItems(mGroupTrackedItems, "effects")
        End If
        dy += mRect.Height
        dx += uiSIZE_CELL_HEIGHT

        ' draw items
        mNextItemIsOdd = True
        If Not mGroups("effects").Collapsed Then
            ' This local shadows the field of the same name, so the field is reached through
            ' Me.mBackColor.
            Dim mBackColor As Color
            ' A Continue For in this loop skips both the dy advance and the stripe toggle. A
            ' skipped effect therefore leaves no gap and does not break the alternating row
            ' colors. A zero change without a value attribute is not listed, on screen or off.
            For Each mEffect As xml_node In project("effects").Nodes
                If CType(mEffect("change"), Integer) = 0 AndAlso mEffect("value") Is Nothing Then Continue For
                mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' set group information
                If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                    ' Rows alternate between the page background and mEvenBackColor, starting with
                    ' the page background because mNextItemIsOdd was set to True.
                    mBackColor = Me.mBackColor : If Not mNextItemIsOdd Then mBackColor = Me.mEvenBackColor
                    Dim mTerraformingStat As xml_node = terraforming("stats").Nodes(mEffect("stat"))
                    ' A stat counts as inverted only when it is marked dynamic and also has range
                    ' child nodes. For those stats, a decrease is colored green and an increase
                    ' dark red.
                    Dim mDynamicStat As Boolean = mTerraformingStat("dynamic")
                    Dim mChange As Integer = mEffect("change")
                    If mChange < 0 Then
                        ' The custom format groups digits in threes with spaces, and Trim removes
                        ' the padding left by empty placeholders. A change of -1500 is shown as
                        ' "-1 500".
                        mGroupColumn.Text = "-" & Format(Math.Abs(mChange), "### ### ### ### ##0").Trim
                        If mDynamicStat And mTerraformingStat.Nodes.Count > 0 Then mGroupColumn.ForeColor = Color.Green Else mGroupColumn.ForeColor = Color.DarkRed
                    ElseIf mChange > 0 Then
                        mGroupColumn.Text = "+" & Format(Math.Abs(mChange), "### ### ### ### ##0").Trim
                        If mDynamicStat And mTerraformingStat.Nodes.Count > 0 Then mGroupColumn.ForeColor = Color.DarkRed Else mGroupColumn.ForeColor = Color.Green
                    Else
                        ' A zero change falls back to the effect's value attribute.
                        mGroupColumn.Text = Format(mEffect("value"), "### ### ### ### ##0").Trim
                        mGroupColumn.ForeColor = mForeColor
                    End If
                    mGroupColumn.BackColor = mBackColor
                    mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn}
                    ' The row label is the stat's translated name, and the column carries the
                    ' formatted number in the chosen color.
                    mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText(mTerraformingStat("name")).Trim, mGroupColumns, g, mRect, uiF_NORMAL, mBackColor, mForeColor)
                    SetTrackedItems(mGroupTrackedItems)
                End If
                dy += mRect.Height

                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If


        'clear graphic tools
        mFontBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Shows, for each condition, the stat states it allows. Stats with range nodes get one small
    ''' colored box per state, and stats without ranges get a number.
    ''' </summary>
    Private Sub Paint_Project_Conditions(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)

        If project("conditions") Is Nothing Then Exit Sub
        If project("conditions").Nodes.Count = 0 Then Exit Sub

        'load default brushes
        Dim mFontBrush As New SolidBrush(mForeColor)
        ' load default variables
        Dim mRect As Rectangle
        Dim mTrackedItem As uiTRACKED_ITEM = Nothing
        Dim mGroupTrackedItems() As uiTRACKED_ITEM = Nothing
        Dim mGroupColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_LEFT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2 + 3)
        Dim mGroupColumns() As uiGROUP_COLUMN = Nothing

        ' draw category
        mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' set group information
        SetGroup("conditions", Nothing)
        If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
            mGroupTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,3810}"), mGroupColumns, mGroups("conditions").Collapsed, g, mRect, uiF_BOLD, mGroupBackColor, mForeColor)
            SetTrackedItems(mGroupTrackedItems, "conditions")
        End If
        dy += mRect.Height
        dx += uiSIZE_CELL_HEIGHT

        ' draw items
        mNextItemIsOdd = True
        If Not mGroups("conditions").Collapsed Then
            Dim mBackColor As Color
            Dim mStepSize As Integer
            Dim mStepsAvailable As Integer
            Dim mValueMin As Integer
            Dim mValueMax As Integer
            For Each mCondition As xml_node In project("conditions").Nodes
                ' The stat node is found by the condition's stat id. Its child nodes are the
                ' ranges, each carrying a state, an end value and a color.
                Dim mTerraformingStat As xml_node = terraforming("stats").Nodes(mCondition("stat"))

                ' get min/max condition range
                mStepsAvailable = GetStatMaxValus(mTerraformingStat)
                'span variables
                mValueMin = 0
                mValueMax = mStepsAvailable
                'get explicitly defined values
                If mCondition("min") IsNot Nothing Then mValueMin = GetStatValue(mTerraformingStat, CInt(mCondition("min")))
                If mCondition("max") IsNot Nothing Then mValueMax = GetStatValue(mTerraformingStat, CInt(mCondition("max")))
                'override explicitly with fixed numbers
                If mCondition("minvalue") IsNot Nothing Then mValueMin = CInt(mCondition("minvalue"))
                If mCondition("maxvalue") IsNot Nothing Then mValueMax = CInt(mCondition("maxvalue"))

                mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' The row height is saved here because mRect is reused below for the value boxes.
                ' dy must still advance by exactly one row.
                mStepSize = mRect.Height
                ' set group information
                If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                    mBackColor = Me.mBackColor : If Not mNextItemIsOdd Then mBackColor = Me.mEvenBackColor
                    ' Only stats without range nodes put a number in the value column, and that
                    ' number is the lower bound.
                    If mStepsAvailable = -1 Then mGroupColumn.Text = Format(mValueMin, "### ### ### ### ##0").Trim Else mGroupColumn.Text = ""
                    mGroupColumn.BackColor = mBackColor
                    mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn}
                    mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText(mTerraformingStat("name")).Trim, mGroupColumns, g, mRect, uiF_NORMAL, mBackColor, mForeColor)
                    SetTrackedItems(mGroupTrackedItems)

                    ' draw value ranges
                    If mStepsAvailable > 0 Then
                        ' The boxes sit inside the row's drawn area, starting 5 pixels from its
                        ' left edge. Each box is a square whose side equals the row height.
                        Dim mRectBar As Rectangle = mGroupTrackedItems(0).DrawRect
                        Dim mX As Integer = mRectBar.X + 5
                        Dim mEnabled As Boolean
                        Dim mText As String
                        For mValue = 1 To mStepsAvailable
                            mEnabled = False
                            ' The box tooltip text is wrapped at about 40 characters per line by
                            ' GetStatValueDescription.
                            mText = GetStatValueDescription(mTerraformingStat, mValue, 40)
                            ' Example: with 10 states, min 3 and max 5, only boxes 3, 4 and 5 are
                            ' drawn, packed from the left, because mX advances only for drawn
                            ' boxes. When mValueMax is 0, every state is drawn as a disabled box.
                            If mValue >= mValueMin And mValue <= mValueMax Then mEnabled = True
                            If Not mEnabled And mValueMax <> 0 Then Continue For   'this is a exclusion list, state are not listed

                            ' draw value box
                            mRect = uiGetRectangle(mX, mRectBar.Y, mRectBar.Height, mRectBar.Height)
                            ' Each box takes the color of the range that covers its value.
                            mTrackedItem = uiDRAW_Valuebox(mEnabled, g, mRect, mBackColor, GetStatValueColor(mTerraformingStat, mValue))
                            mX += mRectBar.Height
                            ' add to tracking
                            If mText Is Nothing = False Then
                                mTrackedItem.Tip = mText
                                SetTrackedItems(New uiTRACKED_ITEM() {mTrackedItem})
                            End If
                        Next
                    End If
                End If
                dy += mStepSize

                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If

        'clear graphic tools
        mFontBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Lists resource wares scaled so that their summed cost approaches the project's
    ''' resources.price value. Each row shows the scaled amount and price, and a total row follows.
    ''' </summary>
    Private Sub Paint_Project_Resources(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)

        If project("resources") Is Nothing Then Exit Sub
        If project("resources").Nodes.Count = 0 Then Exit Sub

        'load default brushes
        Dim mFontBrush As New SolidBrush(mForeColor)
        ' load default variables
        Dim mRect As Rectangle
        Dim mGroupTrackedItem As uiTRACKED_ITEM = Nothing
        Dim mGroupTrackedItems() As uiTRACKED_ITEM = Nothing
        Dim mGroupColumn1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim mGroupColumn2 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim mGroupColumns() As uiGROUP_COLUMN = Nothing

        ' get total price of all resources
        Dim mMaximumPrice As Long = CLng(project("resources.price"))
        Dim mCurrentPrice As Long = 0
        ' The unscaled cost is the sum of each ware's price.max times its amount. For example, 100
        ' of a 2,000 ware plus 50 of a 2,000 ware gives 300,000.
        For Each mResource As xml_node In project("resources").Nodes
            Dim mWare As xml_node = Wares.Item(mResource("ware"))
            mCurrentPrice += mWare("price.max") * mResource("amount")
        Next
        ' With a zero summed cost nothing is drawn, not even the caption, and the division below
        ' is never reached.
        If mCurrentPrice = 0 Then Exit Sub

        ' get multiplier
        Dim mPriceMultiplier As Integer = 1
        If mMaximumPrice > 0 Then
            ' The multiplier is the truncated ratio of the stated price to the summed cost. A
            ' stated 1,000,000 against 300,000 gives 3, so amounts are tripled and the rows total
            ' 900,000. A stated price below the summed cost, or a missing or zero stated
            ' price, keeps the multiplier at 1.
            mPriceMultiplier = Math.Max(1, CInt(Fix(mMaximumPrice / mCurrentPrice)))
        End If

        ' draw category
        mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' set group information
        SetGroup("resources", Nothing)
        If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
            ' The caption carries two column headers that line up with the amount and price
            ' columns of the rows.
            mGroupColumn1.Text = Languages.GetText("{1001,1202}")
            mGroupColumn2.Text = Languages.GetText("{1001,3284}")
            mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn1, mGroupColumn2}
            mGroupTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,7411}"), mGroupColumns, mGroups("resources").Collapsed, g, mRect, uiF_BOLD, mGroupBackColor, mForeColor)
            SetTrackedItems(mGroupTrackedItems, "resources")
        End If
        dy += mRect.Height
        dx += uiSIZE_CELL_HEIGHT

        ' draw items
        mNextItemIsOdd = True
        If Not mGroups("resources").Collapsed Then
            ' The header columns were centered and normal weight. Rows switch them to
            ' right-aligned bold numbers.
            mGroupColumn1.Format = uiSF_RIGHT
            mGroupColumn1.Font = uiF_BOLD
            mGroupColumn1.BackColor = Me.mBackColor
            mGroupColumn2.Format = uiSF_RIGHT
            mGroupColumn2.Font = uiF_BOLD
            mGroupColumn2.BackColor = Me.mBackColor
            Dim mBackColor As Color
            Dim mPriceTotal As Long = 0
            For Each mResource As xml_node In project("resources").Nodes
                mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' set group information
                If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                    mBackColor = Me.mBackColor : If Not mNextItemIsOdd Then mBackColor = Me.mEvenBackColor
                    Dim mWare As xml_node = Wares.Item(mResource("ware"))
                    ' The ware's transport type chooses the color of the row label.
                    Dim mColor As Color = ui_WareTransportColor(mWare("transport"))
                    Dim mAmount As Long = mResource("amount") * mPriceMultiplier
                    Dim mPrice As Long = mAmount * mWare("price.max")
                    mGroupColumn1.Text = Format(mAmount, "### ### ### ### ##0").Trim
                    mGroupColumn2.Text = Format(mPrice, "### ### ### ### ##0").Trim & " " & Languages.GetText("{1001,101}").Trim

                    mGroupColumn1.BackColor = mBackColor
                    mGroupColumn2.BackColor = mBackColor

                    mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn1, mGroupColumn2}
                    mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText(mWare("name")).Trim, mGroupColumns, g, mRect, uiF_NORMAL, mBackColor, mColor)
                    SetTrackedItems(mGroupTrackedItems)
                End If
                ' The total row shows the sum accumulated here over every row, drawn or not.
                Dim mTotalWare As xml_node = Wares.Item(mResource("ware"))
                Dim mTotalAmount As Long = mResource("amount") * mPriceMultiplier
                mPriceTotal += mTotalAmount * mTotalWare("price.max")
                dy += mRect.Height

                mNextItemIsOdd = Not mNextItemIsOdd
            Next

            '---------------------------
            ' calculate total
            mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            ' set group information
            If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                mBackColor = Me.mBackColor : If Not mNextItemIsOdd Then mBackColor = Me.mEvenBackColor
                ' The total row reuses the price column only, so its figure lines up under the row
                ' prices.
                mGroupColumn2.Text = Format(mPriceTotal, "### ### ### ### ##0").Trim & " " & Languages.GetText("{1001,101}").Trim
                mGroupColumn2.BackColor = mBackColor
                mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn2}
                ' The trailing uiSF_RIGHT is passed together with the total label.
                mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText("{1001,2442}").Trim, mGroupColumns, g, mRect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, uiSF_RIGHT)
                SetTrackedItems(mGroupTrackedItems)
            End If
            dy += mRect.Height
            mNextItemIsOdd = Not mNextItemIsOdd
        End If

        'clear graphic tools
        mFontBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Lists delivered wares with their amounts. Each delivery names a macro, which is resolved to
    ''' a ware through GetWareByRef.
    ''' </summary>
    Private Sub Paint_Project_Deliveries(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)

        If project("deliveries") Is Nothing Then Exit Sub
        If project("deliveries").Nodes.Count = 0 Then Exit Sub

        'load default brushes
        Dim mFontBrush As New SolidBrush(mForeColor)
        ' load default variables
        Dim mRect As Rectangle
        Dim mGroupTrackedItem As uiTRACKED_ITEM = Nothing
        Dim mGroupTrackedItems() As uiTRACKED_ITEM = Nothing
        ' The single amount column spans two cells plus 3 pixels, the same width as the value
        ' columns of the other single-column sections.
        Dim mGroupColumn1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2 + 3)
        Dim mGroupColumns() As uiGROUP_COLUMN = Nothing

        ' draw category
        mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' set group information
        SetGroup("deliveries", Nothing)
        If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
            mGroupColumn1.Text = Languages.GetText("{1001,1202}")
            mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn1}
            mGroupTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,8}"), mGroupColumns, mGroups("deliveries").Collapsed, g, mRect, uiF_BOLD, mGroupBackColor, mForeColor)
            SetTrackedItems(mGroupTrackedItems, "deliveries")
        End If
        dy += mRect.Height
        dx += uiSIZE_CELL_HEIGHT

        ' draw items
        mNextItemIsOdd = True
        If Not mGroups("deliveries").Collapsed Then
            mGroupColumn1.Format = uiSF_RIGHT
            mGroupColumn1.Font = uiF_BOLD
            mGroupColumn1.BackColor = Me.mBackColor
            Dim mBackColor As Color
            For Each mDelivery As xml_node In project("deliveries").Nodes
                mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' set group information
                If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                    mBackColor = Me.mBackColor : If Not mNextItemIsOdd Then mBackColor = Me.mEvenBackColor
                    Dim mWare As xml_node = module_ware.GetWareByRef(mDelivery("macro"))
                    Dim mColor As Color = ui_WareTransportColor(mWare("transport"))
                    ' Amounts are shown as stored, with no price multiplier, unlike the resources
                    ' section.
                    Dim mAmount As Long = mDelivery("amount")
                    mGroupColumn1.Text = Format(mAmount, "### ### ### ### ##0").Trim
                    mGroupColumn1.BackColor = mBackColor
                    mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn1}
                    mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText(mWare("name")).Trim, mGroupColumns, g, mRect, uiF_NORMAL, mBackColor, mColor)
                    SetTrackedItems(mGroupTrackedItems)
                End If
                dy += mRect.Height

                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If

        'clear graphic tools
        mFontBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Lists rebates. A rebate on a single ware shows its value with the currency text; a rebate on
    ''' a ware group shows its value as a percentage.
    ''' </summary>
    Private Sub Paint_Project_Rebates(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)

        If project("rebates") Is Nothing Then Exit Sub
        If project("rebates").Nodes.Count = 0 Then Exit Sub

        'load default brushes
        Dim mFontBrush As New SolidBrush(mForeColor)
        ' load default variables
        Dim mRect As Rectangle
        Dim mGroupTrackedItem As uiTRACKED_ITEM = Nothing
        Dim mGroupTrackedItems() As uiTRACKED_ITEM = Nothing
        Dim mGroupColumn1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim mGroupColumns() As uiGROUP_COLUMN = Nothing

        ' draw category
        mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' set group information
        SetGroup("rebates", Nothing)
        If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
            mGroupTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,3820}"), mGroupColumns, mGroups("rebates").Collapsed, g, mRect, uiF_BOLD, mGroupBackColor, mForeColor)
            SetTrackedItems(mGroupTrackedItems, "rebates")
        End If
        dy += mRect.Height
        dx += uiSIZE_CELL_HEIGHT

        ' draw items
        mNextItemIsOdd = True
        If Not mGroups("rebates").Collapsed Then
            mGroupColumn1.Format = uiSF_RIGHT
            mGroupColumn1.Font = uiF_BOLD
            mGroupColumn1.BackColor = Me.mBackColor
            Dim mBackColor As Color
            For Each mRebate As xml_node In project("rebates").Nodes
                mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' set group information
                If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                    mBackColor = Me.mBackColor : If Not mNextItemIsOdd Then mBackColor = Me.mEvenBackColor
                    Dim name As String = ""
                    Dim mColor As Color = mForeColor
                    ' The value is read once and formatted differently depending on which kind of
                    ' rebate matches below.
                    Dim mValue As Integer = mRebate("value")
                    Dim mValid As Boolean = False
                    If mRebate("ware") IsNot Nothing Then
                        Dim mWare As xml_node = Wares.Item(mRebate("ware"))
                        name = mWare("name")
                        mColor = ui_WareTransportColor(mWare("transport"))
                        mGroupColumn1.Text = Format(mValue, "### ### ### ### ##0").Trim & " " & Languages.GetText("{1001,101}").Trim
                        mValid = True
                    End If
                    ' When a node has both ware and waregroup, this branch runs second and
                    ' overwrites the name, color and text, so the ware group form is what is
                    ' shown.
                    If mRebate("waregroup") IsNot Nothing Then
                        ' Ware groups are looked up in the groups node list of WaresDefaults, not
                        ' in Wares.
                        Dim mWaregroup As xml_node = WaresDefaults("groups").Nodes(mRebate("waregroup"))
                        name = mWaregroup("name")
                        mColor = mForeColor
                        mGroupColumn1.Text = Format(mValue, "### ### ### ### ##0").Trim & "%"
                        mValid = True
                    End If
                    ' A rebate with neither attribute is skipped without advancing dy or toggling
                    ' the stripe.
                    If mValid = False Then Continue For
                    mGroupColumn1.BackColor = mBackColor
                    mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn1}
                    mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText(name).Trim, mGroupColumns, g, mRect, uiF_NORMAL, mBackColor, mColor)
                    SetTrackedItems(mGroupTrackedItems)
                End If
                dy += mRect.Height

                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If

        'clear graphic tools
        mFontBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Lists side effects with a change column and a chance column. Three forms are read: a stat
    ''' change, a project trigger and a setback, checked in that order so the first attribute
    ''' present decides the form.
    ''' </summary>
    Private Sub Paint_Project_SideEffects(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)

        If project("sideeffects") Is Nothing Then Exit Sub
        If project("sideeffects").Nodes.Count = 0 Then Exit Sub

        'load default brushes
        Dim mFontBrush As New SolidBrush(mForeColor)
        ' load default variables
        Dim mRect As Rectangle
        Dim mGroupTrackedItems() As uiTRACKED_ITEM
        Dim mGroupColumn1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim mGroupColumn2 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim mGroupColumns() As uiGROUP_COLUMN = Nothing

        ' draw category
        mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' set group information
        SetGroup("sideeffects", Nothing)
        If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
            mGroupColumn1.Text = Languages.GetText("{1001,3817}").Trim
            mGroupColumn2.Text = Languages.GetText("{1001,3818}").Trim
            mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn1, mGroupColumn2}
            mGroupTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,3812}"), mGroupColumns, mGroups("sideeffects").Collapsed, g, mRect, uiF_BOLD, mGroupBackColor, mForeColor)
            SetTrackedItems(mGroupTrackedItems, "sideeffects")
        End If
        dy += mRect.Height
        dx += uiSIZE_CELL_HEIGHT

        ' draw items
        mNextItemIsOdd = True
        If Not mGroups("sideeffects").Collapsed Then
            ' The headers were centered and normal weight; rows use right-aligned bold text in
            ' both columns.
            mGroupColumn1.Format = uiSF_RIGHT
            mGroupColumn1.Font = uiF_BOLD
            mGroupColumn1.BackColor = Me.mBackColor
            mGroupColumn2.Format = uiSF_RIGHT
            mGroupColumn2.Font = uiF_BOLD
            mGroupColumn2.BackColor = Me.mBackColor
            Dim mBackColor As Color
            For Each mSideEffect As xml_node In project("sideeffects").Nodes
                ' A stat side effect with a zero or missing chance, or with a zero change and no
                ' value, is skipped on screen or off.
                If mSideEffect("stat") IsNot Nothing AndAlso CType(mSideEffect("chance"), Integer) <= 0 Then Continue For
                If mSideEffect("stat") IsNot Nothing AndAlso CType(mSideEffect("change"), Integer) = 0 AndAlso mSideEffect("value") Is Nothing Then Continue For
                mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' set group information
                If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                    mBackColor = Me.mBackColor : If Not mNextItemIsOdd Then mBackColor = Me.mEvenBackColor
                    Dim mValid As Boolean = False
                    Dim name As String = ""
                    If mSideEffect("stat") IsNot Nothing Then
                        Dim mTerraformingStat As xml_node = terraforming("stats").Nodes(mSideEffect("stat"))
                        name = mTerraformingStat("name")
                        Dim change As Integer = mSideEffect("change")
                        Dim chance As Integer = mSideEffect("chance")
                        ' Unlike the effects section, the colors here never invert for dynamic
                        ' stats: a decrease is always LimeGreen and an increase always DarkRed.
                        If change < 0 Then
                            mGroupColumn1.Text = "-" & Format(Math.Abs(change), "### ### ### ### ##0").Trim
                            mGroupColumn1.ForeColor = Color.LimeGreen
                        ElseIf change > 0 Then
                            mGroupColumn1.Text = "+" & Format(Math.Abs(change), "### ### ### ### ##0").Trim
                            mGroupColumn1.ForeColor = Color.DarkRed
                        Else
                            ' A zero change falls back to the value attribute.
                            mGroupColumn1.Text = Format(mSideEffect("value"), "### ### ### ### ##0").Trim
                            mGroupColumn1.ForeColor = mForeColor
                        End If
                        'draw chance
                        mGroupColumn2.Text = Format(chance, "### ### ### ### ##0").Trim & "%"
                        ' The chance takes the same color as the change, so both columns of a row
                        ' match.
                        mGroupColumn2.ForeColor = mGroupColumn1.ForeColor
                        If mSideEffect("project") IsNot Nothing Then
                            Dim mTerraformingProject As xml_node = terraforming("projects").Nodes(mSideEffect("project"))
                            ' When the side effect also names a project that exists, the label
                            ' becomes the project name followed by the stat name, with the
                            ' parentheses written as "\(" and "\)" in the string passed to
                            ' Languages.GetText.
                            If mTerraformingProject IsNot Nothing Then name = mTerraformingProject("name") & " \(" & name & "\)"
                        End If
                        mValid = True
                    ElseIf mSideEffect("project") IsNot Nothing Then
                        ' A project-only side effect uses its text attribute as the label and
                        ' leaves the change column blank.
                        name = mSideEffect("text")
                        Dim mTerraformingProject As xml_node = terraforming("projects").Nodes(mSideEffect("project"))
                        If mTerraformingProject IsNot Nothing Then name = mTerraformingProject("name") & " \(" & name & "\)"
                        mGroupColumn1.Text = ""
                        mGroupColumn2.Text = Format(mSideEffect("chance"), "### ### ### ### ##0").Trim & "%"
                        mGroupColumn2.ForeColor = Color.DarkRed
                        mValid = True
                    ElseIf mSideEffect("setback") IsNot Nothing Then
                        ' A setback row reuses the first column header's language key as its label
                        ' and shows the raw setback value.
                        name = "{1001,3817}"
                        mGroupColumn1.Text = mSideEffect("setback")
                        mGroupColumn1.ForeColor = Color.DarkRed
                        mGroupColumn2.Text = mSideEffect("chance") & "%"
                        mGroupColumn2.ForeColor = Color.DarkRed
                        mValid = True
                    End If
                    If mValid = False Then Continue For
                    mGroupColumn1.BackColor = mBackColor
                    mGroupColumn2.BackColor = mBackColor
                    mGroupColumns = New uiGROUP_COLUMN() {mGroupColumn1, mGroupColumn2}
                    ' name may be a language key or plain text. Both kinds are passed through
                    ' Languages.GetText before drawing.
                    mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText(name).Trim, mGroupColumns, g, mRect, uiF_NORMAL, mBackColor, mForeColor)
                    SetTrackedItems(mGroupTrackedItems)
                End If
                dy += mRect.Height

                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If


        'clear graphic tools
        mFontBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Lists projects that this project removes, by the name of each referenced project.
    ''' </summary>
    Private Sub Paint_Project_RemovedProjects(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)

        If project("removedprojects") Is Nothing Then Exit Sub
        If project("removedprojects").Nodes.Count = 0 Then Exit Sub

        'load default brushes
        Dim mFontBrush As New SolidBrush(mForeColor)
        ' load default variables
        Dim mRect As Rectangle
        Dim mGroupTrackedItems() As uiTRACKED_ITEM

        ' draw category
        mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' set group information
        SetGroup("removedprojects", Nothing)
        If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
            mGroupTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,3848}"), Nothing, mGroups("removedprojects").Collapsed, g, mRect, uiF_BOLD, mGroupBackColor, mForeColor)
            SetTrackedItems(mGroupTrackedItems, "removedprojects")
        End If
        dy += mRect.Height
        dx += uiSIZE_CELL_HEIGHT

        ' draw items
        mNextItemIsOdd = True
        If Not mGroups("removedprojects").Collapsed Then
            Dim mBackColor As Color
            For Each mRemovedProject As xml_node In project("removedprojects").Nodes
                ' An id with no matching project is skipped without advancing dy, on screen or off,
                ' so unknown references take up no space.
                If Not terraforming("projects").Nodes.Contains(mRemovedProject("id")) Then Continue For
                mRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' set group information
                If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then
                    mBackColor = Me.mBackColor : If Not mNextItemIsOdd Then mBackColor = Me.mEvenBackColor
                    Dim mTerraformingProject As xml_node = terraforming("projects").Nodes(mRemovedProject("id"))
                    mGroupTrackedItems = uiDraw_GroupItem(True, Languages.GetText(mTerraformingProject("name")).Trim, Nothing, g, mRect, uiF_NORMAL, mBackColor, mForeColor)
                    SetTrackedItems(mGroupTrackedItems)
                End If
                dy += mRect.Height

                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If

        'clear graphic tools
        mFontBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Copies the items returned by the drawing helpers into mTrackedItems according to their
    ''' style. Items of any other style are dropped.
    ''' </summary>
    Private Sub SetTrackedItems(trackedItems() As uiTRACKED_ITEM, Optional group_Id As String = Nothing)

        If trackedItems Is Nothing OrElse trackedItems.Length = 0 Then Exit Sub

        For Each mTrackedItem As uiTRACKED_ITEM In trackedItems
            Select Case mTrackedItem.Style
                Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                    ' A collapser is kept only when a group key is given. Its Tag becomes that
                    ' group's object in mGroups so that a click can act on the right group.
                    If group_Id Is Nothing OrElse group_Id.Length = 0 Then Continue For
                    mTrackedItem.Tag = mGroups(group_Id)
                    mTrackedItems.Add(mTrackedItem)
                ' Column and text items are tracked only when they have tooltip text, and each
                ' tracked item gets its own new ToolTip.
                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                    If mTrackedItem.Tip.Length Then
                        mTrackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(mTrackedItem)
                    End If
                ' Value boxes follow the same rule, so a box without a description never becomes a
                ' hover target.
                Case uiSTYLES_TRACKED_ITEM.ValueBox
                    If mTrackedItem.Tip.Length Then
                        mTrackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(mTrackedItem)
                    End If
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Returns the largest end value among the stat's range nodes, or -1 when it has none. Ends of
    ''' 3, 7 and 10 give 10, and that number is how many value boxes a condition can show.
    ''' </summary>
    Private Function GetStatMaxValus(stat As xml_node) As Integer
        Dim mResultValue As Integer = -1
        'check nodes
        For Each mStatRange As xml_node In stat.Nodes
            If mStatRange("end") > mResultValue Then mResultValue = mStatRange("end")
        Next
        ' exit
        Return mResultValue
    End Function

    ''' <summary>
    ''' Maps a state number to the end value of the first range node with that state. When no node
    ''' matches, 0 is returned.
    ''' </summary>
    Private Function GetStatValue(stat As xml_node, state As Integer) As Integer
        'check nodes
        For Each mStatRange As xml_node In stat.Nodes
            If mStatRange("state") = state Then
                Return mStatRange("end")
            End If
        Next
        ' exit
        Return 0
    End Function

    ''' <summary>
    ''' Picks the color of the range that covers value, falling back to the page foreground when
    ''' none does.
    ''' </summary>
    Private Function GetStatValueColor(stat As xml_node, value As Integer) As Color
        Dim mStatRangeBegin As Integer = 0
        'check nodes
        For Each mStatRange As xml_node In stat.Nodes
            ' mStatRangeBegin stays 0, so the first node whose end is at least value wins. Ranges
            ' must be listed in ascending end order for each value to reach its own range.
            If value >= mStatRangeBegin And value <= mStatRange("end") Then
                Dim r As Integer = mStatRange("r")
                Dim g As Integer = mStatRange("g")
                Dim b As Integer = mStatRange("b")
                ' Pure white becomes black before the next test. Otherwise white would be caught
                ' by the yellow rule below and drawn as Gold.
                If r = 255 And g = 255 And b = 255 Then r = 0 : g = 0 : b = 0
                ' Any color with full red and full green, whatever its blue, is drawn as Gold.
                If r = 255 And g = 255 Then Return Color.Gold
                Return Color.FromArgb(r, g, b)
            End If
        Next
        ' exit
        Return mForeColor
    End Function

    ''' <summary>
    ''' Builds "value: description" from the first covering range that has a description. When
    ''' expectedSign is positive, the text is word-wrapped into lines joined by vbCrLf, and Nothing
    ''' is returned when no range matches.
    ''' </summary>
    Private Function GetStatValueDescription(stat As xml_node, value As Integer, Optional expectedSign As Integer = -1) As String
        Dim mStatRangeBegin As Integer = 0
        'check nodes
        For Each mStatRange As xml_node In stat.Nodes
            If value >= mStatRangeBegin And value <= mStatRange("end") AndAlso mStatRange("description") IsNot Nothing Then
                Dim sb As String = value.ToString & ": " & Languages.GetText(mStatRange("description")).Trim
                ' Zero or a negative width means no wrapping.
                If expectedSign <= 0 Then Return sb
                ' formatting
                If sb.Length <= expectedSign Then Return sb
                Dim i As Integer = 0
                Dim result As String = ""
                Dim lineBuffer As String = ""
                ' Words are appended to lineBuffer up to each space. A line is closed once its
                ' length reaches expectedSign, so a line can run past the limit by part of a word.
                ' With a limit of 10, "3: very hot and dry" becomes "3: very hot" and "and dry".
                Do
                    Dim mSpacePos As Integer = InStr(i + 1, sb, " ")
                    ' With no space left, the rest of sb becomes the last line.
                    If mSpacePos = 0 Then
                        If result.Length = 0 Then
                            result = sb.Trim
                        Else
                            result = result & vbCrLf & sb.Trim
                        End If
                        Exit Do
                    End If
                    lineBuffer &= Mid(sb, i + 1, mSpacePos - i)
                    If lineBuffer.Length >= expectedSign Then
                        If result.Length = 0 Then
                            result = lineBuffer.Trim
                        Else
                            result = result & vbCrLf & lineBuffer.Trim
                        End If
                        ' The untrimmed buffer is exactly the prefix just consumed, so cutting by
                        ' its length leaves sb starting at the next word, and the search restarts
                        ' from the beginning of the shortened text.
                        sb = Mid(sb, lineBuffer.Length + 1, sb.Length)
                        i = 0
                        lineBuffer = ""
                    Else
                        ' The next search for a space starts after the one just found.
                        i = mSpacePos
                    End If
                Loop
                Return result
            End If
        Next
        ' exit
        Return Nothing
    End Function

End Class
