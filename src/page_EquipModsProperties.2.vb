''' <summary>
''' Draws a scrollable, double-buffered properties view for one equipment mod onto a host Panel, and
''' rebuilds the list of clickable and tooltip regions on each repaint. Setting EquipmentMod, either
''' to a node or to a string that GetEquipmentMod resolves, triggers Painting. Painting derives a
''' vertical cursor from the padding and the scroll position. Paint_EquipmentMod then passes that
''' cursor ByRef through the label, description, main effect, bonus effects, research and resources
''' sections, in that order. Each section registers a named collapsible group with SetGroup and
''' reads its Collapsed flag from mGroups by that name. The final cursor goes to UpdateScroll
''' together with the scroll value used for the pass.
''' </summary>
Public Class page_EquipModsProperties
    Inherits ui_Page_Template

    ''' <summary>
    ''' The mod node currently shown; Nothing until EquipmentMod is first set to a value that
    ''' resolves to a node, and while it is Nothing Painting only clears the panel.
    ''' </summary>
    Private mEquipMod As xml_node


    Sub New(container As Panel, scroll As myVScrollBar)

        Me.Container = container
        Me.Scroll = scroll

        ' Fallback colours for when no container is supplied; with a container, its own colours
        ' replace them.
        mForeColor = Color.Black
        mBackColor = Color.White

        ' Painting, mouse and wheel events are only wired when there is a container, so a page
        ' built without one never draws or reacts to input.
        If Me.Container IsNot Nothing Then
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor

            AddHandler Me.Container.Paint, AddressOf Me.Paint
            AddHandler Me.Container.MouseMove, AddressOf Me.MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf Me.MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf Me.MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf Me.MouseClick
        End If

        If Me.Scroll IsNot Nothing Then
            With scroll
                ' The scroll range is reset to zero here; the real range is applied later from the
                ' painted content height passed to UpdateScroll.
                .Value = 0
                .Maximum = 0
                .Minimum = 0

                AddHandler Me.Scroll.ValueChanged, AddressOf Me.Scrolling
                AddHandler Me.Scroll.Scrolling, AddressOf Me.Scrolling
            End With
        End If

        ' Both collections are created once per page and are not recreated when the mod changes,
        ' so group entries outlive a change of mod.
        mGroupsState = New Collection
        mGroups = New Collection

        mEventEnabled = True

    End Sub

    ''' <summary>
    ''' Forces a full repaint with the current mod, for example after a language or colour change
    ''' made elsewhere.
    ''' </summary>
    Public Sub Update()
        Painting()
    End Sub

    Public Property EquipmentMod() As Object
        Get
            Return mEquipMod
        End Get
        Set(value As Object)

            ' A string is treated as a lookup key and replaced by the node GetEquipmentMod
            ' returns; if that lookup gives Nothing, the whole assignment is ignored.
            If TypeOf (value) Is String Then value = GetEquipmentMod(value)

            If value IsNot Nothing Then
                ' Mods are compared only by their ware attribute, so assigning a different node
                ' with the same ware keeps the old node and merely repaints it.
                If mEquipMod Is Nothing OrElse (Not mEquipMod.Item("ware") = value.Item("ware")) Then
                    mEquipMod = value

                    ' The flag is cleared while the scroll bar is rewound, so any ValueChanged
                    ' raised by the reset reaches the wired handler with mEventEnabled False, and
                    ' a paint in that window skips UpdateScroll.
                    mEventEnabled = False
                    If Me.Scroll IsNot Nothing Then Me.Scroll.Value = 0
                    mEventEnabled = True
                End If

                ' Repaints even when the mod did not change.
                Painting()
            End If


        End Set
    End Property

    Protected Overrides Sub Painting()

        If Me.Container IsNot Nothing Then
            Dim scroll_value As Long = 0
            If Me.Scroll IsNot Nothing Then scroll_value = Me.Scroll.Value

            ' The cursor starts above the top padding by the scroll offset. For example, padding 4
            ' with scroll value 30 gives dy = -26, so the first 26 pixels of content fall above
            ' the visible area.
            Dim dy As Integer = Me.Container.Padding.Top - scroll_value
            Dim dx As Integer = Me.Container.Padding.Left

            ' Runs before any section adds to mTrackedItems, so the hit regions registered during
            ' this pass match what is drawn in this pass.
            InitTrackedItems()

            Dim buffer As BufferedGraphics
            Dim g As Graphics
            Dim container_g As Graphics = Nothing

            ' Drawing goes to an off-screen buffer that is rendered to the panel in one step; if
            ' the graphics or buffer cannot be created, the paint is silently abandoned.
            Try
                container_g = Me.Container.CreateGraphics
                buffer = BufferedGraphicsManager.Current.Allocate(container_g, Me.Container.DisplayRectangle)
                g = buffer.Graphics
            Catch ex As Exception
                If container_g IsNot Nothing Then container_g.Dispose()
                Exit Sub
            End Try


            Dim pen As New Pen(Color.LightGray, 1)

            g.Clear(mBackColor)

            If mEquipMod IsNot Nothing Then Paint_EquipmentMod(g, dx, dy, mEquipMod)

            ' Copies the finished off-screen image to the panel. Nothing is visible until this
            ' call.
            buffer.Render(container_g)

            pen.Dispose()

            g.Dispose()
            buffer.Dispose()
            container_g.Dispose()

            ' By now dy has been advanced past every section, including rows outside the visible
            ' area, so it reflects the full content height offset by the scroll value.
            If mEventEnabled Then UpdateScroll(scroll_value, dy)
        End If

    End Sub

    ''' <summary>
    ''' dy is ByRef and is the layout cursor shared with the section painters, while dx is ByVal, so
    ''' any indentation a section adds stays local to that section.
    ''' </summary>
    Private Sub Paint_EquipmentMod(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node)
        Dim brush As New SolidBrush(mForeColor)
        Dim pen As New Pen(Color.LightGray, 1)


        Dim rect As New Rectangle
        Dim trackedLinks() As uiTRACKED_ITEM = Nothing
        Dim column As uiGROUP_COLUMN
        Dim trackedItem As uiTRACKED_ITEM

        column = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)

        ' vdata is indexed positionally below: element 0 is the label colour, element 2 the text
        ' placed before the ware name, and element 3 the description key.
        Dim vdata = GetEquipmentModVisibleData(equipMod)
        Dim ware As xml_node = Wares(equipMod.Item("ware"))
        Dim effect = GetEquipmentModEffect(equipMod.Name)


        '
        ' LABEL
        '
        rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
        ' Rows are drawn only when they intersect the visible clip, but dy is advanced regardless,
        ' so off-screen rows still take their place in the layout.
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            trackedItem = uiDRAW_Text(Languages.GetText(vdata(2) & " " & ware("name") & ":"), g, rect, vdata(0), mBackColor, uiF_BOLD, uiSF_LEFT)
            rect.X += trackedItem.TrackRect.Width
            rect.Width -= trackedItem.TrackRect.Width

            ' The ware id is drawn right after the name, shifted by the width the name actually
            ' took, and is registered as a clipboard-copyable tracked item.
            trackedItem = uiDRAW_Text(ware("id"), g, rect, Color.Green, mBackColor, uiF_NORMAL, uiSF_LEFT, False)
            trackedItem.Tag = ware("id")
            trackedItem.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
            mTrackedItems.Add(trackedItem, , , )
        End If
        dy += rect.Height


        ' The description joins the mod text and the effect description with a line break when
        ' both exist; if only one exists it is used alone, and with neither the whole description
        ' group is skipped.
        Dim desc As String = Languages.GetText(vdata(3))
        If effect("description") IsNot Nothing Then
            If desc IsNot Nothing Then desc &= vbNewLine
            desc &= Languages.GetText(effect("description"))
        End If

        If desc IsNot Nothing Then
            '
            ' DESCRIPTION GROUP
            '
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            Dim group_id As String = "description"
            ' Groups are keyed by fixed names; Collapsed is read back from mGroups under the same
            ' key both for the caption and for deciding whether the body is drawn.
            SetGroup(group_id)

            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                ' Element 0 of the returned array is the collapser, tagged with the group so a
                ' click can toggle it, and element 1 is registered only when it carries tooltip
                ' text.
                trackedLinks = uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), , mGroups.Item(group_id).Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor)
                trackedLinks(0).Tag = mGroups.Item(group_id)
                mTrackedItems.Add(trackedLinks(0), , , )

                If trackedLinks(1).Tip.Length Then
                    trackedLinks(1).ToolTip = New ToolTip
                    mTrackedItems.Add(trackedLinks(1), , , )
                End If
            End If
            dy += rect.Height

            '
            ' DESCRIPTION
            '
            If Not mGroups.Item(group_id).Collapsed AndAlso desc IsNot Nothing Then

                ' The body is indented by one cell height, and its height comes from measuring the
                ' wrapped text at that width plus 3 pixels, so long descriptions grow the row
                ' instead of being clipped.
                Dim w As Integer = g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT
                Dim f As SizeF = g.MeasureString(desc, uiF_NORMAL, w, uiSF_LEFT)

                rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, w, Fix(f.Height) + 3)

                If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                    trackedItem = uiDRAW_Text(desc, g, rect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False)
                    trackedItem.Tag = desc
                    trackedItem.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    If trackedItem.Tip.Length Then trackedItem.ToolTip = New ToolTip
                    mTrackedItems.Add(trackedItem)
                End If
                dy += rect.Height

                ' A separator is drawn 1 pixel under the text, and the extra 3 pixels added to dy
                ' keep the next group clear of it.
                g.DrawLine(pen, rect.X, rect.Y + rect.Height + 1, rect.X + rect.Width, rect.Y + rect.Height + 1)
                dy += 3
            End If
        End If

        ' The section order here fixes the vertical order on screen, since each call continues
        ' from the dy left by the previous one.
        Paint_EquipMod_Effect(g, dx, dy, equipMod)
        Paint_EquipMod_BonusEffects(g, dx, dy, equipMod)
        Paint_EquipMod_Research(g, dx, dy, equipMod)
        Paint_EquipMod_Resources(g, dx, dy, equipMod)

        brush.Dispose()
        pen.Dispose()
    End Sub

    ''' <summary>
    ''' Shows the mod's main effect as one row with its min and max values, each formatted and
    ''' coloured by GetEquipmentModEffectParams.
    ''' </summary>
    Private Sub Paint_EquipMod_Effect(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node)

        Dim rect As New Rectangle
        Dim trackedLinks() As uiTRACKED_ITEM = Nothing

        Dim column_left As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
        Dim column_right As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
        Dim cell() As uiGROUP_COLUMN = Nothing

        '
        ' EFFECT GROUP
        '
        rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim group_id = "main_effect"
        SetGroup(group_id)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            trackedLinks = uiDraw_GroupCaption(True, Languages.GetText("{1001,3811}"), cell, mGroups.Item(group_id).Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor)
            SetTrackedItems(trackedLinks, group_id)
        End If
        dy += rect.Height

        '
        ' EFFECT
        '
        dx += uiSIZE_CELL_HEIGHT
        ' The row, including the effect lookup, is only built when the group is expanded and the
        ' row is visible.
        If Not mGroups.Item(group_id).Collapsed Then

            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

                Dim effect = GetEquipmentModEffect(equipMod.Name)
                Dim negative As Boolean = effect.Item("negative")

                Dim min_value As Single = 0
                Dim max_value As Single = 0
                Dim args As Object = Nothing


                ' The min and max attributes are converted with CSng, so a missing or non-numeric
                ' attribute makes the conversion throw.
                min_value = CSng(equipMod.Item("min"))
                args = GetEquipmentModEffectParams(equipMod.Name, min_value)
                column_left.Text = args(0)
                column_left.ForeColor = args(1)

                max_value = CSng(equipMod.Item("max"))
                args = GetEquipmentModEffectParams(equipMod.Name, max_value)
                column_right.Text = args(0)
                column_right.ForeColor = args(1)

                ' For a negative effect the columns are swapped. For example, min 5 and max 10
                ' show as 10 then 5, so the better value stays in the same column as for positive
                ' effects.
                If negative Then
                    cell = {column_right, column_left}
                Else
                    cell = {column_left, column_right}
                End If

                trackedLinks = uiDraw_GroupItem(True, Languages.GetText(effect.Item("name")).Trim, cell, g, rect, uiF_NORMAL, mBackColor, mForeColor, , , , , , , , , , True)
                SetTrackedItems(trackedLinks)
            End If
            dy += rect.Height
        End If
    End Sub

    ''' <summary>
    ''' Lists the additional random effects, one row per child of the bonus node, each row built the
    ''' same way as the main effect row.
    ''' </summary>
    Private Sub Paint_EquipMod_BonusEffects(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node)

        ' The group is omitted entirely, caption included, when there is no bonus node or it has
        ' no children.
        If equipMod.Item("bonus") Is Nothing OrElse equipMod.Item("bonus").Nodes.Count = 0 Then Exit Sub

        Dim rect As New Rectangle
        Dim trackedLinks() As uiTRACKED_ITEM = Nothing

        Dim column_left As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
        Dim column_right As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
        Dim cell() As uiGROUP_COLUMN = Nothing

        '
        ' ADDITIONAL EFFECTS GROUP
        '
        rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim group_id = "ext_effects"
        SetGroup(group_id)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            column_left.Text = ""
            column_right.Text = ""
            cell = {column_left, column_right}

            Dim caption As String
            ' The caption appends the bonus node's max attribute in parentheses after a localised
            ' label.
            caption = Languages.GetText("{1001,3812}") & " (" & Languages.GetText("{1001,19}: ") & equipMod.Item("bonus")("max") & ")"

            trackedLinks = uiDraw_GroupCaption(True, caption, , mGroups.Item(group_id).Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor)
            SetTrackedItems(trackedLinks, group_id)
        End If
        dy += rect.Height


        '
        ' ADDITIONAL EFFECT
        '
        dx += uiSIZE_CELL_HEIGHT
        ' Striping restarts for each striped list. The first row uses mBackColor and the second
        ' uses mEvenBackColor.
        mNextItemIsOdd = True
        If Not mGroups.Item(group_id).Collapsed Then

            ' The same two column objects are reused for every row; only their text, colour and
            ' background change per row, and a fresh cell array is built each time.
            column_left.Format = uiSF_RIGHT
            column_left.Font = uiF_BOLD
            column_left.BackColor = mBackColor
            column_right.Format = uiSF_RIGHT
            column_right.Font = uiF_BOLD
            column_right.BackColor = mBackColor

            For Each bonus As xml_node In CType(equipMod.Item("bonus"), xml_node).Nodes
                rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

                    Dim bk_clr As Color = mBackColor
                    If Not mNextItemIsOdd Then bk_clr = mEvenBackColor

                    Dim effect = GetEquipmentModEffect(bonus.Name)
                    Dim negative As Boolean = effect.Item("negative")

                    Dim min_value As Single = 0
                    Dim max_value As Single = 0
                    Dim args As Object = Nothing


                    min_value = CSng(bonus.Item("min"))
                    args = GetEquipmentModEffectParams(bonus.Name, min_value)
                    column_left.Text = args(0)
                    column_left.ForeColor = args(1)

                    max_value = CSng(bonus.Item("max"))
                    args = GetEquipmentModEffectParams(bonus.Name, max_value)
                    column_right.Text = args(0)
                    column_right.ForeColor = args(1)

                    column_left.BackColor = bk_clr
                    column_right.BackColor = bk_clr

                    If negative Then
                        cell = {column_right, column_left}
                    Else
                        cell = {column_left, column_right}
                    End If


                    trackedLinks = uiDraw_GroupItem(True, Languages.GetText(Languages.GetText(effect.Item("name"))).Trim, cell, g, rect, uiF_NORMAL, bk_clr, mForeColor, , , , , , , , , , True)
                    SetTrackedItems(trackedLinks)

                End If
                ' The cursor and the stripe toggle advance even for rows outside the clip, so
                ' stripe colours stay attached to the same rows while scrolling.
                dy += rect.Height
                mNextItemIsOdd = Not mNextItemIsOdd
            Next

        End If

    End Sub

    ''' <summary>
    ''' Shows the ware that research unlocks for this mod's ware, found through the
    ''' production/research/ware chain of the ware node.
    ''' </summary>
    Private Sub Paint_EquipMod_Research(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node)

        Dim rect As New Rectangle
        Dim trackedLinks() As uiTRACKED_ITEM = Nothing

        Dim ware As xml_node = Nothing
        Dim research_ware As xml_node = Nothing

        ' Any failure while walking the chain skips the section, so mods without research data
        ' draw nothing here.
        Try
            ware = Wares(equipMod.Item("ware"))
            research_ware = Wares(ware.Item("production").Item("research").Item("ware").Item("ware"))
        Catch ex As Exception
            Exit Sub
        End Try

        If research_ware Is Nothing Then Exit Sub


        '
        ' RESEARCH GROUP
        '
        rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim group_id = "research"
        SetGroup(group_id)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            trackedLinks = uiDraw_GroupCaption(True, Languages.GetText("{1001,3846}"), , mGroups.Item(group_id).Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor)
            SetTrackedItems(trackedLinks, group_id)
        End If
        dy += rect.Height

        '
        ' RESEARCHED WARE
        '
        dx += uiSIZE_CELL_HEIGHT
        If Not mGroups.Item(group_id).Collapsed Then
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                trackedLinks = uiDraw_GroupItem(True, Languages.GetText(research_ware("name")).Trim, , g, rect, uiF_NORMAL, mBackColor, mForeColor, , , , , , , , , , True)
                SetTrackedItems(trackedLinks, group_id)
            End If
            dy += rect.Height
        End If
    End Sub

    ''' <summary>
    ''' Lists the primary production resources of the mod's ware, sorted alphabetically by localised
    ''' name, with the amount of each.
    ''' </summary>
    Private Sub Paint_EquipMod_Resources(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node)

        Dim ware As xml_node = Nothing
        Dim resources As New Collection
        ' Sorting uses the localised name as the SortedList key. Two resources with the same name
        ' would make Add throw, and the Catch then drops the whole section.
        Dim sorted_resources As New SortedList(Of String, xml_node)

        Try
            ware = Wares(equipMod.Item("ware"))

            For Each resource_ware As xml_node In CType(ware.Item("production").Item("primary"), xml_node).Nodes
                Dim ware_resource As xml_node = Wares(resource_ware("ware"))
                sorted_resources.Add(Languages.GetText(ware_resource("name")), resource_ware)
            Next

            ' The sorted entries are copied into a plain Collection in key order, and the drawing
            ' loop iterates that copy.
            For Each value As KeyValuePair(Of String, xml_node) In sorted_resources
                resources.Add(value.Value)
            Next

        Catch ex As Exception
            Exit Sub
        End Try

        ' Without any resources no group is drawn and dy is left unchanged.
        If resources IsNot Nothing AndAlso resources.Count Then

            Dim rect As New Rectangle
            Dim trackedLinks() As uiTRACKED_ITEM = Nothing

            Dim column_left As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
            Dim cell() As uiGROUP_COLUMN = Nothing

            '
            ' PRODUCTION GROUP
            '
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            Dim group_id = "resources"
            SetGroup(group_id)

            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

                ' The amount column header is only shown in the caption while the group is
                ' expanded.
                If Not mGroups.Item(group_id).Collapsed Then
                    column_left.Text = Languages.GetText("{1001,1202}")
                    column_left.Format = uiSF_CENTER
                    column_left.BackColor = mGroupBackColor
                    cell = {column_left}
                End If
                trackedLinks = uiDraw_GroupCaption(True, Languages.GetText("{1001,2827}"), cell, mGroups.Item(group_id).Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor)
                SetTrackedItems(trackedLinks, group_id)
            End If
            dy += rect.Height


            '
            ' PRODUCTION
            '
            dx += uiSIZE_CELL_HEIGHT
            mNextItemIsOdd = True
            If Not mGroups.Item(group_id).Collapsed Then

                column_left.Font = uiF_BOLD
                column_left.Format = uiSF_RIGHT
                column_left.BackColor = mBackColor

                For Each resource_ware As xml_node In resources

                    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

                        Dim bk_clr As Color = mBackColor
                        If Not mNextItemIsOdd Then bk_clr = mEvenBackColor

                        ' A resource whose ware is not in Wares is skipped before dy or the stripe
                        ' toggle change, so it takes no space and does not affect striping.
                        If Not Wares.Contains(resource_ware("ware")) Then Continue For
                        Dim ware_resource As xml_node = Wares(resource_ware("ware"))

                        ' For a numeric amount, the format groups digits in threes with spaces and
                        ' Trim removes the spaces left by unused placeholders. For example,
                        ' 1234567 becomes "1 234 567".
                        column_left.Text = Format(resource_ware("amount"), "### ### ### ###").Trim
                        column_left.BackColor = bk_clr
                        cell = {column_left}

                        trackedLinks = uiDraw_GroupItem(True, Languages.GetText(ware_resource("name")).Trim, cell, g, rect, uiF_NORMAL, bk_clr, mForeColor, , , , , , , , , , True)
                        SetTrackedItems(trackedLinks, group_id)
                    End If
                    dy += rect.Height
                    mNextItemIsOdd = Not mNextItemIsOdd
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Registers the interactive parts of a drawn caption or row in mTrackedItems, skipping any
    ''' that would do nothing when hovered or clicked.
    ''' </summary>
    Private Sub SetTrackedItems(trackedItems() As uiTRACKED_ITEM, Optional group_Id As String = Nothing)
        If trackedItems IsNot Nothing AndAlso trackedItems.Length Then
            For Each trackedItem As uiTRACKED_ITEM In trackedItems
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' A collapser is only registered when a group name is given, because it
                        ' needs the group object as its tag in order to toggle.
                        If group_Id Is Nothing OrElse group_Id.Length = 0 Then Continue For
                        trackedItem.Tag = mGroups.Item(group_Id)
                        mTrackedItems.Add(trackedItem, , , )

                    Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' Text and column items are registered only when they carry tooltip text,
                        ' and each gets its own ToolTip. Styles not listed here are never
                        ' registered.
                        If trackedItem.Tip.Length = 0 Then Continue For
                        trackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(trackedItem, , , )

                    Case uiSTYLES_TRACKED_ITEM.ValueBox

                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            mTrackedItems.Add(trackedItem, , , )
                        End If
                End Select
            Next
        End If
    End Sub

End Class
