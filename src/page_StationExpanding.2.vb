''' <summary>
''' Draws a scrollable, double-buffered page with the expansion settings of one station node: a
''' workforce group, a resource group and a storage group. It also turns clicks on that page into
''' edits of the node's data. Setting Station builds the group list from the station's expansion
''' node. Painting then walks the groups in insertion order; each painter draws a caption and, when
''' expanded, indented rows, and moves the shared vertical offset down as it goes. Every painter
''' registers hit regions (collapsers, checkboxes, tooltip texts, drop lists) in mTrackedItems for
''' the inherited mouse handling. Drop list clicks come back through DropList_Activate,
''' SelectChanged writes the chosen method or race into the node, and Update rebuilds and repaints.
''' </summary>
Public Class page_StationExpanding
    Inherits ui_Page_Template

    ''' <summary>
    ''' Handlers are hooked only for the controls that are supplied, so any of the three may be
    ''' Nothing. Colors fall back to black on white when there is no container. The scroll bar
    ''' starts at a zero range and the filter is emptied, since nothing has been painted yet.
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
            AddHandler Me.Container.Paint, AddressOf Me.Paint
            AddHandler Me.Container.MouseMove, AddressOf Me.MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf Me.MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf Me.MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf Me.MouseClick
        End If
        If Me.Scroll IsNot Nothing Then
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            ' A committed value change and a drag in progress both route to the same Scrolling
            ' handler.
            AddHandler Me.Scroll.ValueChanged, AddressOf Me.Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Me.Scrolling
        End If
        If Me.Filter IsNot Nothing Then
            Me.Filter.Text = ""
            AddHandler Me.Filter.TextChanged, AddressOf Me.FilterChanged
        End If
        mGroupsState = New Collection
        mGroups = New Collection
        mEnabledWares = New Collection
        ' While this flag is False, Painting still draws but leaves the scroll bar range alone.
        mEventEnabled = True
    End Sub


    ''' <summary>
    ''' The station node currently shown. Only a node whose "class" attribute is "station" is ever
    ''' stored here.
    ''' </summary>
    Private mStation As xml_node = Nothing

    Public Property Station As xml_node
        Get
            Station = mStation
        End Get
        Set(value As xml_node)
            ' Any other node is ignored outright, so the old station, its groups and the painted
            ' view stay as they were. A valid node drops the cached expansion node, so
            ' GetExpandingsGroups rebuilds it from the new station before the repaint.
            If value("class") = "station" Then mStation = value Else Exit Property
            mExpandings = Nothing
            GetExpandingsGroups()
            Painting()
        End Set
    End Property

    ''' <summary>
    ''' The expansion node of the current station. Its children "workforces", "resources" and
    ''' "storages" become the groups, and DropList_Activate and SelectChanged read and edit it
    ''' directly.
    ''' </summary>
    Private mExpandings As xml_node = Nothing


    Public ReadOnly Property Expandings As xml_node
        Get
            Expandings = mExpandings
        End Get
    End Property


    ''' <summary>
    ''' Redraws the whole page from mGroups. It is called here from the Station setter, Update and
    ''' DropListClosed.
    ''' </summary>
    Protected Overrides Sub Painting()
        If Container Is Nothing Then Exit Sub
        ' A call from another thread is re-sent to the container's UI thread and this call ends
        ' there, because drawing on the control must happen on its own thread.
        If Container.InvokeRequired Then
            Container.Invoke(New PaintDelegate(AddressOf Painting))
            Exit Sub
        End If
        Dim oldScrollState As Long = 0
        If Scroll IsNot Nothing Then oldScrollState = Scroll.Value
        ' dy is the y position of the next row in control coordinates: top padding minus the
        ' scroll value. With padding 4 and the scroll bar at 100, the first caption lands at -96,
        ' outside the clip. Each painter takes dy ByRef and moves it down for every row it lays
        ' out, whether visible or not.
        Dim dy As Integer = Container.Padding.Top - oldScrollState
        Dim dx As Integer = Container.Padding.Left
        ' Hit regions are rebuilt on every paint by the painters below, so the tracked item list
        ' is reset before any of them runs.
        Me.InitTrackedItems()
        Dim bufferContext As BufferedGraphicsContext = BufferedGraphicsManager.Current
        Dim bufferLayer As BufferedGraphics
        Dim g As Graphics
        Dim containerGraphics As Graphics = Nothing
        ' Drawing goes to an off-screen buffer the size of the container's display area and is
        ' copied in one Render call, which avoids flicker. If the graphics or the buffer can't be
        ' made, this paint is dropped without touching the screen.
        Try
            containerGraphics = Container.CreateGraphics
            bufferLayer = bufferContext.Allocate(containerGraphics, Container.DisplayRectangle)
            g = bufferLayer.Graphics
        Catch e As Exception
            If containerGraphics IsNot Nothing Then containerGraphics.Dispose()
            Exit Sub
        End Try
        g.Clear(mBackColor)
        ' Groups paint in the order GetExpandingsGroups added them: workforces, then resources,
        ' then storages. A group with any other id would take no space.
        If mGroups IsNot Nothing Then
            For Each uiGroup As uiGROUP In mGroups
                If uiGroup.Id = "workforces" Then Call Paint_Workforces(g, dx, dy, uiGroup)
                If uiGroup.Id = "resources" Then Call Paint_Wares(g, dx, dy, uiGroup)
                If uiGroup.Id = "storages" Then Call Paint_Storages(g, dx, dy, uiGroup)
            Next
        End If
        bufferLayer.Render(containerGraphics)
        g.Dispose()
        bufferLayer.Dispose()
        containerGraphics.Dispose()
        ' UpdateScroll gets the final dy, which is where the content ends relative to the scrolled
        ' top. It also gets the scroll value the paint started from.
        If mEventEnabled = False Then Exit Sub
        UpdateScroll(oldScrollState, dy)
    End Sub


    ''' <summary>
    ''' Workforce group: a caption with a drop list of the station's methods, then the resources of
    ''' the selected method.
    ''' </summary>
    Private Sub Paint_Workforces(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
        ' The width of 1 serves only the visibility test, since only the caption's row band
        ' matters there. The real width is set to the panel width just before drawing.
        Dim uiGroupRect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim xStation As xml_node = group.Tag
        ' Without a "method" attribute the group returns before dy moves, so it takes no vertical
        ' space at all.
        If xStation("method") Is Nothing Then
            Exit Sub
        End If
        ' A disabled group is forced collapsed, and its collapser is not registered below, so it
        ' can't be expanded while disabled.
        If xStation("enabled") = False Then
            group.Collapsed = True
        End If
        If RectangleF.Intersect(g.VisibleClipBounds, uiGroupRect).IsEmpty = False Then
            Dim uiColumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 1.5, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim uiColumns() As uiGROUP_COLUMN = {uiColumn}
            uiGroupRect.Width = g.VisibleClipBounds.Width - dx - 5
            Dim groupName As String = Languages.GetText(xStation("name"))
            Dim uiTrackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, groupName, uiColumns, group.Collapsed, g, uiGroupRect,
            uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, True, xStation("enabled"), uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each uiTrackedItem As uiTRACKED_ITEM In uiTrackedItems
                Select Case uiTrackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        If xStation("enabled") = False Then Continue For
                        uiTrackedItem.Tag = group
                        mTrackedItems.Add(uiTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If uiTrackedItem.Tip.Length = 0 Then Continue For
                        uiTrackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(uiTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        ' The tag pairs the node with "Update" and the tip is set to "enabled".
                        ' Every checkbox on this page uses this same shape.
                        uiTrackedItem.Tag = {xStation, "Update", False}
                        uiTrackedItem.BackColor = mGroupBackColor
                        uiTrackedItem.Tip = "enabled"
                        mTrackedItems.Add(uiTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' The column slot is replaced by a drop list showing the name of the child
                        ' node keyed by the current method id.
                        Dim name As String = Languages.GetText(xStation.Nodes(xStation("method"))("name"))
                        Dim uiDropList As uiTRACKED_ITEM = uiDRAW_DropList(name, g, uiTrackedItem.DrawRect, mForeColor, mBackColor, False, xStation("enabled"))
                        If xStation("enabled") Then
                            If uiDropList.Tip.Length <> 0 Then uiDropList.ToolTip = New ToolTip
                            ' The tag layout is {shown text, group id, current value}.
                            ' DropList_Activate switches on element 1, so the group id here routes
                            ' to its "workforces" branch.
                            Dim tag() As Object = {name, group.Id, xStation("method")}
                            uiDropList.Tag = tag
                            mTrackedItems.Add(uiDropList)
                        End If
                End Select
            Next
        End If
        ' dy moves past the caption whether or not it was drawn, which keeps later rows in place
        ' while scrolling.
        dy += uiSIZE_GROUP_HEIGHT
        If group.Collapsed = False Then
            ' The rows are the child nodes of the selected method, sorted by name in place. The
            ' method id is passed on as the fallback for resources that have no method of their
            ' own.
            Dim resources As Collection = xStation.Nodes(xStation("method")).Nodes
            SortBalance(resources, uiSortMethods.Name)
            Call Paint_Resources(g, dx + uiSIZE_CELL_HEIGHT, dy, resources, xStation("method"))
        End If
    End Sub


    ''' <summary>
    ''' Draws one indented row per resource: an optional method column (withInfo), a
    ''' transport-colored name, an enabled checkbox and, for wares with several production methods,
    ''' a drop list.
    ''' </summary>
    Private Sub Paint_Resources(g As Graphics, dx As Integer, ByRef dy As Integer, resources As Collection, methodId As String, Optional withInfo As Boolean = False)
        If resources Is Nothing Then Exit Sub
        For Each resource As xml_node In resources
            ' Resources that carry a "ref" attribute are skipped and take no row.
            If resource("ref") IsNot Nothing Then Continue For
            ' Wares whose production is neither a node nor a collection take no row at all,
            ' whether on screen or not.
            Dim production As Object = Wares(resource("id"))("production")
            If TypeOf production IsNot xml_node AndAlso TypeOf production IsNot Collection Then Continue For
            ' For example, with dx 20 and a 600-wide clip, the row is 600 - 20 - 5 = 575 wide.
            Dim uiGroupRect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If RectangleF.Intersect(g.VisibleClipBounds, uiGroupRect).IsEmpty = False Then
                Dim uiColumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_LEFT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 1.5, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                Dim xWare As xml_node = Wares(resource("id"))
                Dim subgroup As Boolean = False
                Dim methodSelection As Object = xWare("production")
                ' A single production node fixes the method: its name fills the column, and if the
                ' resource has no method yet, this one is written into the resource node. Painting
                ' changes the data here, but only for rows inside the clip.
                If TypeOf methodSelection Is xml_node Then
                    uiColumn.Text = Languages.GetText(methodSelection("name"))
                    If resource("method") Is Nothing Then
                        resource("method") = methodSelection("method")
                    End If
                ElseIf TypeOf methodSelection Is Collection Then
                    ' With several methods, the resource's own method wins over methodId. For
                    ' example, with methodId "default" and no own method, the entry whose "method"
                    ' is "default" is shown.
                    subgroup = True
                    Dim resourceMethod As String = methodId
                    If resource("method") IsNot Nothing Then resourceMethod = resource("method")
                    For Each xMethod As xml_node In methodSelection
                        If xMethod("method") = resourceMethod Then
                            uiColumn.Text = Languages.GetText(xMethod("name"))
                            ' On first paint the matching method is also stored in the node. If no
                            ' method matches, the column text stays empty and "method"
                            ' stays unset.
                            If resource("method") Is Nothing Then
                                resource("method") = xMethod("method")
                            End If
                        End If
                    Next
                End If
                ' The "method" tag marks this column, so the tracked item built from it can be
                ' recognised below through its tag.
                uiColumn.Tag = "method"
                Dim uiColumns() As uiGROUP_COLUMN = {uiColumn}
                ' Without withInfo no column is drawn, so no GroupColumn item comes back and no
                ' drop list appears. The workforce group calls this method that way.
                If withInfo = False Then uiColumns = Nothing
                Dim name As String = Languages.GetText(resource("name"))
                Dim nameColor As Color = ui_WareTransportColor(xWare("transport"))
                ' Disabled rows draw both the name and the method in gray. Enabled names take the
                ' ware's transport color.
                If resource("enabled") = False Then
                    nameColor = Color.Gray
                    uiColumn.ForeColor = Color.Gray
                Else
                    uiColumn.ForeColor = mForeColor
                End If
                Dim showCheckbox As Boolean = True
                If withInfo And resource("ref") IsNot Nothing Then showCheckbox = False
                Dim uiTrackedItems() As uiTRACKED_ITEM = uiDraw_GroupItem(True, name, uiColumns, g, uiGroupRect, uiF_NORMAL, mBackColor, nameColor,
                                                                      False, showCheckbox, resource("enabled"), False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                For Each uiTrackedItem As uiTRACKED_ITEM In uiTrackedItems
                    Select Case uiTrackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.Text
                            If uiTrackedItem.Tip.Length = 0 Then Continue For
                            uiTrackedItem.ToolTip = New ToolTip
                            mTrackedItems.Add(uiTrackedItem)
                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                            uiTrackedItem.Tag = {resource, "Update", False}
                            uiTrackedItem.BackColor = mBackColor
                            uiTrackedItem.Tip = "enabled"
                            mTrackedItems.Add(uiTrackedItem)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            ' Only multi-method wares get a drop list, and only while enabled. The
                            ' group id "resources" in its tag routes DropList_Activate, and
                            ' element 2 is the resource node itself.
                            If subgroup And uiTrackedItem.Tag.tag = "method" Then
                                Dim methodName As String = uiColumn.Text
                                Dim uiDropList As uiTRACKED_ITEM = uiDRAW_DropList(methodName, g, uiTrackedItem.DrawRect, mForeColor, mBackColor, False, resource("enabled"))
                                If resource("enabled") Then
                                    If uiDropList.Tip.Length <> 0 Then uiDropList.ToolTip = New ToolTip
                                    Dim tag() As Object = {methodName, "resources", resource}
                                    uiDropList.Tag = tag
                                    mTrackedItems.Add(uiDropList)
                                End If
                            End If
                    End Select
                Next
            End If
            ' Advanced for every row not skipped above, whether visible or not, so the scroll
            ' range counts off-screen rows too.
            dy += uiSIZE_GROUP_HEIGHT
        Next
    End Sub


    ''' <summary>
    ''' Resource group: a caption with a fixed column heading, then every child of the group node as
    ''' a row with the method column shown.
    ''' </summary>
    Private Sub Paint_Wares(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
        Dim uiGroupRect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        ' The group node's "enabled" value drives both the forced collapse and whether the
        ' collapser is registered.
        Dim enabled As Boolean = CType(group.Tag, xml_node)("enabled")
        If enabled = False Then
            group.Collapsed = True
        End If
        If RectangleF.Intersect(g.VisibleClipBounds, uiGroupRect).IsEmpty = False Then
            Dim uiColumn As New uiGROUP_COLUMN(Languages.GetText("{1001,2408}"), uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 1.5, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim uiColumns() As uiGROUP_COLUMN = {uiColumn}
            uiGroupRect.Width = g.VisibleClipBounds.Width - dx - 5
            Dim groupName As String = Languages.GetText(CType(group.Tag, xml_node)("name"))
            ' Only collapser, tooltip text and checkbox items are kept here. The caption column is
            ' a plain heading and gets no drop list.
            Dim uiTrackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, groupName, uiColumns, group.Collapsed, g, uiGroupRect,
            uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, True, enabled, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each uiTrackedItem As uiTRACKED_ITEM In uiTrackedItems
                Select Case uiTrackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        If enabled = False Then Continue For
                        uiTrackedItem.Tag = group
                        mTrackedItems.Add(uiTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If uiTrackedItem.Tip.Length = 0 Then Continue For
                        uiTrackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(uiTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        uiTrackedItem.Tag = {CType(group.Tag, xml_node), "Update", False}
                        uiTrackedItem.BackColor = mGroupBackColor
                        uiTrackedItem.Tip = "enabled"
                        mTrackedItems.Add(uiTrackedItem)
                End Select
            Next
        End If
        dy += uiSIZE_GROUP_HEIGHT
        If group.Collapsed = False Then
            ' "default" is the fallback method for multi-method wares whose node has no "method"
            ' yet.
            Dim methodId As String = "default"
            Dim resources As New Collection
            ' Rows are copied into a new collection keyed by id, so sorting leaves the node's own
            ' children untouched. Two children with the same id make Collection.Add throw.
            For Each resource As xml_node In CType(group.Tag, xml_node).Nodes
                resources.Add(resource, resource("id"))
            Next
            SortBalance(resources, uiSortMethods.Name)
            Call Paint_Resources(g, dx + uiSIZE_CELL_HEIGHT, dy, resources, methodId, True)
        End If
    End Sub


    ''' <summary>
    ''' Storage group: a caption with a drop list of races, then one plain row per storage child.
    ''' </summary>
    Private Sub Paint_Storages(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
        Dim uiGroupRect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim xStorages As xml_node = group.Tag
        If xStorages("enabled") = False Then
            group.Collapsed = True
        End If
        If RectangleF.Intersect(g.VisibleClipBounds, uiGroupRect).IsEmpty = False Then
            Dim uiColumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 1.5, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim uiColumns() As uiGROUP_COLUMN = {uiColumn}
            uiGroupRect.Width = g.VisibleClipBounds.Width - dx - 5
            Dim groupName As String = Languages.GetText(xStorages("name"))
            Dim uiTrackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, groupName, uiColumns, group.Collapsed, g, uiGroupRect,
            uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, True, xStorages("enabled"), uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each uiTrackedItem As uiTRACKED_ITEM In uiTrackedItems
                Select Case uiTrackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        If xStorages("enabled") = False Then Continue For
                        uiTrackedItem.Tag = group
                        mTrackedItems.Add(uiTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If uiTrackedItem.Tip.Length = 0 Then Continue For
                        uiTrackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(uiTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        uiTrackedItem.Tag = {xStorages, "Update", False}
                        uiTrackedItem.BackColor = mGroupBackColor
                        uiTrackedItem.Tip = "enabled"
                        mTrackedItems.Add(uiTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' The caption drop list shows the name of the race stored in "race", and
                        ' its tag carries that race id as the current value.
                        Dim name As String = Languages.GetText(Races(xStorages("race"))("name"))
                        Dim uiDropList As uiTRACKED_ITEM = uiDRAW_DropList(name, g, uiTrackedItem.DrawRect, mForeColor, mBackColor, False, xStorages("enabled"))
                        If xStorages("enabled") Then
                            If uiDropList.Tip.Length <> 0 Then uiDropList.ToolTip = New ToolTip
                            Dim tag() As Object = {name, group.Id, xStorages("race")}
                            uiDropList.Tag = tag
                            mTrackedItems.Add(uiDropList)
                        End If
                End Select
            Next
        End If
        dy += uiSIZE_GROUP_HEIGHT
        If group.Collapsed = False Then
            ' Copied into a collection keyed by id, as in the resource group; a duplicate id
            ' throws here too.
            Dim resources As New Collection
            For Each resource As xml_node In xStorages.Nodes
                resources.Add(resource, resource("id"))
            Next
            SortBalance(resources, uiSortMethods.Name)
            Call Paint_StoragesItems(g, dx + uiSIZE_CELL_HEIGHT, dy, resources)
        End If
    End Sub


    ''' <summary>
    ''' Rows carry only a name and an enabled checkbox, with no columns and no drop list. Unlike
    ''' Paint_Resources, no entries are skipped.
    ''' </summary>
    Private Sub Paint_StoragesItems(g As Graphics, dx As Integer, ByRef dy As Integer, storages As Collection)
        If storages Is Nothing Then Exit Sub
        For Each resource As xml_node In storages
            Dim uiGroupRect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If RectangleF.Intersect(g.VisibleClipBounds, uiGroupRect).IsEmpty = False Then
                Dim name As String = Languages.GetText(resource("name"))
                Dim nameColor As Color = ui_WareTransportColor(resource("id"))
                If resource("enabled") = False Then
                    nameColor = Color.Gray
                End If
                Dim showCheckbox As Boolean = True
                Dim uiTrackedItems() As uiTRACKED_ITEM = uiDraw_GroupItem(True, name, Nothing, g, uiGroupRect, uiF_NORMAL, mBackColor, nameColor,
                                                                      False, showCheckbox, resource("enabled"), False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                For Each uiTrackedItem As uiTRACKED_ITEM In uiTrackedItems
                    Select Case uiTrackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                            uiTrackedItem.Tag = {resource, "Update", False}
                            uiTrackedItem.BackColor = mBackColor
                            uiTrackedItem.Tip = "enabled"
                            mTrackedItems.Add(uiTrackedItem)
                        Case uiSTYLES_TRACKED_ITEM.Text
                            If uiTrackedItem.Tip.Length = 0 Then Continue For
                            uiTrackedItem.ToolTip = New ToolTip
                            mTrackedItems.Add(uiTrackedItem)
                    End Select
                Next
            End If
            ' Every row advances dy, visible or not.
            dy += uiSIZE_GROUP_HEIGHT
        Next
    End Sub


    ''' <summary>
    ''' Rebuilds the group list from the station. mGroups is emptied first, so a missing station or
    ''' expansion node leaves an empty page.
    ''' </summary>
    Private Sub GetExpandingsGroups()
        mGroups = New Collection
        If mStation Is Nothing Then Exit Sub
        ' mExpandings is read right after this call; if it is still Nothing, no groups are built.
        GetStationExpanding(mStation, mExpandings)
        If mExpandings Is Nothing Then Exit Sub
        ' The workforces group is added whenever its node exists, even with no children, while
        ' resources and storages need at least one child. Keys equal the ids, and the add order
        ' sets the paint order. Fresh group objects are made on every rebuild, so Collapsed values
        ' set on the old objects don't carry over.
        If mExpandings("workforces") IsNot Nothing Then
            Dim workforcesGroup As New uiGROUP("workforces", False, mExpandings("workforces"), Nothing)
            mGroups.Add(workforcesGroup, "workforces")
        End If
        If mExpandings("resources") IsNot Nothing Then
            If mExpandings("resources").Nodes.Count > 0 Then
                Dim resourcesGroup As New uiGROUP("resources", False, mExpandings("resources"), Nothing)
                mGroups.Add(resourcesGroup, "resources")
            End If
        End If
        If mExpandings("storages") IsNot Nothing Then
            If mExpandings("storages").Nodes.Count > 0 Then
                Dim storagesGroup As New uiGROUP("storages", False, mExpandings("storages"), Nothing)
                mGroups.Add(storagesGroup, "storages")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Public refresh for when the station data changed. SelectChanged also calls it after a drop
    ''' list choice.
    ''' </summary>
    Public Sub Update()
        Call GetExpandingsGroups()
        Call Painting()
    End Sub


    ''' <summary>
    ''' Fills a drop list for the clicked caption or row, marks the current choice, and shows the
    ''' list just under the clicked item. tag is the array built by the painters, and its element 1
    ''' picks the case.
    ''' </summary>
    Protected Overrides Sub DropList_Activate(trackedItem As uiTRACKED_ITEM, tag() As Object)
        Dim list As New Collection
        Dim selected As Integer = 0
        Dim Item As Object = tag(1)
        Select Case tag(1)
            Case "workforces"
                Dim stationMethod As xml_node = mExpandings(tag(1))
                ' Workforce methods are listed 1-based in child order, so item i is child node i.
                ' selected marks the one whose id equals the node's "method" and stays 0 if none
                ' matches.
                For i As Integer = 1 To stationMethod.Nodes.Count
                    Dim xMethod As xml_node = stationMethod.Nodes(i)
                    Dim dropItem As New Form_DropList.DropListItem
                    dropItem.Name = Languages.GetText(xMethod("name"))
                    dropItem.Index = i
                    dropItem.ForeColor = mForeColor
                    list.Add(dropItem, i)
                    If xMethod("id") = stationMethod("method") Then selected = i
                Next
                Item = stationMethod
            Case "resources"
                Dim xRessource As xml_node = tag(2)
                ' The ware's production is read as a collection here. Only multi-method rows get a
                ' drop list, which makes this hold for items built by Paint_Resources. The
                ' numbering is again 1-based.
                Dim wareProduction As Collection = Wares(xRessource("id"))("production")
                For i As Integer = 1 To wareProduction.Count
                    Dim xMethod As xml_node = wareProduction(i)
                    Dim dropItem As New Form_DropList.DropListItem
                    dropItem.Name = Languages.GetText(xMethod("name"))
                    dropItem.Index = i
                    dropItem.ForeColor = mForeColor
                    list.Add(dropItem, i)
                    If xMethod("id") = xRessource("method") Then selected = i
                Next
                Item = xRessource
            Case "storages"
                ' Race ids come from a space-separated list and use 0-based raw positions as
                ' Index. Ids unknown to Races are left out but still use up their position. For "a
                ' b c" with b unknown, the list holds indexes 0 and 2, and SelectChanged maps 2
                ' back to "c" through the same split.
                Dim raceIds() As String = mExpandings("storages.races").Split(" ")
                Dim race As String = mExpandings("storages.race")
                For i As Integer = 0 To raceIds.Length - 1
                    Dim thisRace As String = raceIds(i)
                    Dim name As String = Nothing
                    If Races.Contains(thisRace) Then
                        name = Races(thisRace)("name")
                        Dim dropItem As New Form_DropList.DropListItem
                        dropItem.Name = Languages.GetText(name)
                        dropItem.Index = i
                        dropItem.ForeColor = mForeColor
                        list.Add(dropItem, i)
                        If race = thisRace Then selected = i
                    End If
                Next
                ' Item is the node handed back as the tag to SelectChanged. Its node name picks
                ' the branch there.
                Item = mExpandings("storages")
            Case Else
                Exit Sub
        End Select
        If list IsNot Nothing Then
            ' A new drop list is made each time, and the Handles clauses below bind to whatever
            ' mDropList holds.
            mDropList = New Form_DropList
            mDropList.SetList(list, selected, Item)
            Dim containerRect As Rectangle = Container.RectangleToScreen(trackedItem.TrackRect)
            ' The pointer moves down one row height together with the list. The list's top sits
            ' one pixel above the bottom of the clicked item, in screen coordinates.
            Cursor.Position = New Point(Cursor.Position.X, Cursor.Position.Y + trackedItem.TrackRect.Height)
            mDropList.ShowDropList(trackedItem.DrawRect.Width, containerRect.X, containerRect.Y + trackedItem.TrackRect.Height - 1)
        End If
    End Sub


    ''' <summary>
    ''' Writes the chosen entry into the node passed as Item, then rebuilds and repaints through
    ''' Update. selectedIndex is read with the numbering the list was built with: 1-based child
    ''' positions for workforces and production methods, 0-based raw positions for races.
    ''' </summary>
    Private Sub SelectChanged(tag As Object, selectedIndex As Integer) Handles mDropList.SelectedIndexChanged
        Dim xStationMethod As xml_node
        If tag IsNot Nothing Then
            Select Case tag.Name
                Case "workforces"
                    xStationMethod = tag
                    xStationMethod("method") = xStationMethod.Nodes(selectedIndex)("id")
                ' A resource node reaches this branch only when its node name is "ware". The
                ' stored method is taken from the production entry at the chosen position.
                Case "ware"
                    Dim xExpanding As xml_node = tag
                    Dim xWareMethod As xml_node = Wares(xExpanding("id"))("production")(selectedIndex)
                    xExpanding("method") = xWareMethod("method")
                Case "storages"
                    Dim xStorages As xml_node = mExpandings("storages")
                    Dim raceIds() As String = xStorages("races").Split(" ")
                    ' An index outside the race list leaves "race" unchanged, though Update still
                    ' runs.
                    For i As Integer = 0 To raceIds.Length - 1
                        If selectedIndex = i Then
                            xStorages("race") = raceIds(i)
                            Exit For
                        End If
                    Next
            End Select
            Call Me.Update()
        End If
    End Sub


    ''' <summary>
    ''' Setting the reference to Nothing detaches the WithEvents handlers from the closed list, and
    ''' the repaint redraws the page.
    ''' </summary>
    Private Sub DropListClosed() Handles mDropList.ListClosed
        mDropList = Nothing
        Call Painting()
    End Sub

End Class
