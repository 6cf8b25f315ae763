''' <summary>
''' Draws a scrolling, filterable list of wares and their groups on a panel, and exports a group to
''' a CSV file. Painting walks mGroups depth-first through Paint_Group and Paint_Ware, passing the
''' vertical offset dy by reference so that each row places the next one, and records every
''' clickable cell in mTrackedItems. The Ware, Player, SetSelection, Filtering and Update members
''' change the shared state (the selected ware, the player node, the filter mask, the group states)
''' and then repaint. During the paint, CheckWare, CheckWareTags and CheckPlayer work out each
''' ware's status column from its tags and the player data.
''' </summary>
Public Class page_WareList
    Inherits ui_Page_Template
    ''' <summary>
    ''' Currently selected ware node; Paint_Ware compares its "id" with each row to highlight it.
    ''' </summary>
    Private mWare As Xml_Node
    ''' <summary>
    ''' Filter mask handed to GetWareGroups; Nothing means unfiltered, and Filtering turns an empty
    ''' mask into Nothing.
    ''' </summary>
    Private mFilterMask As String = Nothing
    Private mLastGroupsState As Collection
    ''' <summary>
    ''' Player node read by CheckPlayer; while it is Nothing, every blueprint, inventory and
    ''' research lookup counts as not owned.
    ''' </summary>
    Private mPlayer As Xml_Node

    '********************************************************************************************************************************
    '**  PAGE CONSTRUCTOR
    '**
    Public Sub New(container As Panel, scroll As myVScrollBar, filter As TextBox)
        ' --- set the container and receive focus
        Me.Container = container
        Me.Scroll = scroll
        Me.Filter = filter
        ' Black on white is used only when no container is given; otherwise the container's own
        ' colours replace these defaults.
        Me.mForeColor = Color.Black
        Me.mBackColor = Color.White

        ' --- if container exists, set events
        If Me.Container IsNot Nothing Then
            Me.mForeColor = Me.Container.ForeColor
            Me.mBackColor = Me.Container.BackColor

            ' All drawing and mouse handling goes through the container's events, so a page built
            ' without a container never paints and never reacts.
            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
        End If

        ' --- if scroll is set, set events
        If Me.Scroll IsNot Nothing Then
            ' The scroll range starts empty; UpdateScroll sets the real range after the first
            ' paint that has events enabled.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0

            AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
        End If

        ' --- if filter is set, set events
        If Me.Filter IsNot Nothing Then
            ' The text is cleared before the handler is attached, so this reset does not trigger a
            ' filter pass during construction.
            Me.Filter.Text = ""
            AddHandler Me.Filter.TextChanged, AddressOf FilterChanged
        End If

        ' --- collection for show groups state
        Me.mGroupsState = New Collection

        ' --- set the groups
        Me.mGroups = module_ware.GetWareGroups(Wares, Nothing, Me.mGroupsState)

        ' --- enable the events
        Me.mEventEnabled = True

    End Sub

    '********************************************************************************************************************************
    '**  SELECT WARE
    '**
    Public Property Ware As Object
        Get
            Return Me.mWare
        End Get
        Set(value As Object)
            ' --- enable events
            Me.mEventEnabled = True

            ' --- if is a string, find it
            If TypeOf value Is String Then
                ' A string is treated as a ware id and looked up in Wares. The page repaints only
                ' when the new ware's id differs from the current selection, so setting the same
                ' ware again costs nothing.
                value = Wares(value)
            End If

            ' --- update always if is not yet selected
            If Me.mWare Is Nothing OrElse Not Me.mWare("id") = value("id") Then

                ' --- set new ware
                Me.mWare = value

                ' --- update page and set group
                Painting()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Repaints because CheckWare reads mPlayer while it builds each ware's status column.
    ''' </summary>
    Public WriteOnly Property Player As Xml_Node
        Set(value As Xml_Node)
            Me.mPlayer = value
            Painting()
        End Set
    End Property

    '********************************************************************************************************************************
    '**  PAINTING THE PAGE
    '**
    Protected Overrides Sub Painting()
        ' --- if Visual Control is not assigned, close
        If Container Is Nothing Then : Return
        End If

        ' --- if painting was called from a thread, recall it from the main thread
        If Me.Container.InvokeRequired = True Then : Me.Container.Invoke(New PaintDelegate(AddressOf Painting)) : Return
        End If

        ' The scroll position is subtracted from the top padding, so content rows above the
        ' viewport get negative coordinates and the clip test skips them.
        Dim scrollValue As Long = 0
        If Me.Scroll IsNot Nothing Then : scrollValue = Me.Scroll.Value
        End If

        ' --- set start position
        Dim dy As Integer = Me.Container.Padding.Top - scrollValue
        ' Paint_Group and Paint_Ware take dy ByRef, so it grows by every row height. After the
        ' loop it marks the bottom of the content, which UpdateScroll receives.
        Dim dx As Integer = Me.Container.Padding.Left
        Dim g As Graphics
        Dim gBuffer As BufferedGraphics
        Dim gScreen As Graphics = Nothing
        Dim gridPen As Pen

        ' --- cancel items and groups to find
        Me.InitTrackedItems()

        ' --- try to allocate next frame
        Try
            ' Frames are drawn into an off-screen buffer the size of the display rectangle and
            ' copied to the screen in one step, which avoids flicker. If allocation fails, the
            ' frame is skipped without drawing.
            gScreen = Me.Container.CreateGraphics
            gBuffer = BufferedGraphicsManager.Current.Allocate(gScreen, Me.Container.DisplayRectangle)
            g = gBuffer.Graphics
        Catch ex As Exception
            If gScreen IsNot Nothing Then gScreen.Dispose()
            Return
        End Try

        ' Created and disposed on every paint, but not passed to any drawing call below.
        gridPen = New Pen(Color.LightGray, 1)

        ' --- clear the area
        g.Clear(Me.mBackColor)

        ' --- draw each wares group
        If Me.mGroups IsNot Nothing Then
            ' Top-level items can be groups or bare wares. Groups with no Tag are skipped
            ' entirely, so they add no height to dy.
            For Each item In Me.mGroups
                If TypeOf item Is uiGROUP Then
                    If CType(item, uiGROUP).Tag IsNot Nothing Then
                        Paint_Group(g, dx, dy, CType(item, uiGROUP))
                    End If
                ElseIf TypeOf item Is Xml_Node Then
                    Paint_Ware(g, dx, dy, CType(item, Xml_Node), Nothing)
                End If
            Next
        End If

        ' --- render the result on screen
        gBuffer.Render(gScreen)

        ' --- release pen and graphics
        gridPen.Dispose()
        ' Each frame's graphics objects are released before the scrollbar update, so UpdateScroll
        ' works only with the two numbers it receives.
        g.Dispose()
        gBuffer.Dispose()
        gScreen.Dispose()

        ' mEventEnabled gates the scrollbar update; because changing Scroll.Value raises
        ' Scrolling, this keeps repaints from running into each other.
        If Me.mEventEnabled = True Then
            ' --- update trackbar
            UpdateScroll(scrollValue, dy)
        End If
    End Sub

    '********************************************************************************************************************************
    '**  PAINT A WARE GROUP
    '**
    Private Sub Paint_Group(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
        ' Group rows use the group height. dy is advanced whether or not the row is visible, so
        ' the positions of later rows stay correct when earlier ones are culled.
        Dim r As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim id As String = group.Id

        '' --- if the group is the selected group, save the position
        SetGroup(id, Nothing, True)
        ' Resets the row banding so the first ware under every group starts on the normal
        ' background colour.
        mNextItemIsOdd = True

        ' --- if the rectangle is totally out of the clip bounds, exit
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

            ' Raw tags are reduced to the categories blueprint, inventory, research and
            ' noblueprint. The first category that matches, in that order, picks the caption of
            ' the header column; a group with none of the first three gets no header column.
            Dim wareTags As String() = CheckWareTags(group.Tag("tags"))
            Dim colForGroup As uiGROUP_COLUMN() = Nothing
            Dim colGroup As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, Me.mGroupBackColor, Me.mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            If wareTags.Contains("blueprint") Then
                colGroup.Text = Languages.GetText("{1001,97}")
                colForGroup = {colGroup}

            ElseIf wareTags.Contains("inventory") Then
                colGroup.Text = Languages.GetText("{1001,1202}")
                colForGroup = {colGroup}

            ElseIf wareTags.Contains("research") Then
                colGroup.Text = Languages.GetText("{1001,12}")
                colForGroup = {colGroup}
            End If

            ' The caption is the localized group name followed by the ware count from WareInGroup,
            ' for example "Name (12)".
            Dim groupCaption As String = Languages.GetText(group.Tag("name")) & " (" & module_ware.WareInGroup(group, False) & ")"
            Dim buttons As String() = Nothing

            '// --- draw the group item and title
            r.Width = g.VisibleClipBounds.Width - dx - 5
            ' The caption spans the visible width minus the indent and a 5-pixel right margin. The
            ' call returns the cells it drew as tracked-item candidates.
            Dim t = uiDraw_GroupCaption(True, groupCaption, colForGroup, group.Collapsed, g, r, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, buttons, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            '// --- set the tracked items
            For Each cell In t
                '// --- record the founded tracked item
                Select Case cell.Style
                    ' Check boxes on group rows are not tracked, so clicks on them do nothing
                    ' here.
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' Tagging the collapser with its group lets a click find which group to
                        ' expand or collapse.
                        cell.Tag = group
                        mTrackedItems.Add(cell)
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        cell.Tip = "Export to .CSV"
                        ' The button's earlier Tag is kept as the first element of a pair whose
                        ' second element is the group that the export reads.
                        cell.Tag = {cell.Tag, group}
                        If cell.Tip IsNot Nothing Then : cell.ToolTip = New ToolTip
                        End If
                        mTrackedItems.Add(cell)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        ' Text and column cells are tracked only when they carry a tip, which is
                        ' all they need for hover tooltips.
                        If cell.Tip.Length <> 0 Then : cell.ToolTip = New ToolTip : mTrackedItems.Add(cell)
                        End If
                End Select
            Next
        End If
        dy += uiSIZE_GROUP_HEIGHT

        '' --- draw the ware group items
        If g Is Nothing Or group.Collapsed = False And group.Items.Count <> 0 Then
            ' Child groups and wares are indented by the cell height. Because And binds tighter
            ' than Or, the expanded-and-non-empty test is evaluated as one term.
            For Each item In group.Items
                If TypeOf item Is uiGROUP Then
                    Paint_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, CType(item, uiGROUP))
                ElseIf TypeOf item Is Xml_Node Then
                    ' Passing the parent group's id sets the ware's groupId; top-level wares get
                    ' Nothing.
                    Paint_Ware(g, dx + uiSIZE_CELL_HEIGHT, dy, CType(item, Xml_Node), group.Id)
                End If
            Next
        End If
    End Sub

    '********************************************************************************************************************************
    '**  PAINT A WARE 
    '**
    Private Sub Paint_Ware(g As Graphics, dx As Integer, ByRef dy As Integer, ware As Xml_Node, groupId As String)

        Dim r As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)

        ' --- if searching for a ware, check if it is the current ware
        If mItemForSearch IsNot Nothing Then
            ' The search check runs before the clip test, so a ware scrolled out of view still
            ' reports its position. Adding Scroll.Value turns dy into an absolute offset within
            ' the content.
            If mItemForSearch.Id = ware("id") Then
                mItemForSearch.Position = dy + If(Scroll Is Nothing, 0, Scroll.Value)
                mItemForSearch.Founded = True
            End If
        End If

        ' --- if the rectangle is totally out of the clip bounds, exit
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

            ' --- calculate the background color
            Dim backColor As Color = Me.mBackColor
            ' mNextItemIsOdd alternates after each ware and resets at each group header, which
            ' gives banded rows inside every group.
            If Me.mNextItemIsOdd = False Then
                backColor = Me.mEvenBackColor
            End If

            ' --- draw the group item and title
            r.Width = g.VisibleClipBounds.Width - dx - 5
            Dim selected As Boolean = False
            Dim colsInGroup As uiGROUP_COLUMN() = Nothing
            ' CheckWare returns Nothing for wares without category tags; those rows are drawn with
            ' no status column at all.
            Dim columnsInGroup As uiGROUP_COLUMN = CheckWare(ware)

            If columnsInGroup IsNot Nothing Then
                columnsInGroup.BackColor = backColor
                colsInGroup = {columnsInGroup}
            End If

            If mWare IsNot Nothing AndAlso mWare("id") = ware("id") Then : selected = True
            End If

            ' The text colour comes from the ware's transport type, so wares of the same transport
            ' share a colour.
            Dim t As Color = ui_WareTransportColor(ware("transport"))
            Dim r2 = uiDraw_GroupItem(True, Languages.GetText(ware("name")), colsInGroup, g, r, uiF_NORMAL, backColor, t, False, False, False, selected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            For Each cell In r2
                Select Case cell.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        cell.Selected = selected
                        cell.Tag = ware
                        ' The text cell is restyled as a Ware cell and tagged with its node;
                        ' clicks then resolve to the ware itself.
                        cell.Style = uiSTYLES_TRACKED_ITEM.Ware
                        If cell.Tip.Length <> 0 Then : cell.ToolTip = New ToolTip
                        End If
                        mTrackedItems.Add(cell)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If cell.Tip.Length <> 0 Then
                            cell.ToolTip = New ToolTip
                            mTrackedItems.Add(cell)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        cell.Tag = ware
                        ' Row check boxes are tagged with the ware and tipped "enabled"; group
                        ' check boxes, by contrast, are not tracked.
                        cell.Tip = "enabled"
                        mTrackedItems.Add(cell)
                End Select
            Next
        End If

        ' The row height comes from the rectangle built at the top, so the next sibling starts
        ' directly below this row.
        dy += r.Height
        Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
    End Sub

    '********************************************************************************************************************************
    '**  SET SELECTION ON A WARE CELL
    '**
    Public Sub SetSelection(wareId As String)
        ' Clearing a non-empty filter raises TextChanged, which is wired to FilterChanged in the
        ' constructor; with no filter box, the unfiltered groups are rebuilt directly.
        If Me.Filter IsNot Nothing Then
            Me.Filter.Text = ""
        Else
            Me.mGroups = module_ware.GetWareGroups(Wares, Nothing, Me.mGroupsState)
        End If

        ' Selection needs both groups and a scrollbar; without either, the call does nothing.
        If Me.mGroups IsNot Nothing And Me.Scroll IsNot Nothing Then

            Dim found As Boolean = False
            ' Setting mItemForSearch makes the next paint record where this ware's row lands,
            ' through Paint_Ware.
            Me.mItemForSearch = New SearchingGroupItem(wareId)

            For Each item In Me.mGroups
                If TypeOf item Is uiGROUP Then
                    ' Only top-level groups are searched. The loop stops at the first group that
                    ' reports it contains the ware and has expanded to it.
                    found = CType(item, uiGROUP).ExpandItemGroup(wareId, Nothing, "id")
                End If
                If found Then : Exit For
                End If
            Next

            Me.mWare = Wares(wareId)

            ' This paint runs with the search active, and it must come before the centring math
            ' because it fills in mItemForSearch.Position.
            Painting()

            ' --- set item
            Dim H As Integer = Me.Container.Height - Me.Container.Padding.Top - Me.Container.Padding.Bottom
            ' Centres the row in the padded viewport. With H = 400, a row height of 20 and the row
            ' at 900, i = 900 - 190 = 710.
            Dim i As Long = Me.mItemForSearch.Position - ((H - uiSIZE_GROUP_HEIGHT) / 2)

            ' Clamping keeps rows near the top or bottom from asking for a scroll value outside
            ' the range set by UpdateScroll.
            If i < Me.Scroll.Minimum Then : i = Me.Scroll.Minimum
            End If
            If i > Me.Scroll.Maximum Then : i = Me.Scroll.Maximum
            End If

            Scroll.Value = i
            ' The search is cleared so later paints stop writing its position.
            Me.mItemForSearch = Nothing
        End If
    End Sub

    '********************************************************************************************************************************
    '**  FILTER WARES
    '**
    Protected Overrides Sub Filtering(mask As String)

        ' An empty mask is stored as Nothing, so GetWareGroups sees a single "no filter" value.
        If mask.Length = 0 Then : mask = Nothing
        End If
        Me.mFilterMask = mask

        ' On clearing the filter, each group gets back the state it had before filtering began,
        ' and the saved copy is dropped.
        If mask Is Nothing Then
            For Each state As GroupState In mGroupsState
                If state.RestoreToState IsNot Nothing Then
                    state.State = state.RestoreToState
                    state.RestoreToState = Nothing
                End If
            Next
        Else
            For Each state As GroupState In mGroupsState
                ' The state is saved only when no copy exists yet, so typing "a" and then "ab"
                ' still keeps the state from before "a". Every group's State is then set to False
                ' while a mask is active.
                If state.RestoreToState Is Nothing Then
                    state.RestoreToState = state.State
                End If
                state.State = False
            Next
        End If

        ' --- filter all nodes
        mGroups = module_ware.GetWareGroups(Wares, Me.mFilterMask, Me.mGroupsState)

        ' --- paint and set the scrollbar
        Painting()
    End Sub

    '********************************************************************************************************************************
    '**  EXPORT TO CSV
    '**
    Protected Overrides Sub ExportButton_Click(tag As Object)
        ' The tag is used as a group: its Tag supplies the localized name, which becomes the
        ' default file name, and its Items supply the rows.
        Dim group As String = Languages.GetText(tag.Tag("name"))

        ' --- get required resources for producing each ware
        Dim methods As New Collection
        ' The first pass collects, keyed by id, each distinct production method and each distinct
        ' primary resource across the group's wares. These collections fix the CSV columns before
        ' any row is written.
        Dim resources1 As New Collection

        ' --- first search every ware and create the required tool resources list and compose the csv title
        For Each item In tag.Items
            If TypeOf item Is Xml_Node Then
                Dim ware As Xml_Node = item
                If ware("production") IsNot Nothing Then
                    ' A ware's production can be a single node or a collection of nodes; both
                    ' branches fill the same two collections in the same way.
                    If TypeOf ware("production") Is Collection Then
                        For Each production As Xml_Node In ware("production")
                            If Not methods.Contains(production("method")) Then
                                Dim m As New Xml_Node("method")
                                m("id") = production("method")
                                m("name") = Languages.GetText(production("name"))
                                methods.Add(m, m("id"))
                            End If
                            If production("primary") IsNot Nothing Then
                                For Each wareNode As Xml_Node In production("primary").nodes
                                    ' Keyed Contains checks make each resource appear once,
                                    ' however many wares or methods use it. Insertion order sets
                                    ' the column order.
                                    If Not resources1.Contains(wareNode("ware")) Then
                                        Dim m As New Xml_Node("reosurce")
                                        m("id") = wareNode("ware")
                                        m("name") = Languages.GetText(Wares(wareNode("ware"))("name"))
                                        resources1.Add(m, m("id"))
                                    End If
                                Next
                            End If
                        Next
                    ElseIf TypeOf ware("production") Is Xml_Node Then
                        Dim production As Xml_Node = ware("production")
                        If Not methods.Contains(production("method")) Then
                            Dim m As New Xml_Node("method")
                            m("id") = production("method")
                            m("name") = Languages.GetText(production("name"))
                            methods.Add(m, m("id"))
                        End If
                        If production("primary") IsNot Nothing Then
                            For Each wareNode As Xml_Node In production("primary").nodes
                                If Not resources1.Contains(wareNode("ware")) Then
                                    Dim m As New Xml_Node("reosurce")
                                    m("id") = wareNode("ware")
                                    m("name") = Languages.GetText(Wares(wareNode("ware"))("name"))
                                    resources1.Add(m, m("id"))
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next

        ' Fields are separated by semicolons. Values are written as they are, with no quoting or
        ' escaping.
        Dim SEPARATOR As String = ";"
        ' A cancelled dialog returns Nothing and the export ends without writing anything.
        Dim fi As IO.FileInfo = GetCSVFile(group)

        If fi IsNot Nothing Then
            ' The header has seven fixed columns, then one column per collected resource, then a
            ' last column. These line up with the data rows: name, id, transport, volume, method,
            ' time and amount, then resource amounts, then owner factions.
            Dim localizedTile As String = Languages.GetText("{1001,45}") & SEPARATOR &
                                          "ID" & SEPARATOR &
                                          Languages.GetText("{1001,63}") & SEPARATOR &
                                          Languages.GetText("{1001,1407}") & SEPARATOR &
                                          Languages.GetText("{1001,2408}") & SEPARATOR &
                                          Languages.GetText("{1001,1603}") & SEPARATOR &
                                          Languages.GetText("{1001,1202}") & SEPARATOR

            For Each ware As Xml_Node In resources1
                localizedTile &= ware("name") & SEPARATOR
            Next
            localizedTile &= Languages.GetText("{1001,9040}")

            ' The header write uses append False, so an existing file is overwritten; every later
            ' write appends.
            My.Computer.FileSystem.WriteAllText(fi.FullName, localizedTile & vbNewLine, False)

            For Each item In tag.Items
                If TypeOf item Is Xml_Node Then
                    Dim ware As Xml_Node = item
                    ' Each row starts with the localized name, id, localized transport name and
                    ' volume of the ware.
                    Dim l As String = Languages.GetText(ware("name")) & SEPARATOR & ware("id") & SEPARATOR
                    l &= Languages.GetText(WaresDefaults("transports").Nodes(ware("transport"))("name")) & SEPARATOR & ware("volume") & SEPARATOR

                    ' --- add faction
                    Dim ownerFactions As String = ""
                    ' Short names of all owner factions are joined with commas into the last
                    ' column.
                    For Each owner As Xml_Node In ware.Nodes
                        If owner.Name = "owner" AndAlso owner("faction") IsNot Nothing Then
                            If ownerFactions.Length <> 0 Then : ownerFactions &= ","
                            End If
                            ownerFactions &= Languages.GetText(Factions(owner("faction"))("shortname"))
                        End If
                    Next

                    ' Every ware gets one row for every method collected in the group, not only
                    ' for the methods the ware itself uses.
                    For Each tool As Xml_Node In methods
                        Dim lTool As String = tool("name") & SEPARATOR

                        ' A single production is read as a list of one; a ware without this
                        ' method, or without production, gets empty cells in the header's columns.
                        Dim productions As Object = ware("production")
                        ' Wrapping a single production node in a collection lets one loop handle
                        ' both shapes.
                        If TypeOf productions Is Xml_Node Then productions = New Collection From {productions}
                        Dim matched As Boolean = False
                        If TypeOf productions Is Collection Then
                            For Each production As Xml_Node In productions
                                If production("method") = tool("id") Then
                                    lTool &= production("time") & SEPARATOR & production("amount") & SEPARATOR
                                    matched = True

                                    ' One cell is written per collected resource, in header order.
                                    ' Resources this production does not use leave empty cells, so
                                    ' the columns stay aligned.
                                    For Each mainWare As Xml_Node In resources1
                                        If production("primary") IsNot Nothing Then
                                            For Each resource As Xml_Node In production("primary").Nodes
                                                If resource("ware") = mainWare("id") Then
                                                    lTool &= resource("amount")
                                                End If
                                            Next
                                        End If
                                        lTool &= SEPARATOR
                                    Next
                                End If
                            Next
                        End If
                        ' Unmatched rows are padded with time, amount and resource cells. With 3
                        ' resources, that is 3 + 2 = 5 separators.
                        If Not matched Then lTool &= String.Concat(Enumerable.Repeat(SEPARATOR, resources1.Count + 2))
                        My.Computer.FileSystem.WriteAllText(fi.FullName, l & lTool & ownerFactions & vbNewLine, True)
                    Next
                End If
            Next
        End If
    End Sub

    '********************************************************************************************************************************
    '**  GET CSV FILE
    '**
    Private Function GetCSVFile(fileName As String) As IO.FileInfo
        ' Returns Nothing unless the user confirms the dialog.
        Dim fi As IO.FileInfo = Nothing

        Dim fd As New SaveFileDialog
        Dim cf As String = "CSV files|*.csv|All files|*.*"

        fd.Filter = cf
        fd.FilterIndex = 1
        fd.DefaultExt = "csv"
        fd.RestoreDirectory = True
        ' The initial folder is the directory saved from the last confirmed export, read from the
        ' application's VB registry settings.
        fd.InitialDirectory = GetSetting(Application.ProductName, "Settings", "LastSavePath", Nothing)
        fd.FileName = fileName

        If fd.ShowDialog() = DialogResult.OK Then
            Dim ifo As New IO.FileInfo(fd.FileName)

            ' The chosen directory is saved so that the next export opens there.
            SaveSetting(Application.ProductName, "Settings", "LastSavePath", ifo.DirectoryName)
            fi = ifo
        End If
        fd.Dispose()
        Return fi
    End Function

    '********************************************************************************************************************************
    '**  UPDATE WARES LIST
    '**
    Public Sub Update()

        '' --- Update the ware groups
        mGroups = module_ware.GetWareGroups(Wares, Me.mFilterMask, Me.mGroupsState)
        ' Rebuilds with the current mask and then registers the collapsed state of each group and
        ' of its direct child groups; deeper levels are not visited here.
        If mGroups IsNot Nothing Then
            ' --- get all groups
            For Each group As uiGROUP In mGroups
                SetGroup(group.Id, group.Collapsed, True)
                For Each wareItem In group.Items
                    If TypeOf wareItem Is uiGROUP Then
                        SetGroup(wareItem.Id, wareItem.Collapsed, True)
                    End If
                Next
            Next
        End If
        ' Repaints with the rebuilt groups.
        Painting()
    End Sub

    '****************************************************************************************************************
    '**  CHECK WARES 
    '**
    Private Function CheckWare(ware As Xml_Node) As uiGROUP_COLUMN

        ' Wares without tags get no status column at all.
        If ware("tags") Is Nothing Then : Return Nothing
        End If

        Dim r As uiGROUP_COLUMN = Nothing
        Dim msg As String = Nothing
        Dim textColor As Color = Me.mForeColor
        Dim tags As String() = CheckWareTags(ware("tags"))

        ' The blueprint, inventory and research categories are checked in that order, and
        ' noblueprint inside any of them wins over the player lookup, shown in gray. A missing
        ' blueprint gives an empty string, not Nothing, so the row keeps an empty status column.
        If tags.Contains("blueprint") Then
            If tags.Contains("noblueprint") Then
                msg = Languages.GetText("{1001,39}")
                textColor = Color.Gray
            ElseIf CheckPlayer("blueprints", ware("id")) <> 0 Then
                msg = Languages.GetText("{1001,84}")
                textColor = Color.Green
            Else
                msg = ""
            End If

        ElseIf tags.Contains("inventory") Then
            If tags.Contains("noblueprint") Then
                msg = Languages.GetText("{1001,39}")
                textColor = Color.Gray
            Else
                Dim amount As Integer = CheckPlayer("inventory", ware("id"))
                If amount <> 0 Then
                    ' Shows the owned amount in green, with its digits grouped by spaces as the
                    ' format string lays them out.
                    msg = Format(amount, "### ### ### ##0")
                    textColor = Color.Green
                Else
                    msg = ""
                End If
            End If

        ElseIf tags.Contains("research") Then
            If tags.Contains("noblueprint") Then
                msg = Languages.GetText("{1001,39}")
                textColor = Color.Gray
            ElseIf CheckPlayer("researches", ware("id")) <> 0 Then
                msg = Languages.GetText("{10002,2001}")
                textColor = Color.Green
            Else
                msg = ""
            End If

        ElseIf tags.Contains("noblueprint") Then
            msg = Languages.GetText("{1001,39}")
            textColor = Color.Gray
        End If

        '' --- return column
        If msg IsNot Nothing Then
            ' A column is built only when some category matched. It uses the page background, and
            ' Paint_Ware then overrides that with the row's band colour.
            r = New uiGROUP_COLUMN(msg, uiF_NORMAL, uiSF_RIGHT, Me.mBackColor, textColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        End If
        Return r
    End Function

    ''' <summary>
    ''' Maps raw space-separated tags to the categories blueprint, inventory, research and
    ''' noblueprint. For example, "ship noplayerblueprint crafting" becomes {"blueprint",
    ''' "noblueprint", "noblueprint"}.
    ''' </summary>
    Private Function CheckWareTags(tags As String) As String()
        Dim r As String() = Nothing

        ' No tags gives an empty array. Tags that all go unmapped give {""}, because splitting an
        ' empty string yields one empty element.
        If tags Is Nothing Then : Return New String() {}
        End If

        Dim rTags As String = ""
        r = New String() {}

        For Each tag In tags.Split(" "c)
            Select Case tag
                ' Equipment, ships and modules all count as player-buildable blueprints.
                Case "equipment", "ship", "module"
                    If rTags.Length <> 0 Then : rTags &= " "
                    End If
                    rTags &= "blueprint"

                Case "inventory"
                    If rTags.Length <> 0 Then : rTags &= " "
                    End If
                    rTags &= "inventory"

                Case "research"
                    If rTags.Length <> 0 Then : rTags &= " "
                    End If
                    rTags &= "research"

                Case "noblueprint", "noplayerblueprint"
                    If rTags.Length <> 0 Then : rTags &= " "
                    End If
                    rTags &= "noblueprint"

                ' Equipment mods and crafting items are mapped to noblueprint, so they show the
                ' same gray text as explicit noblueprint tags.
                Case "equipmentmod", "crafting"
                    If rTags.Length <> 0 Then : rTags &= " "
                    End If
                    rTags &= "noblueprint"
            End Select
        Next

        Return rTags.Split(" "c)
    End Function

    '****************************************************************************************************************
    '**  CHECK IF PLAYER HAS A WARE BLUEPRINT RESEARCHED
    ' 
    Private Function CheckPlayer(category As String, wareId As String) As Integer
        ' --- check if player can use it
        Dim r As Integer = 0

        ' Without player data, nothing counts as owned, so CheckWare never shows the green states.
        If mPlayer Is Nothing Then
            ' --- need player data
            r = 0

        ElseIf mPlayer(category) IsNot Nothing Then
            ' --- search ware in blueprints
            For Each db As Xml_Node In mPlayer(category).Nodes
                ' Stops at the first entry for the ware that counts. For the inventory category,
                ' this is its amount; for the others, it is 1 as a found marker.
                If db("ware") = wareId Then
                    If category = "inventory" Then
                        ' Inventory entries with no amount are skipped by Continue For, which
                        ' bypasses Exit For, so the search goes on to any later entry for the same
                        ' ware.
                        If db("amount") IsNot Nothing Then : r = db("amount")
                        Else : Continue For
                        End If
                    Else
                        r = 1
                    End If
                    Exit For
                End If
            Next
        End If

        ' 0 means not owned or not found; CheckWare tests only for non-zero.
        Return r
    End Function

End Class
