''' <summary>
''' Draws a station's expansion groups onto the container panel through a double buffer, rebuilding
''' the list of clickable regions (mTrackedItems) on every paint. Drop-list choices are written back
''' into the expansion nodes, and then the whole group list is rebuilt and repainted.
''' </summary>
Public Class page_StationExpanding
    Inherits ui_Page_Template

    ''' <summary>
    ''' The colours fall back to black on white when there is no container. Handlers are attached
    ''' only to the controls that were supplied, so a page built with Nothing arguments never paints
    ''' or reacts.
    ''' </summary>
    Public Sub New(container As Panel, scroll As myVScrollBar, filter As TextBox)
        Me.Container = container
        Me.Scroll = scroll
        Me.Filter = filter

        mForeColor = Color.Black
        mBackColor = Color.White
        If Me.Container IsNot Nothing Then
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor

            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
        End If

        If Me.Scroll IsNot Nothing Then
            ' The scroll range starts empty, so the scroll offset used by the first paint is 0
            ' until UpdateScroll sets a real range after it.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
        End If

        If Me.Filter IsNot Nothing Then
            ' The text is cleared before the TextChanged handler is attached, so building the page
            ' does not raise FilterChanged.
            Me.Filter.Text = ""
            AddHandler Me.Filter.TextChanged, AddressOf FilterChanged
        End If

        mGroupsState = New Collection
        mGroups = New Collection
        ' Created up front so that a paint before any station is set finds empty collections
        ' rather than Nothing.
        mEnabledWares = New Collection

        ' Painting checks this flag before updating the scroll bar from the measured content
        ' height.
        mEventEnabled = True
    End Sub

    ''' <summary>
    ''' Set only through Station, which accepts only nodes whose "class" attribute is "station".
    ''' </summary>
    Private mStation As xml_node = Nothing

    Public Property Station As xml_node
        Get
            Return mStation
        End Get
        Set(value As xml_node)
            ' Any other node is ignored without an error, so the previous station, groups and
            ' drawing stay as they were.
            If value("class") = "station" Then
                mStation = value
                ' Clearing this first means the previous station's expansion node is not handed to
                ' GetStationExpanding for the new station.
                mExpandings = Nothing
                GetExpandingsGroups()
                Me.Painting()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the expansion data that every group reads and that the drop lists edit: the child
    ''' groups workforces, resources and storages, plus the storages.races and storages.race values
    ''' read in DropList_Activate.
    ''' </summary>
    Private mExpandings As xml_node = Nothing

    Public ReadOnly Property Expandings As xml_node
        Get
            Return mExpandings
        End Get
    End Property

    Protected Overrides Sub Painting()
        If Me.Container IsNot Nothing Then
            ' Painting may be requested from another thread, so the call is marshalled back onto
            ' the container's UI thread.
            If Me.Container.InvokeRequired Then
                Me.Container.Invoke(New ui_Page_Template.PaintDelegate(AddressOf Painting))
            Else
                Dim swy As Long = 0
                If Me.Scroll IsNot Nothing Then
                    swy = Me.Scroll.Value
                End If
                ' dy starts above the padding by the scroll offset and goes down as each group
                ' draws. For example, a top padding of 4 and a scroll value of 120 give dy = -116,
                ' so early rows fall above the view and are skipped by the intersection tests but
                ' still counted.
                Dim dy As Integer = Me.Container.Padding.Top - swy
                Dim dx As Integer = Me.Container.Padding.Left

                ' Regions are rebuilt from scratch on every paint, so hit-testing always matches
                ' what is currently drawn.
                InitTrackedItems()

                Dim graphicsManager As BufferedGraphicsContext = BufferedGraphicsManager.Current
                Dim buffer As BufferedGraphics
                Dim containerGraphics As Graphics = Nothing

                Try
                    containerGraphics = Me.Container.CreateGraphics()
                    buffer = graphicsManager.Allocate(containerGraphics, Me.Container.DisplayRectangle)
                Catch ex As Exception
                    If containerGraphics IsNot Nothing Then containerGraphics.Dispose()
                    ' If the buffer cannot be allocated, this paint is abandoned and the scroll
                    ' bar is not updated.
                    Exit Sub
                End Try

                Dim g As Graphics = buffer.Graphics

                g.Clear(mBackColor)

                If mGroups IsNot Nothing Then
                    ' Groups draw in the order GetExpandingsGroups added them (workforces,
                    ' resources, storages). Each Paint_ method moves dy down ByRef by the height
                    ' it used.
                    For Each group As uiGROUP In mGroups
                        If group.Id = "workforces" Then Paint_Workforces(g, dx, dy, group)
                        If group.Id = "resources" Then Paint_Wares(g, dx, dy, group)
                        If group.Id = "storages" Then Paint_Storages(g, dx, dy, group)
                    Next
                End If

                buffer.Render(containerGraphics)
                g.Dispose()
                buffer.Dispose()
                containerGraphics.Dispose()

                If mEventEnabled = False Then Exit Sub
                ' After the loop, dy minus the starting offset is the total content height, which
                ' is what lets UpdateScroll size the scroll range.
                UpdateScroll(swy, dy)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the workforce caption with its checkbox, collapser and method drop list, then, if
    ''' expanded, the resources of the selected method. With no "method" attribute it returns before
    ''' advancing dy, so the group takes no height at all.
    ''' </summary>
    Private Sub Paint_Workforces(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
        Dim groupRect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim node As xml_node = group.Tag
        If node("method") Is Nothing Then Exit Sub

        ' A disabled group is forced closed, and its collapser is not tracked below, so it cannot
        ' be reopened until the checkbox enables it again.
        If Not node("enabled") Then group.Collapsed = True

        ' A caption outside the visible clip is neither drawn nor tracked, but dy is still
        ' advanced below so the rows after it keep their scroll positions.
        If RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty = False Then
            Dim column As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 1.5)
            Dim columns() As uiGROUP_COLUMN = {column}

            ' The width of 1 passed above is only a placeholder for the intersection test; the
            ' caption actually spans the visible width less a 5-pixel margin.
            groupRect.Width = g.VisibleClipBounds.Width - dx - 5

            Dim txt As String = Languages.GetText(node("name"))
            Dim items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, txt, columns, group.Collapsed, g, groupRect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, True, node("enabled"))

            For Each item As uiTRACKED_ITEM In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        If node("enabled") Then
                            item.Tag = group
                            mTrackedItems.Add(item)
                        End If

                    Case uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If

                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        ' Every checkbox on this page carries the same triple: the node whose
                        ' "enabled" value it toggles, the action "Update", and False.
                        item.Tag = {node, "Update", False}
                        item.BackColor = mGroupBackColor
                        item.Tip = "enabled"
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' The method id is also the key of a child under the workforces node, and
                        ' that child's localized name is the text shown in the drop list.
                        Dim method As String = Languages.GetText(node.Nodes(node("method"))("name"))
                        Dim trackedItem As uiTRACKED_ITEM = uiDRAW_DropList(method, g, item.DrawRect, mForeColor, mBackColor, False, node("enabled"), Nothing)
                        If node("enabled") Then
                            If trackedItem.Tip.Length Then
                                trackedItem.ToolTip = New ToolTip
                            End If
                            ' DropList_Activate picks its list from tag(1), so this group id
                            ' decides which entries the list offers.
                            trackedItem.Tag = {method, group.Id, node("method")}
                            mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next
        End If
        dy += uiSIZE_GROUP_HEIGHT

        If group.Collapsed = False Then
            ' Only the selected method's children are listed, sorted by name and indented by one
            ' cell height.
            Dim nodes As Collection = node.Nodes(node("method")).Nodes
            SortBalance(nodes, uiSortMethods.Name)
            Paint_Resources(g, dx + uiSIZE_CELL_HEIGHT, dy, nodes, node("method"))
        End If
    End Sub

    ''' <summary>
    ''' Draws one row per resource and returns dy below the last row. It also writes a production
    ''' method into any resource that has none, so DropList_Activate later finds a current method to
    ''' preselect.
    ''' </summary>
    Private Sub Paint_Resources(g As Graphics, dx As Integer, ByRef dy As Integer, resources As Collection, methodId As String, Optional withInfo As Boolean = False)
        If resources IsNot Nothing Then
            For Each resource As xml_node In resources
                ' Entries with a "ref" get no row and take no height.
                If resource("ref") IsNot Nothing Then Continue For

                Dim resourceRect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' Off-screen rows only advance dy, which keeps the layout stable while scrolling
                ' without drawing or tracking them.
                If RectangleF.Intersect(g.VisibleClipBounds, resourceRect).IsEmpty = True Then
                    dy += uiSIZE_GROUP_HEIGHT
                    Continue For
                End If

                Dim column As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_LEFT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 1.5)
                Dim ware As xml_node = Wares.Nodes(resource("id"))

                Dim method As Boolean = False
                ' A ware's production is either a single node, which is shown as plain text with
                ' no choice, or a Collection of alternatives, which gets a drop list. Anything
                ' else skips the row but still advances dy.
                Dim node As Object = ware("production")
                If TypeOf (node) Is xml_node Then
                    column.Text = Languages.GetText(node("name"))
                    If resource("method") Is Nothing Then resource("method") = node("method")
                ElseIf TypeOf (node) Is Collection Then
                    method = True
                    ' A method already stored on the resource takes precedence over the one passed
                    ' in. If no alternative matches, the column text stays empty and no method is
                    ' stored.
                    Dim resourceMethod As String = methodId
                    If resource("method") IsNot Nothing Then resourceMethod = resource("method")
                    For Each m As xml_node In node
                        If m("method") = resourceMethod Then
                            column.Text = Languages.GetText(m("name"))
                            If resource("method") Is Nothing Then resource("method") = m("method")
                        End If
                    Next
                Else
                    dy += uiSIZE_GROUP_HEIGHT
                    Continue For
                End If
                column.Tag = "method"
                Dim columns() As uiGROUP_COLUMN = {column}
                ' Without withInfo the method column is dropped, so workforce rows show only a
                ' name and a checkbox.
                If withInfo = False Then columns = Nothing

                Dim name As String = Languages.GetText(resource("name"))
                Dim itemColor As Color = ui_WareTransportColor(ware("transport"))

                ' Disabled rows are greyed out in both the name and the method column.
                If resource("enabled") = False Then
                    itemColor = Color.Gray
                    column.ForeColor = Color.Gray
                Else
                    column.ForeColor = mForeColor
                End If

                Dim trackGroup As Boolean = True
                If withInfo = True Then
                    If resource("ref") IsNot Nothing Then
                        trackGroup = False
                    End If
                End If

                Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, name, columns, g, resourceRect, uiF_NORMAL, mBackColor, itemColor, False, trackGroup, resource("enabled"), False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item As uiTRACKED_ITEM In items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.Text
                            If item.Tip.Length Then
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                            item.Tag = {resource, "Update", False}
                            item.BackColor = mBackColor
                            item.Tip = "enabled"
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            ' The drop list is drawn only for wares that offer alternatives and
                            ' only over the column tagged "method" above.
                            If method = True And item.Tag.tag = "method" Then
                                Dim meth As String = column.Text
                                Dim trackedItem As uiTRACKED_ITEM = uiDRAW_DropList(meth, g, item.DrawRect, mForeColor, mBackColor, False, resource("enabled"), Nothing)
                                If resource("enabled") Then
                                    If trackedItem.Tip.Length Then
                                        trackedItem.ToolTip = New ToolTip
                                    End If
                                    ' The "resources" id makes DropList_Activate list this
                                    ' resource's production alternatives, and tag(2) is the
                                    ' resource node whose method will be changed.
                                    trackedItem.Tag = {meth, "resources", resource}
                                    mTrackedItems.Add(trackedItem)
                                End If
                            End If
                    End Select
                Next

                dy += uiSIZE_GROUP_HEIGHT
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws the resources caption with a checkbox and a column header, then every child resource
    ''' with its method column. The children are copied into a Collection keyed by id so they can be
    ''' sorted, which means two children with the same id make Add throw.
    ''' </summary>
    Private Sub Paint_Wares(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
        Dim groupRect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim node As xml_node = group.Tag

        If node("enabled") = False Then group.Collapsed = True

        If RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty = False Then
            Dim column As New uiGROUP_COLUMN(Languages.GetText("{1001,2408}"), uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 1.5)
            Dim columns() As uiGROUP_COLUMN = {column}

            groupRect.Width = g.VisibleClipBounds.Width - dx - 5

            Dim txt As String = Languages.GetText(node("name"))
            Dim items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, txt, columns, group.Collapsed, g, groupRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, True, node("enabled"))

            For Each item As uiTRACKED_ITEM In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        If node("enabled") Then
                            item.Tag = group
                            mTrackedItems.Add(item)
                        End If

                    Case uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If

                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        item.Tag = {node, "Update", False}
                        item.BackColor = mGroupBackColor
                        item.Tip = "enabled"
                        mTrackedItems.Add(item)
                End Select
            Next
        End If
        dy += uiSIZE_GROUP_HEIGHT

        If group.Collapsed = False Then
            ' Resources that store no method yet and have several alternatives resolve to the
            ' alternative whose method is "default".
            Dim method As String = "default"
            Dim nodes As New Collection
            For Each item As xml_node In node.Nodes
                nodes.Add(item, item("id"))
            Next
            SortBalance(nodes, uiSortMethods.Name)
            Paint_Resources(g, dx + uiSIZE_CELL_HEIGHT, dy, nodes, method, True)
        End If
    End Sub

    ''' <summary>
    ''' Draws the storages caption with a drop list of the current race, then the storage rows. Each
    ''' row has only a name and a checkbox.
    ''' </summary>
    Private Sub Paint_Storages(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
        Dim groupRect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim node As xml_node = group.Tag

        If node("enabled") = False Then group.Collapsed = True

        If RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty = False Then
            Dim column As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 1.5)
            Dim columns() As uiGROUP_COLUMN = {column}

            groupRect.Width = g.VisibleClipBounds.Width - dx - 5

            Dim txt As String = Languages.GetText(node("name"))
            Dim items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, txt, columns, group.Collapsed, g, groupRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, True, node("enabled"))

            For Each item As uiTRACKED_ITEM In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        If node("enabled") Then
                            item.Tag = group
                            mTrackedItems.Add(item)
                        End If

                    Case uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If

                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        item.Tag = {node, "Update", False}
                        item.BackColor = mGroupBackColor
                        item.Tip = "enabled"
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' The node's "race" id is looked up in Races for the display name, and the
                        ' id itself travels in the tag.
                        Dim race As String = Languages.GetText(Races(node("race"))("name"))
                        Dim trackedItem As uiTRACKED_ITEM = uiDRAW_DropList(race, g, item.DrawRect, mForeColor, mBackColor, False, node("enabled"), Nothing)
                        If node("enabled") Then
                            If trackedItem.Tip.Length Then
                                trackedItem.ToolTip = New ToolTip
                            End If
                            trackedItem.Tag = {race, group.Id, node("race")}
                            mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next
        End If
        dy += uiSIZE_GROUP_HEIGHT

        If group.Collapsed = False Then
            Dim nodes As New Collection
            For Each item As xml_node In node.Nodes
                nodes.Add(item, item("id"))
            Next
            SortBalance(nodes, uiSortMethods.Name)
            Paint_StoragesItems(g, dx + uiSIZE_CELL_HEIGHT, dy, nodes)
        End If
    End Sub

    ''' <summary>
    ''' Unlike Paint_Resources, this never skips an entry, so every storage always uses one row of
    ''' height whether drawn or not.
    ''' </summary>
    Private Sub Paint_StoragesItems(g As Graphics, dx As Integer, ByRef dy As Integer, storages As Collection)
        If storages IsNot Nothing Then
            For Each storage As xml_node In storages
                Dim resourceRect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                If RectangleF.Intersect(g.VisibleClipBounds, resourceRect).IsEmpty = False Then
                    Dim name As String = Languages.GetText(storage("name"))

                    ' The storage id is passed to the transport colour lookup.
                    Dim itemColor As Color = ui_WareTransportColor(storage("id"))
                    If Not storage("enabled") Then
                        itemColor = Color.Gray
                    End If

                    Dim trackgroup As Boolean = True
                    Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, name, Nothing, g, resourceRect, uiF_NORMAL, mBackColor, itemColor, False, trackgroup, storage("enabled"), False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each item As uiTRACKED_ITEM In items
                        Select Case item.Style
                            Case uiSTYLES_TRACKED_ITEM.CheckBox
                                item.Tag = {storage, "Update", False}
                                item.BackColor = mBackColor
                                item.Tip = "enabled"
                                mTrackedItems.Add(item)

                            Case uiSTYLES_TRACKED_ITEM.Text
                                If item.Tip.Length Then
                                    item.ToolTip = New ToolTip
                                    mTrackedItems.Add(item)
                                End If
                        End Select
                    Next
                End If
                dy += uiSIZE_GROUP_HEIGHT
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds mGroups from scratch on every call. New uiGROUP objects start expanded, so any
    ''' collapse made by the user is lost on each rebuild. Workforces is added whenever present,
    ''' while resources and storages are added only if they have children; with no station the page
    ''' is blank.
    ''' </summary>
    Private Sub GetExpandingsGroups()
        mGroups = New Collection
        If mStation IsNot Nothing Then
            GetStationExpanding(mStation, mExpandings)
            If mExpandings IsNot Nothing Then
                Dim group As uiGROUP

                If mExpandings("workforces") IsNot Nothing Then
                    group = New uiGROUP("workforces", False, mExpandings("workforces"))
                    mGroups.Add(group, "workforces")
                End If

                If mExpandings("resources") IsNot Nothing Then
                    If mExpandings("resources").Nodes.Count > 0 Then
                        group = New uiGROUP("resources", False, mExpandings("resources"))
                        mGroups.Add(group, "resources")
                    End If
                End If

                If mExpandings("storages") IsNot Nothing Then
                    If mExpandings("storages").Nodes.Count > 0 Then
                        group = New uiGROUP("storages", False, mExpandings("storages"))
                        mGroups.Add(group, "storages")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called after every edit that comes from a drop list, so the groups reflect the changed
    ''' method or race.
    ''' </summary>
    Public Sub Update()
        GetExpandingsGroups()
        Painting()
    End Sub

    ''' <summary>
    ''' Builds the entries for the list named by tag(1). index marks the current choice to preselect
    ''' (0 when nothing matches), and tagged is the node that SelectChanged receives back.
    ''' </summary>
    Protected Overrides Sub DropList_Activate(trackedItem As uiTRACKED_ITEM, tag() As Object)
        Dim list As New Collection
        Dim index As Integer = 0
        Dim tagged As Object = tag(1)
        Select Case tag(1)
            Case "workforces"
                Dim tNode As xml_node = mExpandings(tag(1))
                ' The entries are 1-based to match Collection indexing, so a selection maps
                ' straight back to tNode.Nodes(selectedIndex). With three methods where the second
                ' is current, index is 2.
                For i As Integer = 1 To tNode.Nodes.Count
                    Dim node As xml_node = tNode.Nodes(i)

                    Dim item As New Form_DropList.DropListItem
                    item.Name = Languages.GetText(node("name"))
                    item.Index = i

                    item.ForeColor = mForeColor
                    list.Add(item, CStr(i))

                    If node("id") = tNode("method") Then
                        index = i
                    End If
                Next
                tagged = tNode

            Case "resources"
                Dim tNode As xml_node = tag(2)
                ' This case is reached only from rows that drew a drop list, which happens only
                ' when production is a Collection.
                Dim production As Collection = Wares(tNode("id"))("production")
                For i As Integer = 1 To production.Count
                    Dim node As xml_node = production(i)

                    Dim item As New Form_DropList.DropListItem
                    item.Name = Languages.GetText(node("name"))
                    item.Index = i

                    item.ForeColor = mForeColor
                    list.Add(item, CStr(i))

                    If node("id") = tNode("method") Then
                        index = i
                    End If
                Next
                tagged = tNode

            Case "storages"
                ' The race ids come from a space-separated value, so "a b c" gives the ids a, b
                ' and c at positions 0, 1 and 2.
                Dim raceIds() As String = mExpandings("storages.races").Split(" ")
                Dim nRace As String = mExpandings("storages.race")
                For i As Integer = 0 To raceIds.Length - 1
                    Dim race As String = raceIds(i)
                    Dim nName As String = Nothing
                    ' Races missing from Races are left out, but i keeps counting, so each entry's
                    ' index stays equal to its position in raceIds, which is how SelectChanged
                    ' maps it back.
                    If Races.Contains(race) Then
                        nName = Races(race)("name")

                        Dim item As New Form_DropList.DropListItem
                        item.Name = Languages.GetText(nName)
                        item.Index = i

                        item.ForeColor = mForeColor
                        list.Add(item, CStr(i))

                        If nRace = race Then
                            index = i
                        End If
                    End If
                Next
                tagged = mExpandings("storages")

            Case Else
                Exit Sub
        End Select

        If list Is Nothing Then Exit Sub

        mDropList = New Form_DropList
        mDropList.SetList(list, index, tagged, Nothing, Nothing)

        Dim r As Rectangle
        ' The screen position of the clicked item places the list just under it, overlapping by
        ' one pixel. The cursor is moved down by one row so that it lands on the opened list.
        r = Me.Container.RectangleToScreen(trackedItem.TrackRect)
        Windows.Forms.Cursor.Position = New Point(Windows.Forms.Cursor.Position.X, Windows.Forms.Cursor.Position.Y + trackedItem.TrackRect.Height)
        mDropList.ShowDropList(trackedItem.DrawRect.Width, r.X, r.Y + trackedItem.TrackRect.Height - 1)
    End Sub

    ''' <summary>
    ''' Applies a selection according to the name of the tagged node. It writes a method id or a
    ''' race id back into the expansion data, then calls Update so the groups are rebuilt and
    ''' repainted.
    ''' </summary>
    Private Sub SelectChanged(tag As Object, selectedIndex As Integer) Handles mDropList.SelectedIndexChanged
        If tag Is Nothing Then Exit Sub

        Select Case tag.Name
            Case "workforces"
                Dim tNode As xml_node = tag
                ' selectedIndex is the 1-based index given to the entries, so it addresses the
                ' chosen child directly.
                tNode("method") = tNode.Nodes(selectedIndex)("id")

            Case "ware"
                Dim mainNode As xml_node = tag
                ' The index addresses the ware's production Collection in the same order the list
                ' was built.
                Dim pNode As xml_node = Wares(mainNode("id"))("production")(selectedIndex)
                mainNode("method") = pNode("method")

            Case "storages"
                Dim group As xml_node = mExpandings("storages")
                Dim raceIds() As String = group("races").Split(" ")
                ' This is positional: index i picks raceIds(i), and an index out of range leaves
                ' the race unchanged.
                For i As Integer = 0 To raceIds.Length - 1
                    If selectedIndex = i Then
                        group("race") = raceIds(i)
                        Exit For
                    End If
                Next

        End Select

        Update()
    End Sub

    ''' <summary>
    ''' Drops the reference to the closed list and repaints, so the drop-list region is drawn again
    ''' in its closed state.
    ''' </summary>
    Private Sub DropListClosed() Handles mDropList.ListClosed
        mDropList = Nothing
        Painting()
    End Sub

End Class
