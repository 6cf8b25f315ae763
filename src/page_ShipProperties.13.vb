Public Class page_ShipProperties
    Inherits ui_Page_Template

    ''' <summary>
    ''' Working copy of the displayed ship. After the Ship setter runs, CreateShip has replaced it
    ''' with a prepared clone, while RestoreShip assigns the saved node as is. Painting writes
    ''' computed statistics into it, and drop-list changes rewrite its "connections" children, so it
    ''' is mutated throughout its life.
    ''' </summary>
    Dim mShip As xml_node
    ''' <summary>
    ''' Equipment tree from GetShipEquipment. For "shields", "engines" and "thrusters", the name of
    ''' the first child is used everywhere as the mount size that selects a ShipResources list (for
    ''' example "engines." plus that name). It must be set before CreateShip runs, because
    ''' CreateShip reads it.
    ''' </summary>
    Dim mShipEquipment As xml_node
    ''' <summary>
    ''' Modification entries keyed by modification id, reloaded from mShip at the start of every
    ''' Paint_Ship. GetModificationValue and GetModificationColor fall back to 1 and Black when it
    ''' is Nothing or lacks an id.
    ''' </summary>
    Dim mShipModifications As Collection = Nothing
    ''' <summary>
    ''' Name of the engine that GetSelectedPart last chose. It is not cleared when a new ship is
    ''' set, so it survives only if the new ship's mount list still contains that name. Otherwise
    ''' GetSelectedPart replaces it with the list's first node.
    ''' </summary>
    Dim mSelectedEngine As String
    ''' <summary>
    ''' Thruster counterpart of mSelectedEngine, kept by GetSelectedPart and compared by
    ''' SetDropListItem to preselect the current thruster in the list.
    ''' </summary>
    Dim mSelectedThruster As String
    ''' <summary>
    ''' Shield counterpart of mSelectedEngine, kept by the "shields" branch of GetSelectedPart and
    ''' used by SetDropListItem for preselection.
    ''' </summary>
    Dim mSelectedShield As String

#Region "--- Standard functions"
    ''' <summary>
    ''' Either argument may be Nothing. Without a container the page keeps black on white and
    ''' attaches no mouse or paint handlers. Without a scroll bar the scroll offset stays zero in
    ''' Painting.
    ''' </summary>
    Public Sub New(ByVal containerPanel As Panel, ByVal scrollBar As myVScrollBar)

        ' Container and Scroll are stored before anything else, because the color and handler
        ' setup below, and later every Painting call, read them through these properties.
        Me.Container = containerPanel
        Me.Scroll = scrollBar

        mForeColor = Color.Black
        mBackColor = Color.White

        If Container IsNot Nothing Then
            ' The colors are taken from the panel so the drawn sheet matches the surrounding form.
            ' Painting clears the buffer with mBackColor on every frame.
            mForeColor = Container.ForeColor
            mBackColor = Container.BackColor

            'Add event handlers to control 
            AddHandler Container.Paint, AddressOf Paint
            ' Mouse move, leave, wheel and click are routed to the inherited handlers, which work
            ' from mTrackedItems as rebuilt on every paint.
            AddHandler Container.MouseMove, AddressOf MouseMove
            AddHandler Container.MouseLeave, AddressOf MouseLeave
            AddHandler Container.MouseWheel, AddressOf MouseWheel
            AddHandler Container.MouseClick, AddressOf MouseClick
        End If

        If Scroll IsNot Nothing Then

            'Set the scroll properties and events
            scrollBar.Value = 0
            ' The range starts empty. Painting passes the final content offset to UpdateScroll
            ' after each frame, so the bar grows once content has been drawn.
            scrollBar.Maximum = 0
            scrollBar.Minimum = 0
            ' ValueChanged and Scrolling both call the same handler, so dragging and programmatic
            ' changes reach one code path.
            AddHandler Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Scroll.Scrolling, AddressOf Scrolling

        End If

        'Set the variable to save the status off all groups
        mGroups = New Collection
        ' mGroups holds group objects by id such as "description" or "modification". Because they
        ' outlive a single paint, collapse states persist between repaints and between ships.
        mGroupsState = New Collection

        ' Events start enabled, so the first Painting also updates the scroll bar.
        mEventEnabled = True

    End Sub
#End Region

#Region "--- Public properties"
    ''' <summary>
    ''' Reading returns the prepared clone held in mShip, not the node that was assigned.
    ''' </summary>
    Public Property Ship As xml_node
        Get
            ' The getter returns mShip, which after assignment is the clone made by CreateShip, so
            ' callers see the fitted connections and the computed statistics.
            Ship = mShip
        End Get

        Set(value As xml_node)

            'Validate the variable
            mEventEnabled = True
            ' The incoming node's "name" is compared with the current ship's "macro". A matching
            ' value is ignored and nothing is rebuilt or repainted. When no ship is loaded yet,
            ' any value is accepted.
            If mShip Is Nothing OrElse Not mShip("macro") = value("name") Then

                'Save the variable
                mShip = value
                ' This runs before CreateShip because CreateShip picks shield, engine and thruster
                ' sizes from mShipEquipment. Reversing the two lines would leave those lookups on
                ' the previous ship's equipment.
                mShipEquipment = GetShipEquipment(mShip)

                'Reset the scrolling
                mEventEnabled = False
                ' Events are off while the scroll bar is reset and the ship is built. That keeps
                ' CreateShip from raising its item-clicked event during this assignment, since
                ' CreateShip raises it only when mEventEnabled is True.
                If Scroll IsNot Nothing Then Scroll.Value = 0

                'Create a different ship object
                CreateShip(value)

                'Redraw the control 
                mEventEnabled = True
                ' Events are re-enabled first so that this Painting call also updates the scroll
                ' range for the new content height.
                Painting()

            End If

        End Set
    End Property
#End Region

