''' <summary>
''' Draws the map defaults as one collapsible group with id, sunlight, economy and security columns
''' on a scrollable panel. The constructor hooks the panel's paint and mouse events, plus the scroll
''' bar, to handlers from the base template. Painting renders into an off-screen buffer and skips
''' rows outside the visible clip. It records the caption and rows that have tooltips in
''' mTrackedItems. The collapsed state lives in a uiGROUP that is kept in mGroups under one key.
''' </summary>
Public Class page_MapDefaults
    Inherits ui_Page_Template

    Sub New(container As Panel, scroll As myVScrollBar)
        Me.Container = container
        Me.Scroll = scroll

        Me.mForeColor = Me.mForeColor
        Me.mBackColor = Me.mForeColor

        ' Without a container, no events are hooked and Painting does nothing, so the colours set
        ' above are never used.
        If Me.Container IsNot Nothing Then
            Me.mForeColor = Me.Container.ForeColor
            Me.mBackColor = Me.Container.BackColor

            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
        End If

        'Hook up scroll events and reset the scroll value
        If Me.Scroll IsNot Nothing Then
            ' The range is zeroed so the page starts at the top. The real maximum is set later
            ' from the drawn height.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            ' Both dragging and value changes go to the same handler.
            AddHandler Me.Scroll.ValueChanged, AddressOf Me.Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Me.Scrolling
        End If

        Me.mGroups = New Collection
        ' This flag decides whether each paint ends by recalculating the scroll range.
        Me.mEventEnabled = True
    End Sub

    ''' <summary>
    ''' The content height reached in istarty is passed to UpdateScroll at the end, so the scroll
    ''' range follows the full list, including rows that were not drawn.
    ''' </summary>
    Protected Overrides Sub Painting()
        If Me.Container IsNot Nothing Then
            Dim istartpos As Long = 0
            If Me.Scroll IsNot Nothing Then istartpos = Me.Scroll.Value
            ' Scrolling moves content upward. With top padding 5 and scroll 120, the caption
            ' starts at y -115 and is skipped as off-screen.
            Dim istarty As Integer = Me.Container.Padding.Top - istartpos
            Dim istartx As Integer = Me.Container.Padding.Left

            'Init a list of objects
            InitTrackedItems()

            'Out mGraphics object
            Dim buffer As BufferedGraphics
            Dim gPanel As Graphics
            Dim gTarget As Graphics = Nothing
            ' If creating the graphics or the buffer fails, this paint is dropped without drawing,
            ' and only the target graphics is released.
            Try
                gTarget = Me.Container.CreateGraphics()
                buffer = BufferedGraphicsManager.Current.Allocate(gTarget, Me.Container.DisplayRectangle)
                gPanel = buffer.Graphics
            Catch ex As Exception
                If gTarget IsNot Nothing Then gTarget.Dispose()
                Return
            End Try
            Dim grayPen As New Pen(Color.LightGray, 1)
            gPanel.Clear(mBackColor)

            'Tracked items
            Dim item As uiTRACKED_ITEM = Nothing
            Dim rect As Rectangle = New Rectangle()

            'Columns for group section
            Dim security As New uiGROUP_COLUMN("security", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim economy As New uiGROUP_COLUMN("economy", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim sunlight As New uiGROUP_COLUMN("sunlight", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim id As New uiGROUP_COLUMN("id", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim cols() As ui_draw.uiGROUP_COLUMN = {id, sunlight, economy, security}
            Dim keyCaption As String = "mapdefaults"

            'Setup the group object
            If Not Me.mGroups.Contains(keyCaption) Then
                Me.mGroups.Add(New uiGROUP(keyCaption, False, Nothing, Nothing), keyCaption)
            End If

            'Draw a group caption for this screen
            If map_Defaults IsNot Nothing Then
                ' The caption spans the visible width, less the left padding and 5 pixels.
                rect = uiGetRectangle(istartx, istarty, gPanel.VisibleClipBounds.Width - istartx - 5, uiSIZE_GROUP_HEIGHT)
                If RectangleF.Intersect(gPanel.VisibleClipBounds, rect).IsEmpty = False Then
                    Dim groupItem() As ui_draw.uiTRACKED_ITEM = uiDraw_GroupCaption(True, "mapdefaults.xml", cols, Me.mGroups(keyCaption).Collapsed, gPanel, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    ' The tracked caption carries its uiGROUP, so code that receives the item can
                    ' reach the group.
                    groupItem(0).Tag = Me.mGroups(keyCaption)
                    Me.mTrackedItems.Add(groupItem(0))
                End If

                'Increment y column and see if the group is collapsed or not
                istarty += rect.Height
                ' istarty has already moved past the caption even when it was not drawn, so the
                ' rows below keep their positions.
                If Not Me.mGroups(keyCaption).Collapsed Then

                    'Render entries
                    security.Format = uiSF_RIGHT
                    security.BackColor = Me.mBackColor
                    economy.Format = uiSF_RIGHT
                    economy.BackColor = Me.mBackColor
                    sunlight.Format = uiSF_RIGHT
                    sunlight.BackColor = Me.mBackColor
                    id.Format = uiSF_LEFT
                    id.BackColor = Me.mBackColor

                    ' Rows are indented by one cell height, and the width shrinks so the right
                    ' edge stays where it was.
                    rect.X += uiSIZE_CELL_HEIGHT
                    rect.Width -= uiSIZE_CELL_HEIGHT
                    For Each obj As map_Default In map_Defaults
                        rect.Y = istarty

                        'Is the region within visiblie portion of the screen
                        If RectangleF.Intersect(gPanel.VisibleClipBounds, rect).IsEmpty = False Then
                            security.Text = obj.Security
                            economy.Text = obj.Economy
                            sunlight.Text = obj.Sunlight
                            id.Text = obj.Id

                            item = uiDraw_GroupItem(True, obj.Name, cols, gPanel, rect, uiF_BOLD, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)(0)

                            ' A non-zero tip length counts as True. Only rows with a tip get a
                            ' ToolTip and go on the tracked list.
                            If item.Tip.Length Then
                                item.ToolTip = New ToolTip
                                Me.mTrackedItems.Add(item)
                            End If
                        End If

                        'Increment y column
                        istarty += rect.Height
                    Next
                End If
            End If

            'Render
            buffer.Render(gTarget)

            'Housekeeping
            grayPen.Dispose()
            ' Every graphics object made for this paint is released here. The next paint allocates
            ' new ones.
            gPanel.Dispose()
            buffer.Dispose()
            gTarget.Dispose()

            'Update maximum scroll value if any layouts changed
            If Me.mEventEnabled Then UpdateScroll(istartpos, istarty)
        End If
    End Sub
End Class
