Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar

''' <summary>
''' Displays one equipment mod node as a stack of sections on the container panel. Each paint
''' redraws everything into an off-screen buffer, starting from a vertical offset that the
''' scroll bar's value shifts upward. Every section pushes the shared dy cursor down by the
''' height of its rows, and collects hit regions in mTrackedItems for tooltips, group collapsing
''' and clipboard copies.
''' </summary>
Public Class page_EquipModsProperties : Inherits ui_Page_Template

    ''' <summary>
    ''' The mod currently shown. It stays Nothing until EquipmentMod is first set with a value
    ''' that resolves, and Painting draws only the background while it is Nothing.
    ''' </summary>
    Private mEquipMod As xml_node

    ''' <summary>
    ''' The colors fall back to black on white and are replaced by the container's colors when
    ''' there is one. Paint, mouse and wheel events are routed to this page only when a
    ''' container is supplied, and scroll events only when a scroll bar is supplied.
    ''' </summary>
    Sub New(container As Panel, scroll As myVScrollBar)

        Me.Container = container
        Me.Scroll = scroll

        mForeColor = Color.Black
        mBackColor = Color.White

        ' Without a container no handlers are attached, and Painting returns immediately, so
        ' such a page never draws.
        If Me.Container IsNot Nothing Then
            '
            ' setting control colors
            '
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor
            '
            ' set events
            '
            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
        End If

        ' The scroll range is collapsed to zero here. Painting later passes the real content
        ' height to UpdateScroll.
        If Me.Scroll IsNot Nothing Then
            '
            ' reset scroll bar
            '
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            '
            ' set events
            '
            AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
            ' Both the value change and the drag events of the scroll bar lead to the same
            ' handler.
            AddHandler Me.Scroll.Scrolling, AddressOf Scrolling


        End If

        ' Group state starts empty. mEventEnabled starts True so that the first paint is
        ' allowed to update the scroll bar.
        mGroupsState = New Collection
        mGroups = New Collection
        mEventEnabled = True

    End Sub


    ''' <summary>
    ''' Public entry point for a full repaint, for example after the language or the data has
    ''' changed.
    ''' </summary>
    Sub Update()

        Call Painting()

    End Sub

    ''' <summary>
    ''' Accepts either a key string, resolved through GetEquipmentMod, or a node. A value that
    ''' is Nothing, or a key that resolves to Nothing, is ignored: the previous mod stays and
    ''' nothing is repainted.
    ''' </summary>
    Public Property EquipmentMod
        Get
            Return mEquipMod
        End Get

        Set(value)

            ' row key is the name of the node
            If TypeOf (value) Is String Then
                value = module_equipment_mods.GetEquipmentMod(value)
            End If

            If value IsNot Nothing Then
                ' set new selection
                If mEquipMod Is Nothing OrElse Not mEquipMod("ware") = value("ware") Then
                    mEquipMod = value
                    ' reset scroll bar
                    mEventEnabled = False
                    If Scroll IsNot Nothing Then Scroll.Value = 0
                    mEventEnabled = True
                End If

                Painting()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Computes the start cursor, allocates a back buffer the size of the container, and lets
    ''' Paint_EquipmentMod draw while moving dy down the page. It then copies the buffer to the
    ''' screen in one step to avoid flicker. When the page is done, dy is the bottom edge of the
    ''' content, and UpdateScroll receives it together with the scroll value that was used.
    ''' </summary>
    Protected Overrides Sub Painting()

        Dim drawingSurface As Graphics
        Dim containerGraphics As Graphics = Nothing
        Dim backBuffer As BufferedGraphics
        Dim backpen As Pen
        Dim dy, dx As Integer

        Dim Scr_value As Long

        ' -------------------------------------------------------------------------------------------------------
        ' container not initialized for painting
        ' -------------------------------------------------------------------------------------------------------
        If Container Is Nothing Then Return

        ' -----------------------------------------------------------------------------------------------
        ' (1) initialization
        ' -----------------------------------------------------------------------------------------------

        ' do not use cell values from container because language code might be changed
        ' use standard cell width and height
        ' get scroll value for further calculations
        If Scroll Is Nothing Then
            ' With no scroll bar the content is always drawn from the top.
            Scr_value = 0
        Else
            Scr_value = Scroll.Value
        End If
        ' The scroll value shifts the whole sheet up. For example, a top padding of 4 and a
        ' scroll value of 120 give dy = -116, so rows above the visible area get negative
        ' positions and fail the clip test in the sections.
        dy = Container.Padding.Top - Scr_value
        dx = Container.Padding.Left

        ' initialize tracking items
        Call InitTrackedItems()

        ' If the buffer cannot be allocated, the paint is abandoned without drawing and
        ' without updating the scroll bar.
        Try
            containerGraphics = Container.CreateGraphics
            backBuffer = BufferedGraphicsManager.Current.
                            Allocate(containerGraphics, Container.DisplayRectangle)
            drawingSurface = backBuffer.Graphics

        Catch ex As Exception
            If containerGraphics IsNot Nothing Then containerGraphics.Dispose()
            Return

        End Try

        ' Light gray pen, of the same kind that Paint_EquipmentMod creates for its separator
        ' line.
        backpen = New Pen(Color.LightGray, 1)

        ' clear background
        drawingSurface.Clear(mBackColor)

        ' -----------------------------------------------------------------------------------------------
        ' (2) drawing engines
        ' -----------------------------------------------------------------------------------------------
        If mEquipMod IsNot Nothing Then Call Paint_EquipmentMod(drawingSurface, dx, dy, mEquipMod)


        ' -----------------------------------------------------------------------------------------------
        ' (3) render to device
        ' -----------------------------------------------------------------------------------------------
        backBuffer.Render(containerGraphics)

        ' The pen, the buffer graphics and the buffer are released on every paint. They are
        ' allocated again on the next one.
        backpen.Dispose()
        drawingSurface.Dispose()
        backBuffer.Dispose()
        containerGraphics.Dispose()

        ' check for update tracking items if not suspended
        If mEventEnabled Then Call UpdateScroll(Scr_value, dy)

    End Sub

    ''' <summary>
    ''' Draw equipment mod sheet
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="dx"></param>
    ''' <param name="dy"></param>
    ''' <param name="equipMod"></param>
    ''' <remarks></remarks>
    Private Sub Paint_EquipmentMod(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node)

        ' Local drawing objects, disposed at the end of this method.
        Dim textBrush As New SolidBrush(mForeColor)
        Dim backpen As New Pen(Color.LightGray, 1)

        Dim itemDrawingPanAction As Rectangle
        itemDrawingPanAction = Nothing
        Dim trackedLines As uiTRACKED_ITEM() = Nothing
        Dim itemTracked As uiTRACKED_ITEM = Nothing

        ' save column width
        Dim nameColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

        ' The result is read by index further down: item 0 is the foreground color of the
        ' title, item 2 is text placed before the ware name, and item 3 is the translation key
        ' of the description.
        Dim visibleData As Object = module_equipment_mods.GetEquipmentModVisibleData(equipMod, True)
        ' The ware entry supplies the display name and id. The effect entry is looked up by
        ' the mod node's element name, not by its ware.
        Dim wareNode As xml_node = module_ware.Wares(equipMod("ware"))
        Dim effectNode As xml_node = module_equipment_mods.GetEquipmentModEffect(equipMod.Name)

        ' -------------------------------------------------------------------------------------------------------
        ' (1) equipment mod name and id
        ' -------------------------------------------------------------------------------------------------------
        itemDrawingPanAction = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
        Dim description As String
        ' Each row is drawn only where it intersects the visible clip area, but dy is always
        ' advanced afterwards. Rows scrolled out of view therefore still count toward the
        ' content height that Painting hands to UpdateScroll.
        If Not RectangleF.Intersect(g.VisibleClipBounds, itemDrawingPanAction).IsEmpty Then
            itemTracked = uiDRAW_Text(module_translate.Languages.GetText(visibleData(2) & " " & wareNode("name") & ":"), g, itemDrawingPanAction, visibleData(0), mBackColor, uiF_BOLD, uiSF_LEFT, False, False)

            ' The id is placed directly to the right of the title: the rectangle moves right
            ' by the width the title actually used and shrinks by the same amount.
            itemDrawingPanAction.X = itemDrawingPanAction.X + itemTracked.TrackRect.Width
            itemDrawingPanAction.Width = itemDrawingPanAction.Width - itemTracked.TrackRect.Width
            ' The ware id is drawn in green. It is the only part of the title row that becomes
            ' a tracked item, tagged with the id as clipboard text.
            itemTracked = uiDRAW_Text(wareNode("id"), g, itemDrawingPanAction, Color.Green, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)

            ' add tag = ware id and tracking style
            itemTracked.Tag = wareNode("id")
            itemTracked.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
            mTrackedItems.Add(itemTracked)
        End If
        dy = dy + itemDrawingPanAction.Height

        ' -------------------------------------------------------------------------------------------------------
        ' (2) description
        ' -------------------------------------------------------------------------------------------------------
        description = module_translate.Languages.GetText(visibleData(3))
        ' The description is the mod's own text followed, on a new line, by the effect's text.
        ' With "A" and "B" the result is "A" & vbCrLf & "B". When only the effect text exists,
        ' the &= on a Nothing string yields just "B".
        If effectNode("description") IsNot Nothing Then
            If description IsNot Nothing Then
                description &= vbCrLf
            End If
            description &= module_translate.Languages.GetText(effectNode("description"))
        End If

        ' The description group, caption included, is drawn only when some text was found.
        If description IsNot Nothing Then
            itemDrawingPanAction = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            Dim groupPanId As String = "description"
            SetGroup(groupPanId, Nothing, True)
            If Not RectangleF.Intersect(g.VisibleClipBounds, itemDrawingPanAction).IsEmpty Then
                ' The caption returns an array of tracked items. Item 0 is tagged with the
                ' group object so that a click can reach its Collapsed state, and item 1 is
                ' kept only when it carries tooltip text.
                trackedLines = uiDraw_GroupCaption(True, module_translate.Languages.GetText("{1001,2404}"), Nothing, mGroups(groupPanId).Collapsed,
                                                   g, itemDrawingPanAction, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                ' set tracking item and tag Item
                trackedLines(0).Tag = mGroups(groupPanId)
                mTrackedItems.Add(trackedLines(0))
                ' Tip.Length is used as a Boolean, so any non-zero length counts as having a
                ' tooltip.
                If trackedLines(1).Tip.Length Then
                    ' add new tooltip
                    trackedLines(1).ToolTip = New ToolTip
                    mTrackedItems.Add(trackedLines(1))
                End If
            End If
            dy = dy + itemDrawingPanAction.Height

            ' When the group is expanded, the text is indented by one cell height and wrapped
            ' to the remaining width. The row height is the measured height truncated plus 3,
            ' for example 47.6 gives 47 + 3 = 50.
            If Not mGroups(groupPanId).Collapsed AndAlso description IsNot Nothing Then
                Dim textWidth As Integer = g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT
                Dim textSize As SizeF = g.MeasureString(description, uiF_NORMAL, textWidth, uiSF_LEFT)
                itemDrawingPanAction = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, textWidth, Fix(textSize.Height) + 3)
                If Not RectangleF.Intersect(g.VisibleClipBounds, itemDrawingPanAction).IsEmpty Then
                    itemTracked = uiDRAW_Text(description, g, itemDrawingPanAction, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                    ' The whole description is tagged as clipboard text, so the complete
                    ' string is copied even when the drawn text is cut off.
                    itemTracked.Tag = description
                    itemTracked.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    If itemTracked.Tip.Length Then
                        itemTracked.ToolTip = New ToolTip
                    End If
                    mTrackedItems.Add(itemTracked)
                End If
                dy = dy + itemDrawingPanAction.Height
                ' A separator is drawn 1 pixel below the text box, and dy gets 3 extra pixels
                ' so that the next section starts clear of it.
                g.DrawLine(backpen, itemDrawingPanAction.X, itemDrawingPanAction.Y + itemDrawingPanAction.Height + 1, itemDrawingPanAction.X + itemDrawingPanAction.Width, itemDrawingPanAction.Y + itemDrawingPanAction.Height + 1)
                dy = dy + 3
            End If
        End If

        ' -------------------------------------------------------------------------------------------------------
        ' (3) effects, research and resources
        ' -------------------------------------------------------------------------------------------------------
        Paint_EquipMod_Effect(g, dx, dy, equipMod)
        ' These sections run in order, each continuing from the dy left by the previous one.
        ' dx is passed by value, so the row indentation one section adds to dx does not carry
        ' into the next section.
        Paint_EquipMod_BonusEffects(g, dx, dy, equipMod)
        Paint_EquipMod_Research(g, dx, dy, equipMod)
        Paint_EquipMod_Resources(g, dx, dy, equipMod)

        ' release resources
        textBrush.Dispose()
        backpen.Dispose()

    End Sub

    ''' <summary>
    ''' Draws the "main_effect" group: a caption and, when the group is expanded, one row with
    ''' the mod's min and max values formatted by the effect.
    ''' </summary>
    Private Sub Paint_EquipMod_Effect(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node)

        Dim itemDrawingPanAction As Rectangle
        Dim trackedLines As uiTRACKED_ITEM()

        ' Effect description will be displayed here
        ' -------------------------------------------------------------------------------------------------------
        ' (2.a) weapon effect
        ' -------------------------------------------------------------------------------------------------------

        itemDrawingPanAction = New Rectangle
        trackedLines = Nothing
        ' Two bold, right-aligned cells, filled later with the formatted min and max values.
        Dim minEffectColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim maxEffectColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim weaponEffectColumns As uiGROUP_COLUMN() = Nothing

        ' draw main effect
        '
        itemDrawingPanAction = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' write draggable solid bar for groups
        Dim groupPanId As String = "main_effect"
        SetGroup(groupPanId, Nothing, True)

        ' The caption is drawn while weaponEffectColumns is still Nothing, so it shows no
        ' columns.
        If Not RectangleF.Intersect(g.VisibleClipBounds, itemDrawingPanAction).IsEmpty Then
            trackedLines = uiDraw_GroupCaption(True, module_translate.Languages.GetText("{1001,3811}"),
                                                   weaponEffectColumns, mGroups(groupPanId).Collapsed,
                                                   g, itemDrawingPanAction, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            SetTrackedItems(trackedLines, groupPanId)

        End If
        ' The row below the caption is indented by one cell height.
        dy = dy + itemDrawingPanAction.Height

        ' new line header and Offset for new column
        dx = dx + uiSIZE_CELL_HEIGHT

        ' end of group
        If Not mGroups(groupPanId).Collapsed Then
            ' insert effect data
            '
            itemDrawingPanAction = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, itemDrawingPanAction).IsEmpty Then
                '
                ' draw cell
                '
                Dim effectNode As xml_node = module_equipment_mods.GetEquipmentModEffect(equipMod.Name)
                ' The effect's "negative" flag swaps the column order. With min 0.1, max 0.3
                ' and negative set, the row shows the max value in the first column and the
                ' min value in the second.
                Dim reverse As Boolean = effectNode("negative")
                ' get effect params
                Dim value As Single = 0
                value = equipMod("min")

                ' The result holds the display text at index 0 and the text color at index 1.
                ' It is requested once for min and once for max.
                Dim effectParams = module_equipment_mods.GetEquipmentModEffectParams(equipMod.Name, value, True)
                minEffectColumn.Text = effectParams(0)
                minEffectColumn.ForeColor = effectParams(1)

                value = equipMod("max")
                effectParams = module_equipment_mods.GetEquipmentModEffectParams(equipMod.Name, value, True)
                maxEffectColumn.Text = effectParams(0)
                maxEffectColumn.ForeColor = effectParams(1)

                If reverse Then
                    weaponEffectColumns = {maxEffectColumn, minEffectColumn}
                Else
                    weaponEffectColumns = {minEffectColumn, maxEffectColumn}
                End If

                ' The row label is the translated effect name with surrounding spaces trimmed.
                trackedLines = uiDraw_GroupItem(True, module_translate.Languages.GetText(effectNode("name")).Trim, weaponEffectColumns, g, itemDrawingPanAction, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                SetTrackedItems(trackedLines)

            End If

            dy = dy + itemDrawingPanAction.Height

        End If

    End Sub

    ''' <summary>
    ''' Draws the "ext_effects" group with one striped row per child of the mod's "bonus" node.
    ''' It returns before drawing anything when that node is missing or has no children.
    ''' </summary>
    Private Sub Paint_EquipMod_BonusEffects(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node)

        If equipMod("bonus") Is Nothing OrElse equipMod("bonus").Nodes.Count = 0 Then Return

        Dim itemDrawingPanAction As Rectangle
        Dim trackedLines As uiTRACKED_ITEM()

        ' Effect description will be displayed here
        ' -------------------------------------------------------------------------------------------------------
        ' (2.b) bonus effects
        ' -------------------------------------------------------------------------------------------------------

        itemDrawingPanAction = New Rectangle
        trackedLines = Nothing
        ' The same two cells serve both the caption, centered on the group background, and
        ' every row, restyled below and refilled for each row.
        Dim minEffectColumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim maxEffectColumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim weaponEffectColumns As uiGROUP_COLUMN() = Nothing

        ' draw main effect
        '
        itemDrawingPanAction = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' write draggable solid bar for groups
        Dim groupPanId As String = "ext_effects"
        SetGroup(groupPanId, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, itemDrawingPanAction).IsEmpty Then

            ' reset head
            minEffectColumn.Text = ""
            maxEffectColumn.Text = ""
            weaponEffectColumns = {minEffectColumn, maxEffectColumn}

            ' The caption is a translated label followed by a second translated label and the
            ' bonus node's "max" attribute in parentheses.
            Dim greater As String = module_translate.Languages.GetText("{1001,3812}") & " (" & module_translate.Languages.GetText("{1001,19}: ") & equipMod("bonus")("max") & ")"

            trackedLines = uiDraw_GroupCaption(True, greater, Nothing, mGroups(groupPanId).Collapsed,
                                                   g, itemDrawingPanAction, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            SetTrackedItems(trackedLines, groupPanId)

        End If

        dy = dy + itemDrawingPanAction.Height

        ' new line header and Offset for new column
        dx = dx + uiSIZE_CELL_HEIGHT

        ' Striping restarts with the plain background for the first row of this group.
        mNextItemIsOdd = True

        ' end of group
        If Not mGroups(groupPanId).Collapsed Then

            ' The cells switch from the centered caption style to the bold, right-aligned
            ' style of the rows.
            With minEffectColumn
                .Format = uiSF_RIGHT
                .Font = uiF_BOLD
                .BackColor = mBackColor
            End With

            With maxEffectColumn
                .Format = uiSF_RIGHT
                .Font = uiF_BOLD
                .BackColor = mBackColor
            End With

            For Each node As xml_node In equipMod("bonus").Nodes

                ' insert effect data
                '
                itemDrawingPanAction = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                If Not RectangleF.Intersect(g.VisibleClipBounds, itemDrawingPanAction).IsEmpty Then
                    '
                    ' draw cell
                    '
                    Dim colorcell As Color = mBackColor
                    ' Every second row gets mEvenBackColor. The stripe flag is flipped below
                    ' even for rows that are not drawn, so the stripes stay attached to the
                    ' same rows while scrolling.
                    If Not mNextItemIsOdd Then colorcell = mEvenBackColor

                    ' Each bonus child is handled like the main effect: the child's element
                    ' name selects the effect, its "min" and "max" attributes give the values,
                    ' and "negative" swaps the column order.
                    Dim effectNode As xml_node = module_equipment_mods.GetEquipmentModEffect(node.Name)
                    Dim reverse As Boolean = effectNode("negative")
                    ' get effect params
                    Dim value As Single = 0
                    value = node("min")

                    Dim effectParams = module_equipment_mods.GetEquipmentModEffectParams(node.Name, value, True)
                    minEffectColumn.Text = effectParams(0)
                    minEffectColumn.ForeColor = effectParams(1)

                    value = node("max")
                    effectParams = module_equipment_mods.GetEquipmentModEffectParams(node.Name, value, True)
                    maxEffectColumn.Text = effectParams(0)
                    maxEffectColumn.ForeColor = effectParams(1)
                    minEffectColumn.BackColor = colorcell
                    maxEffectColumn.BackColor = colorcell

                    If reverse Then
                        weaponEffectColumns = {maxEffectColumn, minEffectColumn}
                    Else
                        weaponEffectColumns = {minEffectColumn, maxEffectColumn}
                    End If

                    ' The row background and both cell backgrounds use the stripe color chosen
                    ' above.
                    trackedLines = uiDraw_GroupItem(True, module_translate.Languages.GetText(module_translate.Languages.GetText(effectNode("name"))).Trim, weaponEffectColumns, g, itemDrawingPanAction, uiF_NORMAL, colorcell, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                    SetTrackedItems(trackedLines)

                End If

                dy = dy + itemDrawingPanAction.Height
                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Draws the "research" group with a single row naming the research ware that the mod's
    ''' ware requires.
    ''' </summary>
    Private Sub Paint_EquipMod_Research(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node)

        Dim wareNode As xml_node = Nothing
        Dim researchNode As xml_node = Nothing

        ' The research ware is found by chaining through the ware's production, research and
        ' ware entries. Any exception on the way ends the section without drawing.
        Try
            wareNode = module_ware.Wares(equipMod("ware"))
            researchNode = module_ware.Wares(wareNode("production")("research")("ware")("ware"))

        Catch ex As Exception
            Return
        End Try

        ' exit if no research
        If researchNode Is Nothing Then Return

        Dim itemDrawingPanAction As New Rectangle
        Dim trackedLines As uiTRACKED_ITEM() = Nothing

        ' -------------------------------------------------------------------------------------------------------
        ' (3.x) ware research
        ' -------------------------------------------------------------------------------------------------------

        ' draw main group
        itemDrawingPanAction = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim groupPanId As String = "research"
        SetGroup(groupPanId, Nothing, True)
        If Not RectangleF.Intersect(g.VisibleClipBounds, itemDrawingPanAction).IsEmpty Then
            trackedLines = uiDraw_GroupCaption(True, module_translate.Languages.GetText("{1001,3846}"), Nothing, mGroups(groupPanId).Collapsed,
                                               g, itemDrawingPanAction, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            SetTrackedItems(trackedLines, groupPanId)
        End If

        dy = dy + itemDrawingPanAction.Height
        ' The research row is indented by one cell height below the caption.
        dx = dx + uiSIZE_CELL_HEIGHT

        ' end of group
        If Not mGroups(groupPanId).Collapsed Then
            itemDrawingPanAction = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, itemDrawingPanAction).IsEmpty Then
                ' draw research name
                '
                trackedLines = uiDraw_GroupItem(True, module_translate.Languages.GetText(researchNode("name")).Trim, Nothing, g, itemDrawingPanAction, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                SetTrackedItems(trackedLines, groupPanId)
            End If

            dy = dy + itemDrawingPanAction.Height
        End If


    End Sub

    ''' <summary>
    ''' Draws the "resources" group, listing each primary production component with its amount,
    ''' sorted by translated ware name.
    ''' </summary>
    Private Sub Paint_EquipMod_Resources(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node)

        Dim wareNode As xml_node = Nothing

        Dim rows As New Collection
        Dim sortedRows As New SortedList(Of String, xml_node)

        ' Any exception while reading the production data skips the whole section. That
        ' includes two components whose translated names are equal, because SortedList.Add
        ' throws on a duplicate key.
        Try
            wareNode = module_ware.Wares(equipMod("ware"))

            ' sort production rows by translated ware name
            For Each productionRow As xml_node In wareNode("production")("primary").Nodes
                Dim componentWare As xml_node = module_ware.Wares(productionRow("ware"))
                sortedRows.Add(module_translate.Languages.GetText(componentWare("name")), productionRow)
            Next

            ' The rows are copied in the SortedList's key order, meaning the default string
            ' comparison of the translated names.
            For Each sortedRow As KeyValuePair(Of String, xml_node) In sortedRows
                rows.Add(sortedRow.Value)
            Next

        Catch ex As Exception
            Return
        End Try

        ' exit if no component assigned
        If rows Is Nothing OrElse rows.Count = 0 Then Return

        Dim itemDrawingPanAction As New Rectangle
        Dim trackedLines As uiTRACKED_ITEM() = Nothing

        ' -------------------------------------------------------------------------------------------------------
        ' (3.x) ware resource
        ' -------------------------------------------------------------------------------------------------------
        Dim columnCaption As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns As uiGROUP_COLUMN() = Nothing

        ' draw main group
        itemDrawingPanAction = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim groupPanId As String = "resources"
        SetGroup(groupPanId, Nothing, True)
        If Not RectangleF.Intersect(g.VisibleClipBounds, itemDrawingPanAction).IsEmpty Then
            ' The caption gets an amount column header only while the group is expanded.
            If Not mGroups(groupPanId).Collapsed Then
                columnCaption.Text = module_translate.Languages.GetText("{1001,1202}")
                columnCaption.Format = uiSF_CENTER
                columnCaption.BackColor = mGroupBackColor
                columns = {columnCaption}
            End If
            trackedLines = uiDraw_GroupCaption(True, module_translate.Languages.GetText("{1001,2827}"), columns, mGroups(groupPanId).Collapsed,
                                               g, itemDrawingPanAction, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            SetTrackedItems(trackedLines, groupPanId)
        End If

        dy = dy + itemDrawingPanAction.Height
        dx = dx + uiSIZE_CELL_HEIGHT

        ' Striping restarts for the component rows, the same way as in the bonus effects.
        mNextItemIsOdd = True

        ' end of group
        If Not mGroups(groupPanId).Collapsed Then

            ' The header cell is reused for the amounts of each row, so its style is switched
            ' from the centered header to a bold, right-aligned value.
            columnCaption.Font = uiF_BOLD
            columnCaption.Format = uiSF_RIGHT
            columnCaption.BackColor = mBackColor

            ' draw ware lines
            '
            For Each row As xml_node In rows

                itemDrawingPanAction = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                If Not RectangleF.Intersect(g.VisibleClipBounds, itemDrawingPanAction).IsEmpty Then
                    '
                    ' draw row
                    '
                    Dim colorcell As Color = mBackColor
                    If Not mNextItemIsOdd Then colorcell = mEvenBackColor

                    ' A component whose ware is missing from module_ware.Wares is skipped.
                    ' Continue For also skips the dy and stripe updates below, so that row
                    ' takes no height.
                    If Not module_ware.Wares.Contains(row("ware")) Then Continue For

                    Dim subWareNode As xml_node = module_ware.Wares(row("ware"))

                    ' The amount is grouped in threes with spaces, and the leading spaces left
                    ' by unused digit places are trimmed. A numeric amount of 1500 gives "1
                    ' 500".
                    columnCaption.Text = Format(row("amount"), "### ### ### ###").Trim
                    columnCaption.BackColor = colorcell


                    ' draw subWare name as caption
                    columns = {columnCaption}
                    trackedLines = uiDraw_GroupItem(True, module_translate.Languages.GetText(subWareNode("name")).Trim, columns, g, itemDrawingPanAction, uiF_NORMAL, colorcell, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                    SetTrackedItems(trackedLines, groupPanId)

                End If

                dy = dy + itemDrawingPanAction.Height
                mNextItemIsOdd = Not mNextItemIsOdd

            Next

        End If

    End Sub


    ''' <summary>
    ''' Keeps only the tracked items that respond to the mouse. A collapser is kept when a group
    ''' id is given and is tagged with that group. Text, column and value-box items are kept
    ''' only when they have tooltip text, and each gets a new ToolTip. All other styles are
    ''' dropped. A Nothing or empty array does nothing.
    ''' </summary>
    Private Sub SetTrackedItems(trackedItems As uiTRACKED_ITEM(), Optional group_Id As String = Nothing)

        If trackedItems Is Nothing OrElse trackedItems.Length = 0 Then Return

        For Each item As uiTRACKED_ITEM In trackedItems

            Select Case item.Style
                Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                    ' Rows added without a group id, such as the effect rows, never register a
                    ' collapser.
                    If group_Id IsNot Nothing AndAlso group_Id.Length Then
                        ' add group id to tag
                        item.Tag = mGroups(group_Id)

                        ' add tracking item object
                        mTrackedItems.Add(item)
                    End If

                ' Items without tooltip text are dropped, because they would have no hover
                ' behavior.
                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                    If item.Tip.Length Then
                        ' add new tooltip
                        item.ToolTip = New ToolTip

                        ' add tracking item object
                        mTrackedItems.Add(item)
                    End If

                ' Value boxes follow the same rule as text and column items: they are kept
                ' only when they have tooltip text.
                Case uiSTYLES_TRACKED_ITEM.ValueBox
                    If item.Tip.Length Then
                        ' add new tooltip
                        item.ToolTip = New ToolTip

                        ' add tracking item object
                        mTrackedItems.Add(item)
                    End If

            End Select


        Next


    End Sub


End Class