#Region "--- Painting"
    ''' <summary>
    ''' The frame is drawn into a BufferedGraphics buffer and copied to the panel in one Render, so
    ''' the panel never shows a half-drawn sheet. The vertical start is minus the scroll value: with
    ''' the bar at 120, the first row is laid out at y = -120 and is dropped by the visibility
    ''' checks in the painters.
    ''' </summary>
    Protected Overrides Sub Painting()

        'Be sure that the container is set
        If Container Is Nothing Then Exit Sub

        Dim scrollY As Long = 0
        ' The Long scroll value is narrowed to an Integer y origin. Content starts above the
        ' visible area by exactly the scrolled amount.
        If Scroll IsNot Nothing Then scrollY = Scroll.Value
        Dim scrollDY As Integer = -scrollY

        ' Only the left padding is honoured. Every painter derives its row widths from the visible
        ' clip width minus this x and a 5 pixel right margin.
        Dim dx As Integer = Container.Padding.Left

        'Clear the dictionairy with formatted text. This is used to
        'track the mouse over various text on the control
        InitTrackedItems()

        'Initialize the drawing
        Dim bg As BufferedGraphics
        ' InitTrackedItems clears the tracked elements just before, so every hover, click or
        ' drop-list target reflects only what this frame draws.
        Dim g As Graphics
        Dim containerGraphics As Graphics = Nothing

        ' If the panel graphics or the buffer cannot be created, for example while the control is
        ' being torn down, the frame is skipped and any graphics already obtained is released.
        Try

            containerGraphics = Container.CreateGraphics
            ' The buffer covers the container's DisplayRectangle, so its VisibleClipBounds is the
            ' rectangle that all the Intersect checks in the painters test against.
            bg = BufferedGraphicsManager.Current.Allocate(containerGraphics, Container.DisplayRectangle)
            g = bg.Graphics

        Catch ex As Exception
            If containerGraphics IsNot Nothing Then containerGraphics.Dispose()
            Exit Sub
        End Try

        'Create a default pen
        Dim penLine As New Pen(Color.LightGray, 1)

        'Paint background
        g.Clear(mBackColor)

        ' With no ship, only the background is drawn and the tracked list stays empty.
        If mShip IsNot Nothing Then

            'Draw the ship propeties
            Paint_Ship(g, dx, scrollDY, mShip)

        End If

        'Render and dispose the graphics object
        bg.Render(containerGraphics)

        ' The buffer's Graphics and the buffer are released after Render has copied them to the
        ' panel graphics, which is disposed last.
        penLine.Dispose()
        g.Dispose()
        bg.Dispose()
        ' scrollDY went ByRef down the whole paint chain, so here it is the y just below the last
        ' row. When events are enabled it goes with the starting scroll value to UpdateScroll to
        ' size the bar.
        containerGraphics.Dispose()

        'Set the scroll bar
        If mEventEnabled Then UpdateScroll(scrollY, scrollDY)

    End Sub

    ''' <summary>
    ''' Draws the header row with name, macro column and buttons, then the optional description
    ''' group, then hands the same ByRef y to the modification, property and equipment painters in
    ''' that order. Each painter adds the height of its rows to dy even when a row lies outside the
    ''' clip, so the final dy is the full content height whatever the scroll position.
    ''' </summary>
    Private Sub Paint_Ship(g As Graphics, dx As Integer, ByRef dy As Integer, shipNode As xml_node)

        'Set the modifications
        SetShipModifications()

        'Create a default brush and pen
        Dim brush As New SolidBrush(mForeColor)
        ' This pen is used for the separator under the expanded description. The brush made just
        ' above is only disposed at the end.
        Dim penLine As New Pen(Color.LightGray, 1)

        'Define some help variables to draw text
        Dim items() As uiTRACKED_ITEM = Nothing
        Dim item As uiTRACKED_ITEM = Nothing
        Dim r As Rectangle = New Rectangle

        ' Single column that shows the localized macro id in green beside the ship name. It is two
        ' cell widths wide.
        Dim columnName As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_LEFT, mBackColor, Color.Green, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = Nothing
        Dim buttons() As String = Nothing

        'Get the size of the text
        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
        ' Drawing and tracking are skipped when the row is scrolled out of view, but dy still
        ' advances below, so the layout does not depend on visibility.
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

            'Get the text 
            Dim name As String = Languages.GetText(shipNode("properties.identification.name"))
            Dim nameColor As Color = mForeColor
            ' A connections-level name replaces the identification name, and a connections code is
            ' appended in brackets. For example, name "Alpha" with code "XYZ-1" shows as "Alpha
            ' (XYZ-1)". A connections-level nameColor overrides the foreground color.
            If shipNode("connections.name") IsNot Nothing Then name = Languages.GetText(shipNode("connections.name"))
            Dim icon As String
            If shipNode("connections.nameColor") IsNot Nothing Then nameColor = shipNode("connections.nameColor")
            If shipNode("connections.code") IsNot Nothing Then name &= " (" & shipNode("connections.code") & ")"

            'Get the icon and colors
            icon = shipNode("properties.identification.icon")

            columnName.Text = Languages.GetText(shipNode("macro"))
            columns = {columnName}

            ' The edit button is offered only when AddComparisonShip has set "comparison" to 1.
            ' RemoveComparisonShip clears it again, which takes the button away on the next paint.
            If shipNode("comparison") = 1 Then
                buttons = {"button_add", "button_edit"}
            Else
                buttons = {"button_add"}
            End If

            ' uiDraw_GroupItem draws the row and returns one tracked element for each interactive
            ' part. The loop below keeps only the parts that need mouse handling, judged by their
            ' Style.
            items = uiDraw_GroupItem(True, _
                           name, _
                           columns, _
                           g, _
                           r, _
                           uiF_BOLD, _
                           mBackColor, _
                           nameColor, _
                           False, _
                           False, _
                           False, _
                           False, _
                           buttons, _
                           Nothing,
                           uiSTYLES_STATE_ICON.NONE,
                           {icon, nameColor, Nothing},
                           Nothing,
                           True)

            'Add the items to the tracked items and render
            For Each item In items

                Select Case item.Style

                    ' Plain text parts are tracked only when they carry a tooltip, so elements
                    ' without a tip cost nothing in hit testing.
                    Case uiSTYLES_TRACKED_ITEM.Text

                        'Save the variables to detect mouse overs 
                        If item.Tip.Length <> 0 Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn

                        'Save the variables to detect mouse overs 
                        If item.Tip.Length <> 0 Then item.ToolTip = New ToolTip
                        ' The macro column is always tracked, turned into ClipboardText, with the
                        ' raw macro id as its Tag rather than the localized text shown.
                        item.Tag = shipNode("macro")
                        item.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton

                        ' SVG buttons whose tag contains "ship_" are not tracked. The others get a
                        ' localized tooltip by button name.
                        If Not item.Tag.Contains("ship_") Then

                            'Determine the tooltip
                            Select Case item.Tag

                                Case "button_add"
                                    item.Tip = Languages.GetText("{1001,3700}: {1001,3701}")

                                Case "button_edit"
                                    item.Tip = Languages.GetText("{1001,3700}: {1001,57}")

                            End Select

                            item.ToolTip = New ToolTip

                            'Save the TAG info
                            item.Tag = {item.Tag, mShip}
                            mTrackedItems.Add(item)

                        End If

                End Select

            Next

        End If

        ' The header height is added unconditionally, keeping the rows below in place whether or
        ' not the header was visible.
        dy += r.Height

        'Draw the description
        Dim description As String = Languages.GetText(shipNode("properties.identification.description"))
        ' The description group appears only when a localized description exists. On first sight
        ' the group starts collapsed, because collapsed defaults to True unless mGroups already
        ' has a state.
        If description IsNot Nothing Then

            'Draw the group box
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            'Create the group
            Dim groupID As String = "description"
            Dim collapsed As Boolean = True
            ' A stored group wins over the default, so a user's expand or collapse survives
            ' repaints and ship changes.
            If mGroups.Contains(groupID) Then collapsed = mGroups(groupID).Collapsed

            SetGroup(groupID, collapsed, True)

            'Draw the caption box 
            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                items = uiDraw_GroupCaption(True, _
                                            Languages.GetText("{1001,2404}"),
                                            Nothing,
                                            mGroups(groupID).Collapsed,
                                            g,
                                            r,
                                            uiF_BOLD, mGroupBackColor,
                                            mForeColor,
                                            False,
                                            True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                ' items(0) is the collapser and is tagged with the group object so a click can
                ' toggle it. items(1) is the caption text, tracked only if it has a tooltip.
                items(0).Tag = mGroups(groupID)
                mTrackedItems.Add(items(0))

                'Save the variables to detect mouse overs 
                If items(1).Tip.Length <> 0 Then
                    items(1).ToolTip = New ToolTip
                    mTrackedItems.Add(items(1))
                End If

            End If

            dy += r.Height

            'Draw the item if not collapsed
            If Not mGroups(groupID).Collapsed AndAlso shipNode("properties.identification.description") IsNot Nothing Then

                ' The text is indented by one cell height, and its box height comes from
                ' MeasureString at that width. A measured height of 31.6, for example, becomes
                ' Fix(31.6) + 3 = 34 pixels.
                Dim width As Integer = g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT

                'Get the size of the text
                Dim size As SizeF = g.MeasureString(description, uiF_NORMAL, width, uiSF_LEFT)
                r = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, width, Fix(size.Height) + 3)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    'Draw the text 
                    item = uiDRAW_Text(description, g, r, mForeColor, mBackColor,
                                                uiF_NORMAL, uiSF_LEFT, False, False)

                    ' The description body is clickable as ClipboardText, with the full localized
                    ' text as its Tag.
                    item.Tag = description
                    item.Style = uiSTYLES_TRACKED_ITEM.ClipboardText

                    'Save the variables to detect mouse overs 
                    If item.Tip.Length <> 0 Then item.ToolTip = New ToolTip
                    mTrackedItems.Add(item)

                End If

                dy += r.Height
                ' A light grey separator is drawn one pixel below the text box, and dy gets 3 more
                ' pixels so the next group clears the line.
                g.DrawLine(penLine, r.X, r.Y + r.Height + 1, r.X + r.Width, r.Y + r.Height + 1)
                dy += 3

            End If

        End If

        'Draw the ship modifications
        Paint_Ship_Modification(g, dx, dy)

        'Draw the properties
        Paint_Properties(g, dx, dy)

        'Draw the equipment
        Paint_Equipment(g, dx, dy)

        'Dispose the brush
        brush.Dispose()
        penLine.Dispose()

    End Sub

    ''' <summary>
    ''' Draws a "modification" group listing every ship modification and the shield-group
    ''' modification, each followed by one row for each of its parameters. dx is a ByVal copy, so
    ''' the extra indentation here does not affect the caller.
    ''' </summary>
    Private Sub Paint_Ship_Modification(g As Graphics, dx As Integer, ByRef dy As Integer)

        ' The method returns without drawing or advancing dy when there is no ship, or when the
        ' ship has neither a "modification" node nor a shield-group modification.
        If mShip Is Nothing Then Exit Sub

        'Get the shield modifications
        Dim shieldModification As xml_node = GetShipShieldGroupModification(mShip, Nothing)

        'Check if there are any modifications for the ship
        If mShip("modification") Is Nothing And shieldModification Is Nothing Then Exit Sub

        'Draw the artificial caption box
        Dim items() As uiTRACKED_ITEM = Nothing
        Dim item As uiTRACKED_ITEM = Nothing
        Dim r As New Rectangle

        ' One column object is reused for every row. Text, colors, format and font are all
        ' reassigned before each draw, so no values leak between rows.
        Dim columnValue As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_LEFT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = Nothing

        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        'Create the group
        Dim groupID As String = "modification"
        Dim collapsed As Boolean = True
        ' The group starts collapsed unless a state is already stored. The local collapsed value
        ' read here, not the group object, decides below whether children are drawn.
        If mGroups.Contains(groupID) Then collapsed = mGroups(groupID).Collapsed
        SetGroup(groupID, collapsed, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

            'Get the number of modifications
            Dim nr As Integer = 0
            ' The caption count is the number of child nodes of "modification" plus one when a
            ' shield-group modification exists. Two ship modifications and a shield modification
            ' give "(3)".
            If Ship("modification") IsNot Nothing Then nr = Ship("modification").Nodes.Count
            If shieldModification IsNot Nothing Then nr += 1
            Dim caption As String = Languages.GetText("{1001,8031}") & " (" & nr.ToString & ")"

            items = uiDraw_GroupCaption(True, _
                                        caption,
                                        Nothing,
                                        mGroups(groupID).Collapsed,
                                        g,
                                        r,
                                        uiF_BOLD, mGroupBackColor,
                                        mForeColor,
                                        False,
                                        True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            items(0).Tag = mGroups(groupID)
            mTrackedItems.Add(items(0))

            'Save the variables to detect mouse overs 
            If items(1).Tip.Length <> 0 Then
                items(1).ToolTip = New ToolTip
                mTrackedItems.Add(items(1))
            End If

        End If

        ' The caption height is always added. Children are then indented by one cell height.
        dy += r.Height
        dx += uiSIZE_CELL_HEIGHT

        'Draw each modifications
        If Not collapsed Then

            'Determine the modifications 
            columns = {columnValue}
            ' Entries are ordered by the string form of their groupIndex. Because SortedList
            ' compares strings, a key "10" sorts before "2".
            Dim modifications As New SortedList(Of String, xml_node)

            If mShip("modification") IsNot Nothing Then

                For Each node As xml_node In mShip("modification").Nodes

                    ' Each modification node is converted to a display node with parameter
                    ' children by GetShipModificationParams. Nodes for which it returns Nothing
                    ' are left out.
                    Dim params As xml_node = GetShipModificationParams(node, Nothing, True)
                    If params IsNot Nothing Then

                        Dim key As String = params("groupIndex").ToString
                        ' Colliding group indexes are moved to the next free number. Two entries
                        ' with groupIndex 3 get keys "3" and "4", and if "4" is already taken the
                        ' second becomes "5".
                        While modifications.ContainsKey(key)
                            key = (Val(key) + 1).ToString
                        End While

                        modifications.Add(key, params)

                    End If

                Next

            End If

            If shieldModification IsNot Nothing Then

                ' The shield modification is renamed to "shield" on a clone, not on the node
                ' returned by GetShipShieldGroupModification, before it gets the same parameter
                ' conversion and key handling as the others.
                shieldModification = shieldModification.Clone(True, True)
                shieldModification.Name = "shield"

                Dim params As xml_node = GetShipModificationParams(shieldModification, Nothing, True)
                If params IsNot Nothing Then

                    Dim key As String = params("groupIndex").ToString
                    While modifications.ContainsKey(key)
                        key = (Val(key) + 1).ToString
                    End While

                    modifications.Add(key, params)


                End If

            End If


            ' One header row is drawn for each modification in key order, then one row for each of
            ' its parameters.
            For Each keyPair As KeyValuePair(Of String, xml_node) In modifications

                'Draw the artificial caption box
                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                Dim modification As xml_node = keyPair.Value

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    ' The value column shows the localized "mkName" and "name" right-aligned in
                    ' the modification's color. The row label is the localized group name followed
                    ' by a colon.
                    Dim text As String = Languages.GetText(modification("mkName") & " " & modification("name"))
                    Dim nameColor As Color = modification("nameColor")

                    columnValue.Text = text
                    columnValue.ForeColor = nameColor
                    columnValue.BackColor = mBackColor
                    columnValue.Format = uiSF_RIGHT
                    columnValue.Font = uiF_BOLD

                    items = uiDraw_GroupItem(True,
                                Languages.GetText(modification("group") & ":"),
                                columns,
                                g,
                                r,
                                uiF_BOLD,
                                mBackColor,
                                mForeColor,
                                False,
                                False,
                                False,
                                False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn

                                'Save the variables to detect mouse overs 
                                item.Tag = modification
                                ' The value column is always tracked as a ModificationLink
                                ' carrying the modification display node, so a click receives the
                                ' whole parameter set.
                                item.Style = uiSTYLES_TRACKED_ITEM.ModificationLink
                                If item.Tip.Length <> 0 Then item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)

                            Case uiSTYLES_TRACKED_ITEM.Text

                                'Save the variables to detect mouse overs 
                                If item.Tip.Length <> 0 Then
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If

                        End Select

                    Next

                End If

                dy += r.Height

                'Draw all the paramters
                mNextItemIsOdd = True
                For Each param As xml_node In modification.Nodes

                    'Draw the artificial caption box
                    r = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)

                    If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                        Dim name As String = Languages.GetText(param("name"))
                        Dim itemFont As Font = uiF_NORMAL
                        Dim backgroundColor As Color = mBackColor
                        If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor
                        ' A parameter whose "mainEffect" is 1 is drawn bold in both label and
                        ' value. Its value text and color come from "data" and "valueColor".
                        If param("mainEffect") = 1 Then itemFont = uiF_BOLD

                        columnValue.Text = param("data")
                        columnValue.ForeColor = param("valueColor")
                        columnValue.BackColor = backgroundColor
                        columnValue.Format = uiSF_RIGHT
                        columnValue.Font = itemFont

                        items = uiDraw_GroupItem(True,
                                    name,
                                    columns,
                                    g,
                                    r,
                                    itemFont,
                                    backgroundColor,
                                    mForeColor,
                                    False,
                                    False,
                                    False,
                                    False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)


                        For Each item In items

                            Select Case item.Style

                                Case uiSTYLES_TRACKED_ITEM.GroupColumn

                                    If item.Tip.Length <> 0 Then

                                        'Save the variables to detect mouse overs 
                                        item.ToolTip = New ToolTip
                                        ' A parameter column with a tooltip is tracked as plain
                                        ' Text with no Tag. Unlike the header column, it only
                                        ' shows its tip and carries no link data.
                                        item.Tag = Nothing
                                        item.Style = uiSTYLES_TRACKED_ITEM.Text
                                        mTrackedItems.Add(item)

                                    End If

                                Case uiSTYLES_TRACKED_ITEM.Text

                                    'Save the variables to detect mouse overs 
                                    If item.Tip.Length <> 0 Then
                                        item.ToolTip = New ToolTip
                                        mTrackedItems.Add(item)
                                    End If

                            End Select

                        Next

                    End If

                    dy += r.Height

                    ' The stripe flag flips for every parameter row, whether or not it was
                    ' visible, so colors stay stable while scrolling.
                    mNextItemIsOdd = Not mNextItemIsOdd

                Next

            Next

        End If

    End Sub

    ''' <summary>
    ''' Draws the "properties" group with class, prestige, crew capacity, radar range, mass and
    ''' hull, then the shield, engine and thruster sections. The statistics those sections write
    ''' into mShip, such as speed, hull and shield, are only recomputed while this group is
    ''' expanded.
    ''' </summary>
    Private Sub Paint_Properties(g As Graphics, dx As Integer, ByRef dy As Integer)

        'Define some help variables to draw text
        Dim r As New Rectangle
        Dim value As Object = Nothing

        ' Without equipment data the whole group, including the shield, engine and thruster
        ' sections, is left out and dy is not advanced.
        If mShipEquipment Is Nothing Then Exit Sub

        'Create the group
        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim groupID As String = "properties"
        ' Nothing is passed as the collapsed value, leaving the starting state of this group to
        ' SetGroup. The stripe flag is reset so the first property row uses the plain background.
        SetGroup(groupID, Nothing, True)
        mNextItemIsOdd = True

        'Draw the caption
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

            ' The caption is drawn with the stored collapse state. The loop below tags the
            ' collapser with the group object again and tracks it, and tracks text parts only when
            ' they have tooltips.
            Dim items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,8336}"), Nothing, mGroups(groupID).Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            'Create the groups
            items(0).Tag = mGroups(groupID)

            For Each item In items

                Select Case item.Style

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                        item.Tag = mGroups(groupID)
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                        'Save the variables to detect mouse overs 
                        If item.Tip.Length <> 0 Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If

                End Select

            Next

        End If

        ' Everything below runs only when the group is expanded, including the statistics writes
        ' in this method and in the shield, engine and thruster painters.
        dy += r.Height

        'Draw the ship details if not collapsed
        If Not mGroups(groupID).Collapsed Then

            ' A single right-aligned column is reused for every row. Class, prestige and capacity
            ' are drawn before any row sets ForeColor, so they keep the foreground given here.
            ' Moving them after the radar row would make them inherit that row's modification
            ' color.
            Dim columnName As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim columns() As uiGROUP_COLUMN = Nothing

            ' Property rows are indented by one cell height from the group caption.
            dx += uiSIZE_CELL_HEIGHT

            'Draw ship Class
            value = Ship("properties.ship.type")
            ' The class row appears only when the ship has a type. Its text is the localized name
            ' stored under "classes.<type>.name" in ShipResources.
            If value IsNot Nothing Then

                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    columnName.BackColor = backgroundColor
                    columnName.Text = Languages.GetText(ShipResources("classes." & value & ".name"))
                    columns = {columnName}

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,9051}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    'Save the variables to detect mouse overs 
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If

                        End Select

                    Next

                End If

                dy += r.Height
                ' Each row flips the stripe flag after drawing, so the next row alternates between
                ' mBackColor and mEvenBackColor.
                mNextItemIsOdd = Not mNextItemIsOdd

            End If

            'Draw ship Prestige
            value = GetShipPrestige(Ship("macro"), True)
            ' GetShipPrestige receives the ship's macro id, and the row is skipped when it returns
            ' Nothing.
            If value IsNot Nothing Then

                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    columnName.BackColor = backgroundColor
                    ' The prestige value is shown as returned, with no number formatting.
                    columnName.Text = value
                    columns = {columnName}

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,12920}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    'Save the variables to detect mouse overs 
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If

                        End Select

                    Next

                End If

                dy += r.Height
                mNextItemIsOdd = Not mNextItemIsOdd

            End If

            'Draw ship Capacity
            value = Ship("properties.people.capacity")
            ' The capacity row adds one to the stored "properties.people.capacity" before
            ' formatting. A stored 19 is shown as 20.
            If value IsNot Nothing Then

                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    columnName.BackColor = backgroundColor
                    ' The "### ### ### ##0" pattern groups digits by three with spaces, and Trim
                    ' removes the blanks left by unused placeholders, so 1234 shows as "1 234".
                    columnName.Text = Format(value + 1, "### ### ### ##0").Trim
                    columns = {columnName}

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,9078}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    'Save the variables to detect mouse overs 
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If

                        End Select

                    Next

                End If

                dy += r.Height
                mNextItemIsOdd = Not mNextItemIsOdd

            End If

            'Draw ship Radar range when filled
            value = Ship("properties.radar.range") * GetModificationValue("radarrange")
            ' Radar range is the base range times the "radarrange" modification factor, which is 1
            ' when absent. It is stored in "statistics.radar_range_max" before the visibility
            ' check, so the statistic is written even when the row is off screen.
            mShip("statistics.radar_range_max") = value

            If value IsNot Nothing Then

                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    columnName.ForeColor = GetModificationColor("radarrange")
                    columnName.BackColor = backgroundColor
                    ' The range is divided by 1000 before formatting. A base of 40000 with a
                    ' factor of 1.1 shows as "44" followed by the localized unit.
                    columnName.Text = Format(value / 1000, "### ### ### ##0").Trim & Languages.GetText(" {1001,108}")
                    columns = {columnName}

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,2426}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    'Save the variables to detect mouse overs 
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)

                                End If

                        End Select

                    Next

                End If

                dy += r.Height
                mNextItemIsOdd = Not mNextItemIsOdd

            End If

            'Draw ship mass
            value = Ship("properties.physics.mass") * GetModificationValue("mass")

            If value IsNot Nothing Then

                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    columnName.ForeColor = GetModificationColor("mass")
                    columnName.BackColor = backgroundColor
                    ' Masses above 1 are shown as whole numbers with grouping, so 12.7 shows as
                    ' "12". Values of 1 or less are printed as is, so 0.5 stays "0.5" instead of
                    ' formatting to zero.
                    If value > 1 Then
                        columnName.Text = Format(Fix(value), "### ### ### ##0").Trim & Languages.GetText(" {1001,116}")
                    Else
                        columnName.Text = value.ToString & Languages.GetText(" {1001,116}")
                    End If
                    columns = {columnName}

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,9052}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    'Save the variables to detect mouse overs 
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If

                        End Select

                    Next

                End If

                dy += r.Height
                mNextItemIsOdd = Not mNextItemIsOdd

            End If

            'Draw ship Hull
            value = Ship("properties.hull.max") * GetModificationValue("maxhull")
            ' Hull is scaled by the "maxhull" factor and written to "statistics.hull_max"
            ' regardless of visibility.
            mShip("statistics.hull_max") = value
            If value IsNot Nothing Then

                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    columnName.ForeColor = GetModificationColor("maxhull")
                    columnName.BackColor = backgroundColor
                    columnName.Text = Format(value, "### ### ### ##0").Trim & Languages.GetText(" {1001,118}")
                    columns = {columnName}

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,9083}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    'Save the variables to detect mouse overs 
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If

                        End Select

                    Next

                End If

                dy += r.Height
                ' The stripe state continues into the shield, engine and thruster rows drawn next,
                ' so the whole properties group alternates as one list.
                mNextItemIsOdd = Not mNextItemIsOdd

            End If

            'Draw shields
            Paint_PropertiesShield(g, dx, dy)

            'Draw engines
            Paint_PropertiesEngine(g, dx, dy)

            'Draw thrusters
            Paint_PropertiesThruster(g, dx, dy)

        End If

    End Sub
    ''' <summary>
    ''' Draws one row with a part list for each shield connection of the ship's shield mount size,
    ''' then four summary rows: capacity, recharge rate, recharge delay and full recharge time.
    ''' Capacity is also stored in "statistics.shield".
    ''' </summary>
    Private Sub Paint_PropertiesShield(g As Graphics, dx As Integer, ByRef dy As Integer)

        'Create help variable
        Dim r As New Rectangle


        ' Special ships and ships without a "shields" equipment node show no shield section and do
        ' not advance dy.
        If IsSpecialShip() OrElse mShipEquipment("shields") Is Nothing Then Exit Sub
        Dim items() As uiTRACKED_ITEM = Nothing
        Dim item As uiTRACKED_ITEM = Nothing
        Dim value As Object = Nothing

        'Get the shields
        Dim shieldsMount As String = mShipEquipment("shields").Nodes(1).Name

        ' Capacity and rate are summed over all fitted shields. Delay is summed and later divided
        ' by the number of fitted shields to give an average.
        Dim rechargeMax As Int64 = 0
        Dim rechargeRate As Int64 = 0
        Dim rechargeDelay As Double = 0
        Dim partNode As xml_node = Nothing

        'Create the column item
        Dim columnValue As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = Nothing
        Dim count As Integer = 0
        Dim shieldCount As Integer = 0

        ' A connection qualifies when its tags contain "shield" but not "noshield", and also
        ' contain the mount size name. The explicit "noshield" test is needed because that word
        ' itself contains "shield".
        For Each connection As xml_node In mShip("connections").Nodes

            'Check if the connection has parts
            If connection("tags") IsNot Nothing AndAlso connection("tags").Contains("shield") AndAlso Not connection("tags").Contains("noshield") Then

                'Check if the connection fits the shield mount
                If connection("tags").Contains(shieldsMount) Then

                    ' count includes every qualifying connection, empty ones too, and numbers the
                    ' rows. shieldCount counts only connections with a resolved part. Three slots
                    ' with two shields fitted give count 3 and shieldCount 2.
                    count += 1
                    r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                    'Get the part
                    partNode = Nothing
                    ' The part is resolved from the first child's "ref" through GetShipShield,
                    ' looking under "shields.<mount>". A connection without children or without a
                    ' ref gets the placeholder from GetEmptyItem below and adds nothing to the
                    ' totals.
                    If connection.Nodes.Count > 0 AndAlso connection.Nodes(1)("ref") IsNot Nothing Then partNode = GetShipShield("shields." & shieldsMount, connection.Nodes(1)("ref"))

                    If partNode IsNot Nothing Then

                        rechargeMax += partNode("properties.recharge.max")
                        rechargeRate += partNode("properties.recharge.rate")
                        rechargeDelay += partNode("properties.recharge.delay")
                        shieldCount += 1

                    Else

                        'Provide an empty item
                        partNode = GetEmptyItem("shieldgenerator")

                    End If

                    'Draw the text 
                    If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                        'Determine the background color
                        Dim backgroundColor As Color = mBackColor
                        If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                        'Determine the name
                        Dim partName As String = Languages.GetText(partNode("properties.identification.name"))

                        'Copy the part and save the connection
                        partNode = partNode.Clone(True, True)
                        partNode("connection") = connection("name")
                        partNode("connection_tags") = connection("tags")

                        'Draw the caption box
                        Dim text As String = Languages.GetText("{1001,8072}") & " " & count & ":"
                        items = uiDraw_GroupItem(True, text, Nothing, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                        For Each item In items

                            Select Case item.Style

                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                    If item.Tip.Length <> 0 Then
                                        'Save the variables to detect mouse overs 
                                        item.ToolTip = New ToolTip
                                        mTrackedItems.Add(item)
                                    End If

                            End Select

                        Next

                        'Draw the box
                        Dim visible As Boolean = Not connection("virtual")
                        ' The part list starts one cell width plus one cell height from the row's
                        ' left edge, leaving room for the numbered caption.
                        Dim left As Integer = dx + uiSIZE_CELL_WIDTH + uiSIZE_CELL_HEIGHT
                        r = uiGetRectangle(left, dy, g.VisibleClipBounds.Width - 5 - left, uiSIZE_CELL_HEIGHT)

                        'Draw the list
                        If item IsNot Nothing Then

                            ' item still holds the last element of the caption loop. It is
                            ' non-Nothing only when the caption returned any items, and only then
                            ' is the list drawn and tracked.
                            item = uiDRAW_DropList(partName, g, r, mForeColor, backgroundColor, False, visible)

                            If visible Then
                                item.Tag = partNode
                            Else
                                item.Style = uiSTYLES_TRACKED_ITEM.Text
                            End If

                            If item.Tip.Length <> 0 Then item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)

                        End If

                    End If

                    ' Rows advance by the group height even when not drawn, keeping later rows at
                    ' a fixed place while scrolling.
                    dy += uiSIZE_GROUP_HEIGHT
                    mNextItemIsOdd = Not mNextItemIsOdd

                End If

            End If

        Next

        If count > 0 Then

            ' Capacity is the summed maximum times the "capacity" factor, converted with CInt. Two
            ' shields of 5000 with a factor of 1.2 give 12000, which is stored and shown.
            mShip("statistics.shield") = CInt(rechargeMax * GetModificationValue("capacity"))

            'Draw ship component Capacity
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                'Determine the background color
                Dim backgroundColor As Color = mBackColor
                If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                columnValue.ForeColor = GetModificationColor("capacity")
                columnValue.BackColor = backgroundColor
                columnValue.Text = Format(CInt(rechargeMax * GetModificationValue("capacity")), "### ### ### ##0").Trim & Languages.GetText(" {1001,118}").TrimEnd
                columns = {columnValue}

                items = uiDraw_GroupItem(True, Languages.GetText("{1001,9060}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                ' Only the first returned element is checked here, and it is tracked only if it
                ' has a tooltip, whereas the other rows scan every returned element.
                If items(0).Tip.Length <> 0 Then
                    items(0).ToolTip = New ToolTip
                    mTrackedItems.Add(items(0))
                End If

            End If

            dy += r.Height
            mNextItemIsOdd = Not mNextItemIsOdd

            'Draw ship component RechargeRate
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                'Determine the background color
                Dim backgroundColor As Color = mBackColor
                If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                columnValue.ForeColor = GetModificationColor("rechargerate")
                columnValue.BackColor = backgroundColor
                ' The displayed rate is the summed rate times the "rechargerate" factor. The
                ' unmodified sum is what the recharge-time row below uses.
                columnValue.Text = Format(Fix(rechargeRate) * GetModificationValue("rechargerate"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}").TrimEnd
                columns = {columnValue}

                items = uiDraw_GroupItem(True, Languages.GetText("{1001,9079}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items

                    Select Case item.Style

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                            If item.Tip.Length <> 0 Then
                                'Save the variables to detect mouse overs 
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                    End Select

                Next

            End If

            dy += r.Height
            mNextItemIsOdd = Not mNextItemIsOdd

            'Draw ship component RechargeDelay
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                'Determine the background color
                Dim backgroundColor As Color = mBackColor
                If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                value = 0
                ' The delay is the average over fitted shields, scaled by the "rechargedelay"
                ' factor. Delays 2.0 and 3.0 with factor 1 show 2.50. With no fitted shield it
                ' stays 0 instead of dividing by zero.
                If shieldCount > 0 Then value = rechargeDelay * GetModificationValue("rechargedelay") / shieldCount


                columnValue.ForeColor = GetModificationColor("rechargedelay")
                columnValue.BackColor = backgroundColor
                columnValue.Text = Format(value, "### ### ##0.00") & Languages.GetText(" {1001,100}")
                columns = {columnValue}

                items = uiDraw_GroupItem(True, Languages.GetText("{20110,13011}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items

                    Select Case item.Style

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                            If item.Tip.Length <> 0 Then
                                'Save the variables to detect mouse overs 
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                    End Select

                Next

            End If

            dy += r.Height
            mNextItemIsOdd = Not mNextItemIsOdd

            'Draw ship component recharge time
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                'Determine the background color
                Dim backgroundColor As Color = mBackColor
                If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                columnValue.ForeColor = mForeColor
                columnValue.BackColor = backgroundColor
                value = 0
                ' Full recharge time is the summed capacity divided by the summed rate plus the
                ' average delay, all unmodified. Capacity 10000, rate 500 and delays totalling 5.0
                ' over two shields give 20 + 2.5 = 22.50. It is 0 when either count is zero.
                If rechargeRate > 0 And shieldCount > 0 Then value = rechargeMax / rechargeRate + (rechargeDelay / shieldCount)
                columnValue.Text = Format(value, "### ### ##0.00") & Languages.GetText(" {1001,100}")

                columns = {columnValue}

                items = uiDraw_GroupItem(True, Languages.GetText("{1001,82}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items

                    Select Case item.Style

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                            If item.Tip.Length <> 0 Then
                                'Save the variables to detect mouse overs 
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                    End Select

                Next

            End If

            dy += r.Height
            mNextItemIsOdd = Not mNextItemIsOdd

        End If


    End Sub
    ''' <summary>
    ''' Draws one row that stands for all engine connections, with a count and a part list, then
    ''' speed, acceleration, boost speed and travel speed. Each is compared with the unmodified
    ''' figure and written into mShip's statistics.
    ''' </summary>
    Private Sub Paint_PropertiesEngine(g As Graphics, dx As Integer, ByRef dy As Integer)

        'Create help variable
        Dim r As New Rectangle
        Dim value As Object = Nothing
        Dim item As uiTRACKED_ITEM = Nothing
        Dim speed As Single = 0
        Dim boost As Single = 0
        Dim columnValue As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = Nothing

        ' Ships without an "engines" equipment node get no engine section. Otherwise
        ' GetSelectedPart supplies a starting engine, which any fitted engine found below
        ' replaces.
        If mShipEquipment("engines") Is Nothing Then Exit Sub

        'Get the engine currently used
        Dim engine As xml_node = GetSelectedPart("engines")

        'Check if the engine has pars
        Dim part As xml_node = Nothing
        Dim partTags As String = Nothing
        Dim itemCount As Integer = 0
        Dim totalThrust As Double = 0
        Dim mountType As String = Nothing

        ' The mount size comes from the first engines child. With no children the "special"
        ' resource list is used.
        If mShipEquipment("engines").Nodes.Count > 0 Then
            mountType = mShipEquipment("engines").Nodes(1).Name
        Else
            mountType = "special"
        End If

        Dim showButtons As Boolean = True

        ' For each engine connection, itemCount is incremented, and partTags and showButtons are
        ' overwritten, so the shared row reflects the tags and "virtual" flag of the last engine
        ' connection.
        For Each connection As xml_node In mShip("connections").Nodes

            If connection("tags") IsNot Nothing AndAlso connection("tags").Contains("engine") Then

                'Determine the engine to draw
                partTags = connection("tags")
                itemCount += 1

                'Determine if the list can be changed
                showButtons = Not connection("virtual")

                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                'Draw the list
                If connection.Nodes.Count > 0 AndAlso connection.Nodes(1)("ref") IsNot Nothing Then

                    ' A ref is looked up first in the mount-size list, then in "engines.special".
                    ' Each match adds its forward thrust to totalThrust and becomes the engine
                    ' whose boost and travel values are used below.
                    If ShipResources("engines." & mountType).Nodes.Contains(connection.Nodes(1)("ref")) Then

                        part = ShipResources("engines." & mountType).Nodes(connection.Nodes(1)("ref"))
                        totalThrust += part("properties.thrust.forward")
                        engine = part

                    Else

                        'Special ship:_ use a different resource node 
                        If ShipResources("engines.special").Nodes.Contains(connection.Nodes(1)("ref")) Then

                            part = ShipResources("engines.special").Nodes(connection.Nodes(1)("ref"))
                            totalThrust += part("properties.thrust.forward")
                            engine = part

                        End If

                    End If

                Else

                    'Use an empty part
                    part = GetEmptyItem("engine")

                End If

            End If

        Next

        ' After the loop, part is the part of the last engine connection that resolved, or an
        ' empty placeholder. Special ships skip the selector row but still get the speed rows.
        If part IsNot Nothing Then

            'Determine the name
            Dim partName As String = Languages.GetText(part("properties.identification.name"))
            ' The clone carries the connection tags so the part list can filter compatible
            ' engines. No connection name is stored, because changing an engine rewrites every
            ' engine connection.
            part = part.Clone(True, True)
            part("connection_tags") = partTags

            'Draw The name over all connections 
            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty And Not IsSpecialShip() Then

                'Determine the background color
                Dim backgroundColor As Color = mBackColor
                If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                'Draw the caption box 
                Dim text As String = Languages.GetText("{1001,8071}: ") & itemCount & " x"
                ' The caption reads like "<label>: 3 x" for three engine connections, followed on
                ' the same row by the shared part list.
                Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, text, Nothing, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items

                    Select Case item.Style

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                            If item.Tip.Length <> 0 Then
                                'Save the variables to detect mouse overs 
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                    End Select

                Next

                ' The list starts at the measured width of the caption plus one extra character,
                ' so it sits right after the text whatever the language.
                Dim left As Integer = dx + g.MeasureString(text & "_", uiF_NORMAL).Width
                r = uiGetRectangle(left, dy, g.VisibleClipBounds.Width - 5 - left, uiSIZE_CELL_HEIGHT)

                'Draw the list
                If item IsNot Nothing Then

                    ' When the last engine connection is virtual, the list is drawn without
                    ' buttons and tracked only as text.
                    item = uiDRAW_DropList(partName, g, r, mForeColor, backgroundColor, False, showButtons)

                    If showButtons Then
                        item.Tag = part
                    Else
                        item.Style = uiSTYLES_TRACKED_ITEM.Text
                    End If

                    If item.Tip.Length <> 0 Then item.ToolTip = New ToolTip
                    mTrackedItems.Add(item)

                End If


            End If

            'Advance next position 
            If Not IsSpecialShip() Then
                ' The selector row takes space only for ordinary ships, matching the condition
                ' under which it was drawn.
                dy += uiSIZE_GROUP_HEIGHT
                mNextItemIsOdd = Not mNextItemIsOdd
            End If


            'Draw the data 
            If engine IsNot Nothing Then

                'Get the original thrust
                Dim originalThrust As Single = totalThrust

                'Get the moidified thrust
                totalThrust *= GetModificationValue("forwardthrust")

                'Draw ship speed
                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                ' Speed is thrust divided by forward drag. The reference uses unmodified thrust
                ' and drag, and the shown value uses thrust times "forwardthrust" over drag times
                ' "drag". Thrust 1000, drag 10 and a thrust factor of 1.2 give 100 against 120, so
                ' the value turns green. Zero drag leaves both at 0.
                Dim shipDrag As Single = mShip("properties.physics.drag.forward")
                Dim baseSpeed As Single = 0
                Dim baseSpeedEngines As Single = 0
                If shipDrag <> 0 Then
                    baseSpeedEngines = originalThrust / shipDrag
                    baseSpeed = totalThrust / (shipDrag * GetModificationValue("drag"))
                End If

                ' The modified speed is stored as an integer whether or not the row is visible.
                mShip("statistics.speed") = CInt(baseSpeed)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    columnValue.ForeColor = mForeColor
                    If baseSpeed > baseSpeedEngines Then
                        columnValue.ForeColor = Color.Green
                    ElseIf baseSpeed < baseSpeedEngines Then
                        columnValue.ForeColor = Color.DarkRed
                    End If

                    columnValue.BackColor = backgroundColor
                    speed = baseSpeed

                    columnValue.Text = Format(CInt(speed), "### ### ### ##0").Trim & Languages.GetText(" {1001,113}").TrimEnd
                    columns = {columnValue}

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,9054}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    'Save the variables to detect mouse overs 
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If

                        End Select

                    Next

                End If

                dy += r.Height
                mNextItemIsOdd = Not mNextItemIsOdd

                'Draw ship acceleration
                value = mShip("properties.physics.mass") * GetModificationValue("mass")
                ' Acceleration is modified thrust divided by mass times the "mass" factor. Thrust
                ' 1200 and mass 60 give 20, and the integer result is stored in
                ' "statistics.acceleration".
                speed = 0

                If value IsNot Nothing Then speed = totalThrust / value
                mShip("statistics.acceleration") = CInt(speed)


                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    ' The acceleration color comes from the "forwardthrust" modification alone,
                    ' not from comparing it with an unmodified value.
                    columnValue.ForeColor = GetModificationColor("forwardthrust")
                    columnValue.BackColor = backgroundColor
                    columnValue.Text = Format(CInt(speed), "### ### ### ##0").Trim & Languages.GetText(" {1001,111}").TrimEnd
                    columns = {columnValue}

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,9053}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    'Save the variables to detect mouse overs 
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If

                        End Select

                    Next

                End If

                dy += r.Height
                mNextItemIsOdd = Not mNextItemIsOdd


                'Draw ship boost thrust
                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                ' Boost uses the engine's "properties.boost.thrust" multiplier on both speeds. The
                ' reference is unmodified speed times the multiplier, and the shown value is
                ' modified speed times the multiplier times "boostthrust". A reference of 100 × 8
                ' = 800 against 120 × 8 = 960 shows green.
                Dim boostThrust = engine("properties.boost.thrust")
                boost = baseSpeedEngines * boostThrust
                speed = baseSpeed * boostThrust * GetModificationValue("boostthrust")
                mShip("statistics.boost") = CInt(speed)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    columnValue.ForeColor = mForeColor
                    If speed > boost Then
                        columnValue.ForeColor = Color.Green
                    ElseIf speed < boost Then
                        columnValue.ForeColor = Color.DarkRed
                    End If

                    columnValue.BackColor = backgroundColor
                    columnValue.Text = Format(CInt(speed), "### ### ### ##0").Trim & Languages.GetText(" {1001,113}").TrimEnd
                    columns = {columnValue}

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,8052}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    'Save the variables to detect mouse overs 
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)

                                End If

                        End Select

                    Next

                End If

                dy += r.Height
                mNextItemIsOdd = Not mNextItemIsOdd

                'Draw ship travel thrust
                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                ' Travel speed follows the boost pattern with "properties.travel.thrust" and the
                ' "travelthrust" factor, and is stored in "statistics.travel".
                Dim travelthrust = engine("properties.travel.thrust")
                boost = baseSpeedEngines * travelthrust
                speed = baseSpeed * travelthrust * GetModificationValue("travelthrust")
                mShip("statistics.travel") = CInt(speed)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    columnValue.ForeColor = mForeColor
                    If speed > boost Then
                        columnValue.ForeColor = Color.Green
                    ElseIf speed < boost Then
                        columnValue.ForeColor = Color.DarkRed
                    End If

                    columnValue.BackColor = backgroundColor
                    columnValue.Text = Format(CInt(speed), "### ### ### ##0").Trim & Languages.GetText(" {1001,113}").TrimEnd
                    columns = {columnValue}

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,8053}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    'Save the variables to detect mouse overs 
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)

                                End If

                        End Select

                    Next

                End If

                dy += r.Height
                mNextItemIsOdd = Not mNextItemIsOdd


            End If

        End If

    End Sub
    ''' <summary>
    ''' Draws a row with a part list for every thruster connection, then vertical and horizontal
    ''' strafe speed, strafe acceleration and yaw, pitch and roll rates. The rotation rates are also
    ''' stored in mShip's statistics.
    ''' </summary>
    Private Sub Paint_PropertiesThruster(g As Graphics, dx As Integer, ByRef dy As Integer)

        'Create help variable
        Dim r As New Rectangle
        Dim item As uiTRACKED_ITEM = Nothing
        Dim speed As Single = 0
        Dim value As Single = 0
        Dim columnValue As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = Nothing

        ' Ships without a "thrusters" equipment node get no thruster section. GetSelectedPart
        ' provides the starting thruster.
        If mShipEquipment("thrusters") Is Nothing Then Exit Sub

        'Get the thruster currently used
        Dim thruster As xml_node = GetSelectedPart("thrusters")

        'Check if the thruster has pars
        Dim part As xml_node = Nothing
        Dim mountType As String = Nothing

        ' The mount size is the first thrusters child, or "special" when there is none.
        If mShipEquipment("thrusters").Nodes.Count > 0 Then
            mountType = mShipEquipment("thrusters").Nodes(1).Name
        Else
            mountType = "special"
        End If

        For Each connection As xml_node In mShip("connections").Nodes

            If connection("tags") IsNot Nothing AndAlso connection("tags").Contains("thruster") Then

                'Determine the thruster to draw
                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                'Draw the list
                If connection.Nodes.Count > 0 AndAlso connection.Nodes(1)("ref") IsNot Nothing Then

                    ' A ref is looked up first in the mount-size list, then in
                    ' "thrusters.special", and a match also becomes the thruster used for the
                    ' rates. A ref found in neither list shows the empty placeholder and leaves
                    ' thruster as it was.
                    If ShipResources("thrusters." & mountType).Nodes.Contains(connection.Nodes(1)("ref")) Then

                        part = ShipResources("thrusters." & mountType).Nodes(connection.Nodes(1)("ref"))
                        thruster = part

                    Else

                        'Special ship:_ use a different resource node 
                        If ShipResources("thrusters.special").Nodes.Contains(connection.Nodes(1)("ref")) Then

                            part = ShipResources("thrusters.special").Nodes(connection.Nodes(1)("ref"))
                            thruster = part

                        Else
                            part = GetEmptyItem("thruster")
                        End If

                    End If

                Else

                    'Use an empty part
                    part = GetEmptyItem("thruster")
                    ' A connection with no ref makes the placeholder both the displayed part and
                    ' the thruster used for the rates below.
                    thruster = part

                End If


                'Determine the name
                Dim partName As String = Languages.GetText(part("properties.identification.name"))
                ' Each thruster row gets its own clone carrying the connection name and tags,
                ' because DropListSelectChanged rewrites only the named connection for non-engine
                ' lists.
                part = part.Clone(True, True)
                part("connection") = connection("name")
                part("connection_tags") = connection("tags")

                'Draw The name over all connections 
                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty And Not IsSpecialShip() Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    'Draw the caption box 
                    Dim text As String = Languages.GetText("{1001,8001}:")
                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, text, Nothing, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    'Save the variables to detect mouse overs 
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If

                        End Select

                    Next

                    ' Virtual connections show the name as plain text instead of a selectable
                    ' list.
                    Dim visible As Boolean = Not connection("virtual")
                    Dim left As Integer = dx + uiSIZE_CELL_WIDTH + uiSIZE_CELL_HEIGHT
                    r = uiGetRectangle(left, dy, g.VisibleClipBounds.Width - 5 - left, uiSIZE_CELL_HEIGHT)

                    'Draw the list
                    If item IsNot Nothing Then

                        item = uiDRAW_DropList(partName, g, r, mForeColor, backgroundColor, False, visible)

                        If visible Then
                            item.Tag = part
                        Else
                            item.Style = uiSTYLES_TRACKED_ITEM.Text
                        End If

                        If item.Tip.Length <> 0 Then item.ToolTip = New ToolTip
                        mTrackedItems.Add(item)

                    End If

                End If

                ' As with engines, the row takes space only for ordinary ships.
                If Not IsSpecialShip() Then
                    dy += uiSIZE_GROUP_HEIGHT
                    mNextItemIsOdd = Not mNextItemIsOdd
                End If

            End If

        Next

        'Draw the data 
        If thruster IsNot Nothing Then

            ' Both strafe rates use the same strafe thrust from the last resolved thruster, with
            ' vertical drag for the first and horizontal drag for the second.
            Dim thrust As Single = thruster("properties.thrust.strafe")
            Dim drag As Single = mShip("properties.physics.drag.vertical")

            'Draw ship vertical Speed
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                'Determine the background color
                Dim backgroundColor As Color = mBackColor
                If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                columnValue.BackColor = backgroundColor
                speed = 0

                value = 0
                ' The reference is thrust over drag. The shown value multiplies thrust by
                ' "strafethrust" and drag by "drag". Thrust 50 and drag 5 with a drag factor of
                ' 1.25 give 10 against 8, shown dark red. Either input at zero leaves both values
                ' at 0.
                If thrust <> 0 And drag <> 0 Then
                    value = thrust / drag
                    speed = thrust * GetModificationValue("strafethrust") / (drag * GetModificationValue("drag"))
                End If

                columnValue.ForeColor = mForeColor
                If speed > value Then
                    columnValue.ForeColor = Color.Green
                ElseIf speed < value Then
                    columnValue.ForeColor = Color.DarkRed
                End If

                ' Rates keep one decimal ("##0.0"), unlike the whole-number speeds of the engine
                ' section.
                columnValue.Text = Format(speed, "### ### ### ##0.0").Trim & Languages.GetText(" {1001,113}").TrimEnd
                columns = {columnValue}

                Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,9058}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items

                    Select Case item.Style

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                            If item.Tip.Length <> 0 Then
                                'Save the variables to detect mouse overs 
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                    End Select

                Next

            End If

            dy += r.Height
            mNextItemIsOdd = Not mNextItemIsOdd

            'Draw ship horizontal Speed
            drag = mShip("properties.physics.drag.horizontal")

            ' The horizontal row repeats the vertical calculation with horizontal drag. This row
            ' stores no statistic.
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                'Determine the background color
                Dim backgroundColor As Color = mBackColor
                If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                columnValue.BackColor = backgroundColor
                speed = 0

                value = 0
                If thrust <> 0 And drag <> 0 Then
                    value = thrust / drag
                    speed = thrust * GetModificationValue("strafethrust") / (drag * GetModificationValue("drag"))
                End If

                columnValue.ForeColor = mForeColor
                If speed > value Then
                    columnValue.ForeColor = Color.Green
                ElseIf speed < value Then
                    columnValue.ForeColor = Color.DarkRed
                End If

                columnValue.Text = Format(speed, "### ### ### ##0.0").Trim & Languages.GetText(" {1001,113}").TrimEnd
                columns = {columnValue}

                Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,9059}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items

                    Select Case item.Style

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                            If item.Tip.Length <> 0 Then
                                'Save the variables to detect mouse overs 
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                    End Select

                Next

            End If

            dy += r.Height
            mNextItemIsOdd = Not mNextItemIsOdd

            'Draw ship strafe acceleration
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                ' Mass is read unmodified. The reference divides thrust by this mass, and the
                ' shown value divides modified thrust by mass times the "mass" factor.
                Dim mass As Single = Ship("properties.physics.mass")

                'Determine the background color
                Dim backgroundColor As Color = mBackColor
                If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                columnValue.BackColor = backgroundColor
                speed = 0

                value = 0
                If thrust <> 0 And mass <> 0 Then
                    value = thrust / mass
                    speed = thrust * GetModificationValue("strafethrust") / (mass * GetModificationValue("mass"))
                End If

                columnValue.ForeColor = mForeColor
                If speed > value Then
                    columnValue.ForeColor = Color.Green
                ElseIf speed < value Then
                    columnValue.ForeColor = Color.DarkRed
                End If

                columnValue.Text = Format(speed, "### ### ### ##0.0").Trim & Languages.GetText(" {1001,111}").TrimEnd

                columns = {columnValue}

                Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,8560}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items

                    Select Case item.Style

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                            If item.Tip.Length <> 0 Then
                                'Save the variables to detect mouse overs 
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                    End Select

                Next

            End If

            dy += r.Height
            mNextItemIsOdd = Not mNextItemIsOdd

            'Draw ship Yaw Speed

            Dim yawThrust As Object = thruster("properties.thrust.yaw")
            ' Yaw thrust and drag stay Objects so that a missing node can be detected. Both must
            ' be present for a rate to be computed.
            Dim yawDrag As Object = mShip("properties.physics.drag.yaw")

            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            speed = 0
            value = 0
            ' Yaw applies only the "drag" factor, while pitch and roll below also multiply by
            ' "rotationthrust". The result is stored in "statistics.yaw" before the visibility
            ' check.
            If yawThrust IsNot Nothing And yawDrag IsNot Nothing Then
                value = yawThrust / yawDrag
                speed = yawThrust / (yawDrag * GetModificationValue("drag"))
            End If
            mShip("statistics.yaw") = speed

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                'Determine the background color
                Dim backgroundColor As Color = mBackColor
                If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                columnValue.ForeColor = mForeColor
                If speed > value Then
                    columnValue.ForeColor = Color.Green
                ElseIf speed < value Then
                    columnValue.ForeColor = Color.DarkRed
                End If

                columnValue.BackColor = backgroundColor
                columnValue.Text = Format(speed, "### ### ### ##0.0").Trim & Languages.GetText(" {1001,117}").TrimEnd
                columns = {columnValue}

                Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,8054}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items

                    Select Case item.Style

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                            If item.Tip.Length <> 0 Then
                                'Save the variables to detect mouse overs 
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                    End Select

                Next

            End If

            dy += r.Height
            mNextItemIsOdd = Not mNextItemIsOdd

            'Draw ship Pitch Speed
            Dim pitchThrust As Object = thruster("properties.thrust.pitch")
            Dim pitchDrag As Object = mShip("properties.physics.drag.pitch")

            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            speed = 0
            value = 0
            If pitchThrust IsNot Nothing And pitchDrag IsNot Nothing Then
                value = pitchThrust / pitchDrag
                ' Pitch rate is pitch thrust times "rotationthrust" over pitch drag times "drag",
                ' compared with the plain ratio and stored in "statistics.pitch".
                speed = pitchThrust * GetModificationValue("rotationthrust") / (pitchDrag * GetModificationValue("drag"))
            End If
            mShip("statistics.pitch") = speed

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                'Determine the background color
                Dim backgroundColor As Color = mBackColor
                If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                columnValue.ForeColor = mForeColor
                If speed > value Then
                    columnValue.ForeColor = Color.Green
                ElseIf speed < value Then
                    columnValue.ForeColor = Color.DarkRed
                End If

                columnValue.BackColor = backgroundColor
                columnValue.Text = Format(speed, "### ### ### ##0.0").Trim & Languages.GetText(" {1001,117}").TrimEnd
                columns = {columnValue}

                Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,8055}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items

                    Select Case item.Style

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                            If item.Tip.Length <> 0 Then
                                'Save the variables to detect mouse overs 
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)

                            End If

                    End Select

                Next

            End If

            dy += r.Height
            mNextItemIsOdd = Not mNextItemIsOdd

            'Draw ship Roll Speed

            Dim rollThrust As Object = thruster("properties.thrust.roll")
            Dim rollDrag As Object = mShip("properties.physics.drag.roll")

            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            speed = 0
            value = 0
            If rollThrust IsNot Nothing And rollDrag IsNot Nothing Then
                value = rollThrust / rollDrag
                ' Roll follows the pitch formula with the roll values and is stored in
                ' "statistics.roll".
                speed = rollThrust * GetModificationValue("rotationthrust") / (rollDrag * GetModificationValue("drag"))
            End If
            mShip("statistics.roll") = speed

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                'Determine the background color
                Dim backgroundColor As Color = mBackColor
                If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                columnValue.ForeColor = mForeColor
                If speed > value Then
                    columnValue.ForeColor = Color.Green
                ElseIf speed < value Then
                    columnValue.ForeColor = Color.DarkRed
                End If

                columnValue.BackColor = backgroundColor
                columnValue.Text = Format(speed, "### ### ### ##0.0").Trim & Languages.GetText(" {1001,117}").TrimEnd

                columns = {columnValue}

                Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,8056}").Trim, columns, g, r, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items

                    Select Case item.Style

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                            If item.Tip.Length <> 0 Then
                                'Save the variables to detect mouse overs 
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                    End Select

                Next

            End If

            dy += r.Height
            mNextItemIsOdd = Not mNextItemIsOdd

        End If

    End Sub

    ''' <summary>
    ''' Returns the part node currently considered selected for "engines", "thrusters" or "shields",
    ''' and records its name in the matching mSelected field. Any other name returns Nothing.
    ''' </summary>
    Private Function GetSelectedPart(nodeName As String) As xml_node

        Dim result As xml_node = Nothing
        If nodeName Is Nothing Then Return Nothing

        Select Case nodeName

            Case "engines"

                'Validate if there are special engine mounted
                'the first one will be used
                If (IsSpecialShip()) AndAlso mShip("properties.loadouts.loadout.id") = "default" Then

                    ' A special ship with the "default" loadout takes its engine from the
                    ' loadout's macro. It is looked up in "engines.special" first and then in the
                    ' list for the ship's first engine mount.
                    If mShip("properties.loadouts.loadout.macros.engine") IsNot Nothing Then

                        Dim engine As xml_node = mShip("properties.loadouts.loadout.macros.engine")

                        Dim macro As String = mShip("properties.loadouts.loadout.macros.engine.macro")
                        Dim part As String = "special"

                        'Get the next equipped engines size
                        Dim resource As Object = ShipResources(nodeName & "." & part)

                        'Check if the macro is found in the group 
                        If Not resource("nodes").contains(macro) Then

                            'Check the other groups 
                            part = mShipEquipment(nodeName).Nodes(1).Name
                            ' When the special list lacks the macro, the lookup moves to the
                            ' mount-size list. The check below then tries that list before
                            ' accepting a result.
                            resource = ShipResources(nodeName & "." & part)

                        End If

                        If resource IsNot Nothing AndAlso resource("nodes").contains(macro) Then

                            result = resource("nodes")(macro)
                            mSelectedEngine = result("name")

                        End If

                    End If

                Else

                    ' Ordinary ships use the first engines child as the mount size. If
                    ' ShipResources has no list for it, the function returns Nothing at once.
                    If mShipEquipment(nodeName) IsNot Nothing AndAlso mShipEquipment(nodeName).Nodes.Count > 0 Then

                        'An equipment is equipped, Use the biggest engine for as connected size 
                        Dim part As String = mShipEquipment(nodeName).Nodes(1).Name

                        'Get the next equipped engines size
                        If ShipResources(nodeName & "." & part) Is Nothing Then
                            Return Nothing
                        End If

                        ' The remembered engine is kept only if the current mount list contains
                        ' it. Otherwise the list's first node becomes the selection and its name
                        ' is remembered.
                        If mSelectedEngine Is Nothing OrElse Not ShipResources(nodeName & "." & part).Nodes.Contains(mSelectedEngine) Then

                            'Take the default biggested engine 
                            result = ShipResources(nodeName & "." & part).Nodes(1)
                            mSelectedEngine = result("name")

                        Else

                            'Use the selected engine 
                            result = ShipResources(nodeName & "." & part).Nodes(mSelectedEngine)

                        End If

                    End If

                End If

            Case "thrusters"

                'Validate if there are special engine mounted
                'the first one will be used
                If (IsSpecialShip()) AndAlso mShip("properties.loadouts.loadout.id") = "default" Then

                    ' Special ships take the thruster from the loadout's "virtualmacros". Unlike
                    ' engines, the mount-size list is tried first and "thrusters.special" second.
                    If mShip("properties.loadouts.loadout.virtualmacros.thruster") IsNot Nothing Then

                        Dim engine As xml_node = mShip("properties.loadouts.loadout.virtualmacros.thruster")

                        Dim macro As String = mShip("properties.loadouts.loadout.virtualmacros.thruster.macro")
                        Dim part As String = mShipEquipment(nodeName).Nodes(1).Name

                        'Get the next equipped engines size
                        Dim resource As Object = ShipResources(nodeName & "." & part)

                        'Check if the macro is found in the group 
                        If resource IsNot Nothing AndAlso resource("nodes").contains(macro) Then

                            result = resource("nodes")(macro)
                            mSelectedThruster = result("name")

                        Else

                            'Check the other groups 
                            resource = ShipResources(nodeName & ".special")

                            If resource IsNot Nothing AndAlso resource("nodes").contains(macro) Then

                                result = resource("nodes")(macro)
                                mSelectedThruster = result("name")

                            End If

                        End If

                    End If

                Else

                    If mShipEquipment(nodeName) IsNot Nothing AndAlso mShipEquipment(nodeName).Nodes.Count > 0 Then

                        'An equipment is equipped, Use the biggest engine for as connected size 
                        Dim part As String = mShipEquipment(nodeName).Nodes(1).Name

                        'Get the next equipped engines size
                        If ShipResources(nodeName & "." & part) Is Nothing Then
                            Return Nothing
                        End If

                        ' Ordinary ships keep the remembered thruster while the mount list
                        ' contains it, and otherwise fall back to the list's first node.
                        If mSelectedThruster Is Nothing OrElse Not ShipResources(nodeName & "." & part).Nodes.Contains(mSelectedThruster) Then

                            'Take the default biggested engine 
                            result = ShipResources(nodeName & "." & part).Nodes(1)
                            mSelectedThruster = result("name")

                        Else

                            'Use the selected engine 
                            result = ShipResources(nodeName & "." & part).Nodes(mSelectedThruster)

                        End If

                    End If

                End If


            Case "shields"

                If mShipEquipment(nodeName) IsNot Nothing Then

                    Dim part As String = mShipEquipment(nodeName).Nodes(1).Name

                    'Get the next equipped engines size
                    If ShipResources(nodeName & "." & part) Is Nothing Then
                        Return Nothing
                    End If

                    ' Shields follow the same keep-or-fall-back rule on "shields.<mount>", without
                    ' a special-ship branch.
                    If mSelectedShield Is Nothing OrElse Not ShipResources(nodeName & "." & part).Nodes.Contains(mSelectedShield) Then

                        'Take the default biggested engine 
                        result = ShipResources(nodeName & "." & part).Nodes(1)
                        mSelectedShield = result("name")

                    Else

                        'Use the selected engine 
                        result = ShipResources(nodeName & "." & part).Nodes(mSelectedShield)

                    End If

                End If


        End Select

        Return result

    End Function
    ''' <summary>
    ''' Builds mDropListItems for a clicked part list: all parts of the item's mount size that pass
    ''' the race filter and fit the connection tags. selectedIndex receives the 1-based position of
    ''' the remembered part in the full resource list, counting parts the filters skipped.
    ''' </summary>
    Protected Overrides Sub SetDropListItem(ByVal item As Object, ByRef selectedIndex As Integer)

        'For the complex we need to get all available engines
        'We have to take the assigned manufacturer into account
        mDropListItems = New Collection

        ' Without a "tag" on the clicked item the list stays empty, because mDropListItems was
        ' replaced with a new collection above.
        Dim tag As String = item("tag")
        Dim visible As Boolean = True

        If tag IsNot Nothing Then

            tag = tag.ToLower.Trim
            Dim connectionTags As String = item("connection_tags")

            ' The mount size comes from mShipEquipment for the lowercased tag, so the list offers
            ' parts of the size the ship mounts.
            Dim currentMount As String = mShipEquipment(tag).Nodes(1).Name
            Dim currentPart As String = tag & "." & currentMount
            ' The race filter starts from the clicked part's maker race. For thruster lists it
            ' stays that way, so only parts of that same race are listed.
            Dim race As String = item("properties.identification.makerrace")

            ' For engine and shield lists, visible is cleared, and the race falls back to the
            ' ship's race and then to "xenon" or "khaak" found in the connection tags. Any race
            ' other than those two is then dropped, so the filter only pins those two.
            If Not connectionTags.Contains("thruster") Then

                visible = False
                If race Is Nothing Then race = mShip("properties.identification.makerrace")

                If race Is Nothing Then

                    If item("connection_tags").contains("xenon") Then race = "xenon"
                    If item("connection_tags").contains("khaak") Then race = "khaak"

                End If

                If race <> "xenon" And race <> "khaak" Then race = Nothing

            End If

            'Go thru all parts in the mounting type
            For index As Integer = 1 To ShipResources(currentPart).Nodes.Count

                'Get the item 
                Dim part As xml_node = ShipResources(currentPart).Nodes(index).Clone

                'Validate the connection_tags
                Dim tags As String = part("component.tags")
                Dim partRace As String = part("properties.identification.makerrace")
                ' With a race, only parts of exactly that race pass. Without one, xenon and khaak
                ' parts are excluded, and for engines and shields, parts with no maker race are
                ' excluded as well.
                If race IsNot Nothing Then
                    If partRace <> race Then Continue For
                Else
                    If partRace = "xenon" Or partRace = "khaak" Or (partRace = Nothing And Not visible) Then Continue For
                End If

                'Check if the item is compatible  
                If IsEquipmentCompatible(connectionTags, tags, "platformcollision component hittable unhittable", True) Then

                    'Check if the item selected 
                    Select Case tag
                        Case "engines"
                            If part("name") = mSelectedEngine Then selectedIndex = index
                        Case "thrusters"
                            If part("name") = mSelectedThruster Then selectedIndex = index
                        Case "shields"
                            If part("name") = mSelectedShield Then selectedIndex = index
                    End Select

                    ' The clone records the list tag and the clicked connection, which
                    ' DropListSelectChanged reads when this entry is chosen.
                    part("tag") = tag
                    part("connection") = item("connection")

                    'Add the item
                    mDropListItems.Add(part)

                End If

            Next

        End If

    End Sub
    ''' <summary>
    ''' Applies a chosen part to the ship's connections and repaints. Engines replace the macro on
    ''' every engine connection at once, and other parts only on the connection named by the chosen
    ''' item.
    ''' </summary>
    Protected Overrides Sub DropListSelectChanged(ByVal item As Object, ByRef selectedIndex As Integer)

        Dim tag As String = item("tag")
        Dim connection As String = item("connection")

        ' A chosen item without a tag changes nothing and does not repaint.
        If tag Is Nothing Then Exit Sub

        'Get the current mounted equipment
        tag = tag.ToLower.Trim

        'Check if the tag is engines 
        'All engines must be changed
        Select Case tag
            Case "engines"

                'Check if the engine is changed 
                'Change the item for all engines connections
                For Each subNode As xml_node In mShip("connections").Nodes

                    'Validate the connection that contains the engine(s)
                    If Not subNode("tags").contains("engine") Then Continue For

                    'Check if the nodes are connected with multiple macro's; these will be replace with the a
                    'single action when engines are connected with macro(s)
                    subNode.Nodes.Clear()

                    'Do not add an engine if the no macro is selected
                    If item("class") = "empty" Then Continue For

                    'Create a new macro
                    Dim currentMount As String = mShipEquipment(tag).Nodes(1).Name
                    ' The chosen part is resolved in the mount-size list by its name, and a new
                    ' child "macro" node whose ref is that name replaces the connection's cleared
                    ' children. An item of class "empty" leaves the connection without children.
                    Dim part As xml_node = ShipResources(tag & "." & currentMount).Nodes(item("name"))
                    Dim newNode As New xml_node("macro")

                    newNode("ref") = part("name")
                    subNode.Nodes.Add(newNode)

                Next


            Case Else

                'Check if the engine is changed 
                'Change the item for all engines connections
                For Each subNode As xml_node In mShip("connections").Nodes

                    'Validate the connection that contains the connection
                    If subNode("name") <> connection Then Continue For

                    'Check if the nodes are connected with multiple macro's; these will be replace with the a
                    'single action when engines are connected with macro(s)
                    subNode.Nodes.Clear()

                    'Do not add an engine if the no macro is selected
                    If item("class") = "empty" Then Continue For

                    'Create a new macro
                    Dim currentMount As String = mShipEquipment(tag).Nodes(1).Name
                    ' Same replacement for the single named connection. Other connections keep
                    ' their children.
                    Dim part As xml_node = ShipResources(tag & "." & currentMount).Nodes(item("name"))
                    Dim newNode As New xml_node("macro")

                    newNode("ref") = part("name")
                    subNode.Nodes.Add(newNode)

                Next

        End Select

        'Redraw the control
        Painting()


    End Sub

    ''' <summary>
    ''' Draws the "equipment" group with one nested group per top-level equipment node, each with
    ''' its own collapse state.
    ''' </summary>
    Private Sub Paint_Equipment(g As Graphics, dx As Integer, ByRef dy As Integer)

        'Create help variables
        Dim r As New Rectangle
        Dim groupID As String

        'Nothing to draw without equipment
        If IsEquipmentEmpty() Then Exit Sub

        'Draw the caption box 
        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        groupID = "equipment"
        SetGroup(groupID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

            Dim items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,7935}"), Nothing, mGroups(groupID).Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            For Each item As uiTRACKED_ITEM In items

                Select Case item.Style

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                        item.Tag = mGroups(groupID)
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                        'Save the variables to detect mouse overs 
                        If item.Tip.Length <> 0 Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If

                End Select

            Next

        End If

        dy += r.Height

        'Draw the items 
        If Not mGroups(groupID).Collapsed Then

            'Draw each contiainer 
            For Each node As xml_node In mShipEquipment.Nodes
                'Paint each device and its subclasses and devices
                Paint_EquipmentNode(g, dx + 5, dy, node, groupID)
            Next

        End If

    End Sub
    ''' <summary>
    ''' Draws a child group for one equipment node, with its id formed as parent id, dot, node name
    ''' (for example "equipment.shields"). Under it comes one striped row per child. Nodes without
    ''' children draw nothing and do not advance dy.
    ''' </summary>
    Private Sub Paint_EquipmentNode(g As Graphics, dx As Integer, ByRef dy As Integer, node As xml_node, parentId As String)

        'Create help variable
        Dim sr As New Rectangle

        sr = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)

        'Draw other nodes 
        If node.Nodes.Count = 0 Then Exit Sub

        'Draw the caption box 
        Dim groupID As String = parentId & "." & node.Name
        SetGroup(groupID, Nothing, True)

        sr = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)

        'Draw the caption
        Dim columnCount As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columnValue As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = Nothing
        Dim nrOfColumn As Integer = 0
        ' "column_names" holds one or two language keys separated by "|". The count decides later
        ' whether rows show a count column as well as the value.
        If node("column_names") IsNot Nothing Then nrOfColumn = node("column_names").Split("|").Length

        If Not RectangleF.Intersect(g.VisibleClipBounds, sr).IsEmpty Then

            If node("column_names") IsNot Nothing Then

                Dim text As IList(Of String) = node("column_names").Split("|")

                ' The caption shows the value header and, with two names, the count header after
                ' it. The caption title carries the total from getSubNodesCount in brackets.
                columnValue.Text = Languages.GetText(text(0)).Trim

                columns = {columnValue}
                If text.Count = 2 Then

                    columnCount.Text = Languages.GetText(text(1)).Trim
                    columns = {columnValue, columnCount}

                End If

            End If

            Dim items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText(node("name")).Trim & " (" & getSubNodesCount(node) & ")", columns, mGroups(groupID).Collapsed, g, sr, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            For Each item As uiTRACKED_ITEM In items

                Select Case item.Style

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                        item.Tag = mGroups(groupID)
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                        'Save the variables to detect mouse overs 
                        If item.Tip.Length <> 0 Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If

                End Select

            Next

        End If

        dy += sr.Height
        ' Striping restarts in every child group so its first row uses the plain background.
        mNextItemIsOdd = True

        'Draw the items 
        If Not mGroups(groupID).Collapsed Then

            'Draw each contiainers 
            columnValue.Font = uiF_BOLD
            columnValue.BackColor = mBackColor
            columnValue.Format = uiSF_RIGHT
            columnCount.Font = uiF_BOLD
            columnCount.Format = uiSF_RIGHT
            columnCount.BackColor = mBackColor
            dx += uiSIZE_CELL_HEIGHT

            'Draw each contiainers 
            For Each subNode As xml_node In node.Nodes
                sr = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)
                If Not RectangleF.Intersect(g.VisibleClipBounds, sr).IsEmpty Then

                    'Determine the background color
                    Dim backgroundColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backgroundColor = mEvenBackColor

                    columnCount.BackColor = backgroundColor
                    columnValue.BackColor = backgroundColor

                    'Draw the text 
                    If TypeOf (subNode("value")) Is String Then
                        ' String values are localized. Other values are formatted with "### ###
                        ' ###", under which a zero comes out as an empty string.
                        columnValue.Text = Languages.GetText(subNode("value"))
                    Else
                        columnValue.Text = Format(subNode("value"), "### ### ###")
                    End If
                    columns = {columnValue}

                    If nrOfColumn = 2 Then
                        columnCount.Text = Format(subNode("count"), "### ### ###")
                        ' With two header names, each row draws the count column first and the
                        ' value second.
                        columns = {columnCount, columnValue}
                    End If

                    'Determine the color
                    Dim foreColor As Color = mForeColor
                    ' A per-row "valueColor" overrides the foreground of both columns, while the
                    ' label keeps mForeColor.
                    If subNode("valueColor") IsNot Nothing Then foreColor = CType(subNode("valueColor"), Color)
                    columnCount.ForeColor = foreColor
                    columnValue.ForeColor = foreColor

                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText(subNode("name")).Trim, columns, g, sr, uiF_NORMAL, backgroundColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item As uiTRACKED_ITEM In items

                        Select Case item.Style

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text

                                If item.Tip.Length <> 0 Then
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If

                        End Select

                    Next

                End If

                dy += sr.Height
                mNextItemIsOdd = Not mNextItemIsOdd

            Next

        End If

    End Sub
    ''' <summary>
    ''' Returns the sum of the children's "count" values, or the number of children when that sum is
    ''' 0. Children with counts 2 and 3 give 5, and three children without counts give 3. Only a
    ''' node with no children yields 0.
    ''' </summary>
    Private Function getSubNodesCount(node As xml_node) As Int64
        'Determine the size of the subclasses to be drawn
        'The same can be done for equipment, so made it generic
        Dim result As Int64 = 0
        If node.Nodes.Count = 0 Then Return result

        'First add all nodes with an "count"
        For Each subNode As xml_node In node.Nodes
            If subNode("count") IsNot Nothing Then result += subNode("count")
        Next

        ' This fallback means any node with children reports a non-zero count, which
        ' IsEquipmentEmpty relies on.
        If result = 0 Then result = node.Nodes.Count

        Return result

    End Function
    ''' <summary>
    ''' Returns True when there is no equipment tree or no top-level node has children, given how
    ''' getSubNodesCount falls back to the child count.
    ''' </summary>
    Private Function IsEquipmentEmpty() As Boolean

        'Check if there is equipment
        If mShipEquipment Is Nothing Then Return True

        Dim result As Boolean = True
        For Each node As xml_node In mShipEquipment.Nodes

            If getSubNodesCount(node) <> 0 Then

                'We have at least one node with a count so
                result = False
                Exit For

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Listed ship types, and a ship without a type, count as special. Such ships get no shield
    ''' section or selector rows and are not fitted with parts in CreateShip.
    ''' </summary>
    Private Function IsSpecialShip() As Boolean
        Dim t As String = mShip("properties.ship.type")

        'The following types are special
        'Drone
        'Escapepod
        'Police
        'Spacesuit
        'Station
        '(In xml the tag engines is not present, so check for mounts)

        Select Case t

            ' Case Nothing also matches an empty type string, because VB string comparison treats
            ' Nothing and "" as equal.
            Case "xsdrone", "smalldrone", "distressdrone",
                     "escapepod", "police", "personalvehicle",
                     "lasertower", Nothing
                Return True

        End Select

        Return False

    End Function

    ''' <summary>
    ''' Looks up the remembered engine, thruster or shield name in the "special", "small", "medium",
    ''' "large" and "extralarge" lists, in that order, and returns the first match. Nothing is
    ''' returned for an unknown kind, no remembered name or no match.
    ''' </summary>
    Private Function GetSelectedEquipment(equipment As String) As xml_node

        Dim name As String = Nothing

        Select Case equipment
            Case "engine"
                name = mSelectedEngine
            Case "thruster"
                name = mSelectedThruster
            Case "shield"
                name = mSelectedShield
        End Select

        If name Is Nothing Then Return Nothing

        'Check the special resources
        Dim item As xml_node
        If ShipResources(equipment & ".special").Nodes.Contains(name) Then
            item = ShipResources(equipment & ".special").Nodes(name)
        ElseIf ShipResources(equipment & ".small").Nodes.Contains(name) Then
            item = ShipResources(equipment & ".small").Nodes(name)
        ElseIf ShipResources(equipment & ".medium").Nodes.Contains(name) Then
            item = ShipResources(equipment & ".medium").Nodes(name)
        ElseIf ShipResources(equipment & ".large").Nodes.Contains(name) Then
            item = ShipResources(equipment & ".large").Nodes(name)
        ElseIf ShipResources(equipment & ".extralarge").Nodes.Contains(name) Then
            item = ShipResources(equipment & ".extralarge").Nodes(name)
        Else
            Return Nothing
        End If

        Return item

    End Function
#End Region

#Region "--- Public methods"
    ''' <summary>
    ''' Repaints with the current state, for callers outside the class that have changed shared
    ''' data.
    ''' </summary>
    Public Sub Update()
        Painting()
    End Sub

    ''' <summary>
    ''' Acts only when the given node has the same "key" as the displayed ship. It clears the
    ''' comparison flag and repaints, which removes the edit button.
    ''' </summary>
    Public Sub RemoveComparisonShip(compareShip As xml_node)

        If compareShip Is Nothing Then Exit Sub
        If Not mShip("key") = compareShip("key") Then Exit Sub

        'Remove the ship as comparison
        mShip("comparison") = Nothing

        Painting()

    End Sub
    ''' <summary>
    ''' Sets the comparison flag to 1 for the matching ship and repaints, so the header shows the
    ''' edit button beside the add button.
    ''' </summary>
    Public Sub AddComparisonShip(compareShip As xml_node)

        If compareShip Is Nothing Then Exit Sub
        If Not mShip("key") = compareShip("key") Then Exit Sub

        'Add the ship as comparison
        mShip("comparison") = 1

        Painting()

    End Sub
    ''' <summary>
    ''' Shows a previously saved ship node as is, without PrepareShip or part fitting, so its
    ''' connections stay as saved. The equipment is rebuilt from a fresh clone of the catalogue ship
    ''' plus the saved modification node, and that clone is disposed after use.
    ''' </summary>
    Public Sub RestoreShip(savedShip As xml_node)
        If savedShip Is Nothing Then Exit Sub

        'Restore the ship
        mShip = savedShip

        'Adjust the ship to the modifications stored with the ship
        'and re-calculate the statistics
        Dim newShip As xml_node = Ships(mShip("macro")).Clone
        If mShip("modification") IsNot Nothing Then newShip.Nodes.Add(mShip("modification").Clone)
        mShipEquipment = GetShipEquipment(newShip)
        DisposeNode(newShip)

        'Remove existing statistics
        mShip.RemoveSubNodes({"statistics"})
        ' Old statistics are removed and an empty node is added before ApplyShipStatistics, so
        ' values from the saved state cannot linger.
        mShip.Nodes.Add(New xml_node("statistics"))

        'Apply the statistics
        ApplyShipStatistics()

        'Reset the scrolling
        mEventEnabled = False
        ' Events are off while the scroll position is reset and back on before Painting, matching
        ' the order used by the Ship setter.
        If Scroll IsNot Nothing Then Scroll.Value = 0
        mEventEnabled = True

        'Paints the images
        Painting()

    End Sub

    ''' <summary>
    ''' Expects mShipEquipment to have been set for this ship already. It clones the prepared ship,
    ''' ensures a "statistics" node exists and, for ordinary ships, fills each connection without
    ''' children with the best compatible shield, engine or thruster of the mount size.
    ''' </summary>
    Private Sub CreateShip(sourceShip As xml_node)

        'Gets the copy of the ship using all macro's
        mShip = module_ship.PrepareShip(sourceShip).Clone(True, True)

        'Be sure there is a statistics node
        If mShip IsNot Nothing AndAlso mShip("statistics") Is Nothing Then mShip.Nodes.Add(New xml_node("statistics"))

        If mShip IsNot Nothing Then

            Dim makerrace As String = sourceShip("properties.identification.makerrace")

            'Check if this special ship
            If Not IsSpecialShip() Then

                'Add Shields
                If mShipEquipment("shields") IsNot Nothing Then

                    Dim shieldSize As String = mShipEquipment("shields").Nodes(1).Name

                    For Each connection As xml_node In mShip("connections").Nodes

                        ' Only empty connections are filled, so connections that already carry a
                        ' macro keep it. Shields and engines take the source ship's maker race
                        ' into account, thrusters do not.
                        If connection("tags").contains("shield") And connection("tags").contains(shieldSize) AndAlso connection.Nodes.Count = 0 Then

                            'Get the connection name
                            Dim connectionTag As String = connection("tags")

                            Dim shieldMacro As xml_node = GetBestShield(shieldSize, connectionTag, makerrace)
                            If shieldMacro IsNot Nothing Then

                                Dim refNode = New xml_node("macro")
                                refNode("ref") = shieldMacro("name")
                                connection.Nodes.Add(refNode)

                            End If

                        End If

                    Next

                End If

                'Add engine
                If mShipEquipment("engines") IsNot Nothing Then

                    Dim engineSize As String = mShipEquipment("engines").Nodes(1).Name

                    For Each connection As xml_node In mShip("connections").Nodes

                        If connection("tags").contains("engine") And connection("tags").contains(engineSize) AndAlso connection.Nodes.Count = 0 Then

                            'Get the connection name
                            Dim connectionTag As String = connection("tags")

                            Dim engineMacro As xml_node = GetBestEngine(engineSize, connectionTag, makerrace)
                            If engineMacro IsNot Nothing Then

                                Dim refNode = New xml_node("macro")
                                refNode("ref") = engineMacro("name")
                                connection.Nodes.Add(refNode)

                            End If

                        End If

                    Next

                End If

                'Add thrusters
                If mShipEquipment("thrusters") IsNot Nothing Then

                    Dim thrusterSize As String = mShipEquipment("thrusters").Nodes(1).Name

                    For Each connection As xml_node In mShip("connections").Nodes

                        If connection("tags") IsNot Nothing AndAlso (connection("tags").contains("thruster") And connection("tags").contains(thrusterSize)) AndAlso connection.Nodes.Count = 0 Then

                            'Get the connection name
                            Dim connectionTag As String = connection("tags")

                            Dim thrusterMacro As xml_node = GetBestThruster(thrusterSize, connectionTag)
                            If thrusterMacro IsNot Nothing Then

                                Dim refNode = New xml_node("macro")
                                refNode("ref") = thrusterMacro("name")
                                connection.Nodes.Add(refNode)

                            End If

                        End If

                    Next
                End If

            End If

        End If


        'Apply the statistics of the equipment
        ApplyShipStatistics()

        ' The setter clears mEventEnabled before calling, so assignment through Ship does not
        ' raise the item-clicked event from here.
        If mEventEnabled Then RaiseEvent_ItemClicked(Ship)

    End Sub

    ''' <summary>
    ''' Searches the Equipment shield list of the given size, not ShipResources, for the compatible
    ''' shield with the highest "properties.recharge.max". Xenon shields qualify only for xenon
    ''' ships, and on a tie the earlier entry stays.
    ''' </summary>
    Private Function GetBestShield(size As String, connectionTag As String, shipMakerRace As String) As xml_node

        'Check if the equipment variable is 
        If Equipment Is Nothing Then Return Nothing

        'Find the most powerful shield of the provided size
        Dim result As xml_node = Nothing
        For Each item As xml_node In Equipment("shields." & size).Nodes

            Dim tags As String = item("component.tags")

            'Check if the shield is connected to the connection
            If IsEquipmentCompatible(connectionTag, tags, "platformcollision component hittable unhittable", True) Then

                'Check if the shield is Xenon use only when the ship is a Xenon ship
                If item("properties.identification.makerrace") = "xenon" And Not shipMakerRace = "xenon" Then
                    Continue For
                End If

                If result Is Nothing Then
                    'This is the first based on the size, connection_tag and MakerRace
                    result = item
                Else
                    'Check if this item is better
                    If item("properties.recharge.max") > result("properties.recharge.max") Then result = item
                End If

            End If

        Next

        'Return the item found 
        If result IsNot Nothing Then result = result.Clone(True, True)
        Return result

    End Function

    ''' <summary>
    ''' Picks the compatible engine of the given size with the highest forward thrust, skipping
    ''' xenon engines unless the ship is xenon. It returns a clone, or Nothing when nothing
    ''' qualifies.
    ''' </summary>
    Private Function GetBestEngine(size As String, connectionTag As String, shipMakerRace As String) As xml_node

        'Check if the equipment variable is 
        If ShipResources Is Nothing Then Return Nothing

        'Find the most powerfull engine of the provided size
        Dim result As xml_node = Nothing

        For Each item As xml_node In ShipResources("engines." & size).Nodes

            Dim tags As String = item("component.tags")

            'Check if the engine is compatible with the ship
            If IsEquipmentCompatible(connectionTag, tags, "platformcollision component hittable unhittable", True) Then

                'Check if the engine is Xenon use only when the ship is a Xenon ship
                If item("properties.identification.makerrace") = "xenon" And Not shipMakerRace = "xenon" Then
                    Continue For
                End If

                If result Is Nothing Then
                    'This is the first based on the size, connection_tag and MakerRace
                    result = item
                Else
                    'Check if this item is better
                    If item("properties.thrust.forward") > result("properties.thrust.forward") Then result = item
                End If

            End If

        Next

        'Return the item found 
        If result IsNot Nothing Then result = result.Clone(True, True)
        Return result

    End Function

    ''' <summary>
    ''' Picks the compatible thruster of the given size with the highest yaw thrust. Xenon thrusters
    ''' are always skipped, whatever the ship's race.
    ''' </summary>
    Private Function GetBestThruster(size As String, connectionTag As String) As xml_node

        'Check if the equipment variable is 
        If ShipResources Is Nothing Then Return Nothing

        'Find the most powerfull thruster of the provided size
        Dim result As xml_node = Nothing

        For Each item As xml_node In ShipResources("thrusters." & size).Nodes

            Dim tags As String = item("component.tags")

            'Check if the thruster is compatible with the ship
            If IsEquipmentCompatible(connectionTag, tags, "platformcollision component hittable unhittable", True) Then

                'Skip Xenon thrusters
                If Not item("properties.identification.makerrace") = "xenon" Then


                    If result Is Nothing Then
                        'This is the first based on the size, connection_tag and MakerRace

                        result = item
                    Else
                        'Check if this item is better
                        If item("properties.thrust.yaw") > result("properties.thrust.yaw") Then result = item
                    End If

                End If

            End If

        Next

        'Return the item found 
        If result IsNot Nothing Then result = result.Clone(True, True)
        Return result

    End Function

    ''' <summary>
    ''' Builds a placeholder macro whose class and name are the given kind. Its only property is a
    ''' localized display name, so rows for unfitted slots can show text without a real part.
    ''' </summary>
    Private Function GetEmptyItem(itemClass As String) As xml_node

        'Create a macro
        Dim result As New xml_node("macro")

        result("class") = itemClass
        result("name") = itemClass

        'Add properties node 
        result.Nodes.Add(New xml_node("properties"))

        'Add identify node
        result("properties").Nodes.Add(New xml_node("identification"))
        result("properties.identification.name") = "{1001,7906}"

        Return result

    End Function

    ''' <summary>
    ''' Looks the shield up in the Equipment list first. Any exception there, such as a missing list
    ''' or entry, falls back to GetMacro for the same name.
    ''' </summary>
    Private Function GetShipShield(deviceType As String, deviceName As String) As xml_node

        Dim device As xml_node = Nothing

        'Locates the device that belongs to the requested device type
        Try
            device = Equipment(deviceType).Nodes(deviceName)
        Catch ex As Exception

            'Device isn't defined in the global list, access the core list
            device = GetMacro(deviceName)

        End Try

        Return device

    End Function

    ''' <summary>
    ''' Copies equipment-derived values into mShip's "statistics" by walking every top-level
    ''' equipment node. It does nothing unless both the ship and the equipment are present.
    ''' </summary>
    Private Sub ApplyShipStatistics()

        If mShip Is Nothing Or mShipEquipment Is Nothing Then Exit Sub

        'Apply the statistics for the equipped equipment
        For Each node As xml_node In mShipEquipment.Nodes
            'Apply the modification settings
            ApplyShipStatisticsFromSubNode(node)
        Next

    End Sub
    ''' <summary>
    ''' For each space-separated id in "statistics_values", the statistic of that id is set to the
    ''' node's "value". Ids in "statistics_counts" receive "count". For example "x y" with value 3
    ''' sets both to 3. Children are handled after their parent, and later writes overwrite earlier
    ''' ones.
    ''' </summary>
    Private Sub ApplyShipStatisticsFromSubNode(node As xml_node)

        Dim values() As String

        'Addd all values
        If node("statistics_values") IsNot Nothing Then

            values = node("statistics_values").Split(" ")

            For Each id As String In values
                mShip("statistics." & id) = CDbl(node("value"))
            Next

        End If

        If node("statistics_counts") IsNot Nothing Then

            values = node("statistics_counts").Split(" ")

            For Each id As String In values
                mShip("statistics." & id) = CDbl(node("count"))
            Next

        End If

        'Validate the subnodes of the node 
        If node.Nodes.Count > 0 Then
            For Each subNode As xml_node In node.Nodes
                ApplyShipStatisticsFromSubNode(subNode)
            Next
        End If

    End Sub

    Private Sub SetShipModifications()
        ' Called at the start of every Paint_Ship, so modification factors and colors always
        ' reflect the ship's current modification nodes.
        mShipModifications = GetShipModification(mShip)
    End Sub
    ''' <summary>
    ''' Returns the modification's "value" as a multiplier, or 1 when there is no modification for
    ''' the id, so unmodified stats pass through unchanged.
    ''' </summary>
    Private Function GetModificationValue(id As String) As Single
        If mShipModifications IsNot Nothing AndAlso mShipModifications.Contains(id) Then
            Return CType(mShipModifications(id), xml_node)("value")
        End If
        Return 1
    End Function
    ''' <summary>
    ''' Returns the modification's "valueColor", or Black when there is none. Unmodified stats
    ''' therefore use Black rather than the container's foreground color.
    ''' </summary>
    Private Function GetModificationColor(id As String) As Color
        If mShipModifications IsNot Nothing AndAlso mShipModifications.Contains(id) Then
            Return CType(CType(mShipModifications(id), xml_node)("valueColor"), Color)
        End If
        Return Color.Black
    End Function

#End Region

End Class
