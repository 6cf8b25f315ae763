Public Class page_Military
    Inherits ui_Page_Template


    'Global vars for this class
    Private mFilterMask As String = Nothing
    Private mLastGroupsState As Collection


    'Class Init
    'Creates a new class
    '
    Public Sub New(ByVal containerPanel As Panel, ByVal scrollBar As myVScrollBar, ByVal filterBox As TextBox)

        'Set global vars
        Container = containerPanel
        Scroll = scrollBar
        Filter = filterBox

        'Get colors from container
        mForeColor = Color.Black
        mBackColor = Color.White
        If Not (Container Is Nothing) Then
            mForeColor = Container.ForeColor
            mBackColor = Container.BackColor
            ' Paint and mouse handling are only wired when a container is given. Without one,
            ' Painting exits at once.
            AddHandler Container.Paint, AddressOf Paint
            AddHandler Container.MouseMove, AddressOf MouseMove
            AddHandler Container.MouseLeave, AddressOf MouseLeave
            AddHandler Container.MouseWheel, AddressOf MouseWheel
            AddHandler Container.MouseClick, AddressOf MouseClick
        End If

        'Connect Scroll
        If Not Scroll Is Nothing Then
            ' The scroll range stays empty until the first paint measures the content.
            scrollBar.Value = 0
            scrollBar.Maximum = 0
            scrollBar.Minimum = 0
            AddHandler Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Scroll.Scrolling, AddressOf Scrolling
        End If

        'Connect filter
        If Not Filter Is Nothing Then
            Filter.Text = ""
            AddHandler Filter.TextChanged, AddressOf FilterChanged
        End If

        mAddNewGroups = False
        mGroups = New Collection
        mGroupsState = New Collection
        mEventEnabled = True
    End Sub

    'Normal Painting, list of objects
    'only listing, no grouping by categories
    '
    Protected Overrides Sub Painting()

        'Don't paint if not all is loaded
        'Or if container is null
        If Container Is Nothing Or Military Is Nothing Or Military_Defaults Is Nothing Then Exit Sub

        'Get scroll and x/y offset
        Dim yOffset As Long = 0
        If Not Scroll Is Nothing Then yOffset = Scroll.Value
        ' Drawing starts above the top by the scroll offset. After the groups are painted, drawY
        ' marks the content bottom used to size the scroll range.
        Dim drawY As Integer = -yOffset
        Dim drawX As Integer = Container.Padding.Left + 5

        'Init tracked items
        InitTrackedItems()

        'Get graphic object
        Dim bg As BufferedGraphics
        Dim g As Graphics
        Dim cg As Graphics = Nothing
        Try
            ' If the buffer cannot be allocated, the frame is skipped and the scroll range stays
            ' as it was.
            cg = Container.CreateGraphics
            bg = BufferedGraphicsManager.Current.Allocate(cg, Container.DisplayRectangle)
            g = bg.Graphics
        Catch ex As Exception
            If cg IsNot Nothing Then cg.Dispose()
            Exit Sub
        End Try
        g.Clear(mBackColor)

        'Draw groups
        If Not mGroups Is Nothing Then
            For Each group As uiGROUP In mGroups
                Paint_Group(g, drawX, drawY, group)
            Next
        End If

        'Draw end
        bg.Render(cg)
        g.Dispose()
        bg.Dispose()
        cg.Dispose()

        'Update Scroll
        If mEventEnabled Then UpdateScroll(yOffset, drawY)

    End Sub

    'Paint group caption
    '
    Private Sub Paint_Group(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As uiGROUP)

        'Exit if no xml node is defined
        If group Is Nothing Then Exit Sub
        If group.Tag Is Nothing Then Exit Sub

        'Get visible rectangle
        Dim rectVisible As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT * 3)

        'Set visible columns
        Dim visibleColumnsCol As New Collection
        Dim visibleColumns() As uiGROUP_COLUMN = Nothing

        'Set additional params
        Dim groupTitle As String = Nothing
        Dim column1 As uiGROUP_COLUMN = Nothing
        Dim column1Node As xml_node = Nothing
        Dim buttons() As String = Nothing
        Dim colStart As Integer = 0
        Dim colEnd As Integer = 0
        Dim colOutput As Integer = 0
        Dim colAvail As Integer = 0
        Dim colGroupNode As xml_node = Nothing

        'Get columns node if defined and existing in defaults
        If group.Tag("columns_group") IsNot Nothing AndAlso Military_Defaults("columns").Nodes.Contains(group.Tag("columns_group")) Then

            'Get column group node
            colGroupNode = Military_Defaults("columns").Nodes(group.Tag("columns_group"))

            'Get column start / end
            If colGroupNode("startColumn") Is Nothing Then colGroupNode("startColumn") = 1
            ' The start column is 1-based to match Collection indexing, and 1 is stored when none
            ' is set yet.
            colStart = colGroupNode("startColumn")

            'Loop through all sub column nodes and display
            'Build clone of column first
            Dim subColumns As Collection = colGroupNode.Nodes
            Dim availColumns As New Collection
            For Each subColumn As xml_node In subColumns

                'Check if don't show
                If subColumn("name") Is Nothing Or subColumn("value") Is Nothing Then Continue For
                ' Hidden columns are left out of both the caption and the paging count.
                If subColumn("hidden") Then Continue For

                'Create column
                If subColumn("default") Then

                    'Get column name
                    Dim name As String = Languages.GetText(subColumn("name"))
                    If Not (subColumn("units") Is Nothing) Then
                        name &= ", " + Languages.GetText(subColumn("units"))
                    End If

                    'Create column
                    Dim col As uiGROUP_COLUMN = New uiGROUP_COLUMN(name, uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, subColumn, group.Tag)

                    'Get group name / Add count to name
                    groupTitle = Languages.GetText(group.Tag("name")) + " (" + CStr(group.Items.Count) + ")"
                    col.Text = groupTitle
                    col.Format = uiSF_LEFT
                    col.Font = uiF_BOLD

                    'Save reference for sorting
                    column1Node = subColumn
                    column1 = col

                Else
                    availColumns.Add(subColumn)
                End If

            Next

            'Get max columns visible
            colOutput = availColumns.Count
            ' GetMaxVisibleColumns returns a count, not an index, and only counts columns from
            ' colStart on. The last column shown is colStart + count - 1, so with start 3 and 4
            ' fitting, columns 3 to 6 are drawn.
            colEnd = GetMaxVisibleColumns(g, dx, column1, availColumns, colStart)

            'Update columns available
            colAvail = colEnd + (colStart - 1)

            'Get new end column and calc max visible columns
            If colAvail >= availColumns.Count Then colAvail = availColumns.Count

            'Update outputColumns
            If (colAvail - colStart + 1) < colEnd Then

                'Reset start columns
                colStart = 1
                colAvail = GetMaxVisibleColumns(g, dx, column1, availColumns, colStart)
                If colAvail > availColumns.Count Then colAvail = availColumns.Count

            End If

            'Set new start/ end columns
            colGroupNode("outputColumn") = colOutput
            ' The window is written back to the column group node so the left and right buttons
            ' and the next paint work from the same start and end.
            colGroupNode("endColumn") = colAvail
            colGroupNode("startColumn") = colStart

            'Loop through available columns (skip group ones)
            For i As Integer = colStart To colAvail

                Dim subColumn As xml_node = availColumns.Item(i)
                Dim name As String = Languages.GetText(subColumn("name"))
                If Not (subColumn("units") Is Nothing) Then
                    name &= ", " + Languages.GetText(subColumn("units"))
                End If

                'Create column
                Dim col As uiGROUP_COLUMN = New uiGROUP_COLUMN(name, uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, subColumn, group.Tag)

                'Check if there is a defined width
                Dim colWidth As Integer = subColumn("width")
                ' A missing width reads as 0 and keeps the default cell width. A width of 2 gives
                ' twice uiSIZE_CELL_WIDTH.
                If colWidth > 0 Then col.Width = uiSIZE_CELL_WIDTH * colWidth

                'Check if sorting defined
                If group.Tag("sort_column") = subColumn("id") Then
                    ' Bold marks the column the group is currently sorted by.
                    col.Font = uiF_BOLD
                End If

                'Add column to collection
                visibleColumnsCol.Add(col)

            Next

        End If

        'Start line with elements
        '------------------
        'Set offset to odd
        mNextItemIsOdd = True
        ' The caption is only drawn and tracked when it meets the visible clip, while dy below
        ' still advances. Striping was reset just before, so each group's first item uses the
        ' normal back color.
        If Not RectangleF.Intersect(g.VisibleClipBounds, rectVisible).IsEmpty Then

            'Convert collection to array
            If visibleColumnsCol.Count > 0 Then
                visibleColumns = (From col In visibleColumnsCol Select CType(col, uiGROUP_COLUMN)).ToArray
            End If

            'Draw item
            rectVisible.Width = g.VisibleClipBounds.Width - dx - 5
            Dim fontGroupTitle As Font = uiF_BOLD

            'Get buttons
            If group.Collapsed Then buttons = Nothing

            'Add buttons to get and edit columns
            If Not (column1 Is Nothing) Then

                'Get fonts
                fontGroupTitle = column1.Font

                'Get column options
                buttons = {"button_add", "button_edit"}

                ' Paging buttons appear only when the window does not start at 1 or does not reach
                ' the last column. ReDim to Length + 1 makes upper bound 3, giving four buttons.
                If colStart <> 1 Or colAvail < colOutput Then
                    ReDim Preserve buttons(buttons.Length + 1)
                    buttons(2) = "button_left"
                    buttons(3) = "button_right"
                End If

            End If

            'Create group buttons
            If group.Collapsed Then buttons = Nothing
            ' Without a default column, the title counts all items in nested groups. The
            ' default-column title above counts direct entries, so each subgroup counts once
            ' there.
            If groupTitle Is Nothing Then groupTitle = Languages.GetText(group.Tag("name")) + " (" + CStr(GetGroupSubItemsCount(group)) + ")"

            'Draw item
            Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, groupTitle, visibleColumns, group.Collapsed, g, rectVisible, fontGroupTitle, mGroupBackColor, mForeColor, False, True, buttons, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            'Add click actions
            For Each item As uiTRACKED_ITEM In trackedItems

                'Switch item
                Select Case item.Style

                    Case uiSTYLES_TRACKED_ITEM.SVGButton

                        'Add Tooltip to col width / if 0
                        '-------------
                        Select Case item.Tag

                            'Column add button
                            Case "button_add"
                                ' The array holds the button id, this group's column nodes and the
                                ' group node. The button_add branch checks that a Collection comes
                                ' right after the id.
                                item.Tag = {"button_add", Military_Defaults("columns").Nodes(group.Tag("columns_group")).Nodes, group.Tag}
                                item.Tip = Languages.GetText("{1001,9502}")

                                'Add tooltip
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item, Nothing)
                                Continue For

                            'Column getter button
                            Case "button_edit"
                                item.Tag = {"button_edit", New Collection, Nothing}
                                item.Tip = Languages.GetText("{1001,8529}")

                                'Add tooltip
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item, Nothing)
                                Continue For

                            Case "button_left"
                                ' At the first column the left button is drawn but not tracked, so
                                ' clicking it does nothing.
                                If colStart = 1 Then Continue For
                                item.Tag = {"button_left", colGroupNode, Nothing}
                                item.Tip = Languages.GetText("{1006,108}")

                                'Add tooltip
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item, Nothing)
                                Continue For

                            Case "button_right"
                                ' Once the last column is shown, the right button is likewise left
                                ' untracked.
                                If colAvail >= colOutput Then Continue For
                                item.Tag = {"button_right", colGroupNode, Nothing}
                                item.Tip = Languages.GetText("{1006,109}")

                                'Add tooltip
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item, Nothing)
                                Continue For

                            Case Else
                                Continue For
                        End Select

                    ' The collapser carries its group so a click can toggle that group.
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        item.Tag = group
                        mTrackedItems.Add(item, Nothing)
                        Continue For

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If group.Collapsed Then Continue For
                        item.Tip = Languages.GetText("{1001,2906}" & ": " & item.Tag.Tag("name"))
                        item.ToolTip = New ToolTip
                        mTrackedItems.Add(item, Nothing)
                        Continue For

                    ' Caption text is turned into the header of the default column, so clicking
                    ' the group title sorts by that column.
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If group.Collapsed Then Continue For
                        If column1 Is Nothing Then Continue For
                        ' The item is retagged with the default column so the column-click handler
                        ' receives a uiGROUP_COLUMN like any other header.
                        item.Style = uiSTYLES_TRACKED_ITEM.GroupColumn
                        item.Tag = column1
                        item.Tip = Languages.GetText("{1001,2906}" & ": " & column1.Tag("name"))
                        item.ToolTip = New ToolTip
                        mTrackedItems.Add(item, Nothing)
                        Continue For

                    ' Check boxes and other styles fall through to the tooltip-only add below.
                    Case uiSTYLES_TRACKED_ITEM.CheckBox

                    Case Else

                End Select

                'Add item to list if not handled
                If item.Tip.Length Then
                    item.ToolTip = New ToolTip
                    mTrackedItems.Add(item, Nothing)
                End If

            Next

        End If

        'Update dy
        dy += rectVisible.Height - (rectVisible.Height / uiSIZE_GROUP_HEIGHT - 1) * 3

        'Skip if is collapsed
        If group.Collapsed Then Exit Sub

        'Paint sub groups
        For Each subItem As Object In group.Items
            ' A group holds item nodes and nested groups. Nested groups are indented by one cell
            ' height.
            If TypeOf (subItem) Is xml_node Then
                Paint_Item(g, dx, dy, subItem, visibleColumnsCol, column1Node)
            ElseIf TypeOf (subItem) Is uiGROUP Then
                Paint_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, subItem)
            End If
        Next


    End Sub

    'Paint Item
    Private Sub Paint_Item(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal item As xml_node, ByVal cols As Collection, ByVal mainColumnNode As xml_node)

        'Exit if no xml node is defined
        If item Is Nothing Or cols Is Nothing Or mainColumnNode Is Nothing Then Exit Sub

        Dim rectVisible As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT * 3)
        Dim visibleColumns() As uiGROUP_COLUMN = Nothing

        'Get visible columns (for loop)
        '----------------------------
        rectVisible = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, 1, uiSIZE_GROUP_HEIGHT)

        ' Rows outside the clip skip drawing and tracking, but they still advance dy and flip the
        ' striping below. This keeps row colors stable while scrolling.
        If RectangleF.Intersect(g.VisibleClipBounds, rectVisible).IsEmpty = False Then

            'Set background color
            Dim itemBackColor As Color = mBackColor
            If mNextItemIsOdd = False Then itemBackColor = mEvenBackColor

            'Draw visible columns
            Dim visibleColumnsCol As New Collection
            Dim itemName As String = Nothing
            Dim itemIsSelected As Boolean = False

            'Set item is selected boolean if needed
            If Not (mSelectedItem Is Nothing) Then
                ' mSelectedItem holds an id, so the match is by id and not by node.
                If mSelectedItem = item("id") Then itemIsSelected = True
            End If

            'Get name
            itemName = item(mainColumnNode("value"))
            ' With translate set, the value is a text key and is looked up before display.
            If mainColumnNode("translate") = True Then itemName = Languages.GetText(itemName)

            'Draw columns text
            For Each col As uiGROUP_COLUMN In cols

                'Clone column and set back color
                '----------------------------
                Dim colClone As uiGROUP_COLUMN = col.Clone
                ' These options come from the column's xml node and must be read before Tag is
                ' replaced below.
                Dim columnHasLink As Boolean = colClone.Tag("clipboardlink")
                Dim columnFontLight As Boolean = colClone.Tag("font_light")
                Dim columnWidth As Integer = colClone.Tag("width")
                Dim columnAlign As String = colClone.Tag("align")

                'Set value
                Dim colValue As String = GetColumnValue(item, col.Tag)

                'Set align
                Select Case columnAlign
                    ' Any align other than left or center is right-aligned.
                    Case "left"
                        colClone.Format = uiSF_LEFT
                    Case "center"
                        colClone.Format = uiSF_CENTER
                    Case Else
                        colClone.Format = uiSF_RIGHT
                End Select

                'Set options
                colClone.BackColor = itemBackColor
                colClone.Text = colValue
                colClone.ForeColor = mForeColor
                ' From here Tag holds only the clipboard value. Columns without a link keep Tag
                ' empty, and the tracked-item loop below skips them.
                colClone.Tag = Nothing

                'If defined item has clipboard link
                If columnHasLink = True Then
                    colClone.ForeColor = Color.Green
                    colClone.Tag = colValue
                End If

                'Set selected colors
                '------------------------
                If itemIsSelected = True Then
                    ' Selection colors are applied after the link color, so a selected row's link
                    ' cells show the selection colors.
                    colClone.BackColor = SystemColors.Highlight
                    colClone.ForeColor = SystemColors.HighlightText
                End If

                'Set font
                colClone.Font = uiF_BOLD
                ' Cells are bold unless the column asks for a light font.
                If columnFontLight = True Then colClone.Font = uiF_NORMAL

                'Set width
                colClone.Width = uiSIZE_CELL_WIDTH
                If columnWidth > 0 Then colClone.Width = uiSIZE_CELL_WIDTH * columnWidth

                'Add column
                visibleColumnsCol.Add(colClone)

            Next

            'Convert collection to array
            If visibleColumnsCol.Count Then
                visibleColumns = (From col In visibleColumnsCol Select CType(col, uiGROUP_COLUMN)).ToArray
            End If

            'Set empty values
            Dim buttons() As String = Nothing

            ' The row is narrowed by the indent used for items inside a group.
            rectVisible.Width = g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT
            Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupItem(True, itemName, visibleColumns, g, rectVisible, uiF_NORMAL, itemBackColor, mForeColor, False, False, False, itemIsSelected, buttons, uiSF_LEFT, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            'Add tracked items
            For Each item2 As uiTRACKED_ITEM In trackedItems

                'Switch item
                Select Case item2.Style

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' Only columns given a clipboard value above become ClipboardText items.
                        ' Other cells get no click action.
                        If item2.Tag Is Nothing Then Continue For
                        If item2.Tag.Tag Is Nothing Then Continue For

                        'Change style and tag to text copy button
                        item2.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                        item2.Tag = item2.Tag.Tag

                        'Add item to list if not handled
                        If item2.Tip.Length Then
                            item2.ToolTip = New ToolTip
                        End If

                        mTrackedItems.Add(item2, Nothing)
                        Continue For

                    Case uiSTYLES_TRACKED_ITEM.Text

                        'Set properties
                        item2.Tag = item
                        ' Clicking the name gives a Weapon item carrying the whole item node.
                        item2.Style = uiSTYLES_TRACKED_ITEM.Weapon
                        item2.Selected = itemIsSelected

                        'Add item to list if not handled
                        If item2.Tip.Length Then item2.ToolTip = New ToolTip
                        mTrackedItems.Add(item2, Nothing)
                        Continue For

                    Case Else
                        If item2.Tip.Length Then
                            item2.ToolTip = New ToolTip
                            mTrackedItems.Add(item2, Nothing)
                        End If
                End Select
            Next
        End If


        'Increase position
        dy += uiSIZE_GROUP_HEIGHT
        ' Striping alternates for every row, including rows outside the clip.
        mNextItemIsOdd = Not mNextItemIsOdd

    End Sub

    'Update military page
    '
    Public Sub Update()

        'Rebuild groups if necessary
        CreateGroups(mFilterMask)

        'Draw page
        Painting()

    End Sub

    'User typed new filter text
    Protected Overrides Sub Filtering(ByVal mask As String)
        ' An empty mask is stored as Nothing so every later check only has to test for Nothing.
        If mask.Length = 0 Then mask = Nothing
        mFilterMask = mask

        'Reset group state if all is removed
        If mask Is Nothing Then

            'Set last state
            For Each group As GroupState In mGroupsState

                'Check if there is a state defined
                If Not (group.RestoreToState Is Nothing) Then
                    ' Clearing the filter restores each saved state once and then forgets it.
                    group.State = CBool(group.RestoreToState)
                    group.RestoreToState = Nothing
                End If
            Next

        Else

            'Get current group state and collapse all
            For Each group As GroupState In mGroupsState
                ' RestoreToState is only set while empty, so the state from before the first
                ' filter character survives later keystrokes.
                If group.RestoreToState Is Nothing Then group.RestoreToState = group.State
                group.State = False
            Next

        End If

        'Rebuild groups
        CreateGroups(mFilterMask)

        'Draw page
        Painting()

    End Sub

    'Rebuild list of groups (if data changed)
    Public Sub CreateGroups(Optional ByVal mask As String = Nothing)

        'Init groups and cycle through all items available
        '------------------------
        'Reset mask if lengt = 0
        If Not (mask Is Nothing) Then
            ' A mask of only spaces counts as no filter.
            If Len(mask.Trim) = 0 Then mask = Nothing
        End If

        'Exit if all is not set
        '--------------------------
        If Military Is Nothing Or Military_Defaults Is Nothing Then Exit Sub

        'Set new groups
        Dim newGroups As New Collection
        Dim newTopGroups As New SortedList(Of String, uiGROUP)
        Dim newGroups2 As New SortedList(Of String, uiGROUP)

        'Get top groups
        '----------------------------
        For Each g As xml_node In Military_Defaults("groups").Nodes
            If g("top_group") Is Nothing And Not (g("index") Is Nothing) Then
                ' Groups with a columns_group are not top groups here; they are built from
                ' Military below.
                If g("columns_group") IsNot Nothing Then Continue For

                'Check if new group needs to be created
                Dim groupId As String = g("id")
                ' Collapsed state is carried over by id from the previous group list. Groups not
                ' found there start collapsed.
                Dim groupCollapsed As Boolean = True
                If Not mGroups Is Nothing Then
                    If mGroups.Contains(groupId) Then
                        groupCollapsed = mGroups(groupId).Collapsed
                    End If
                End If

                'Create new group object
                Dim item2 As uiGROUP = New uiGROUP(groupId, groupCollapsed, Nothing, Nothing)
                item2.Items = New Collection
                item2.Tag = g

                'Add group
                newTopGroups.Add(g("index"), item2)
            End If
        Next

        'Add topgroups to new groups
        For Each g As KeyValuePair(Of String, uiGROUP) In newTopGroups
            newGroups.Add(g.Value, g.Value.Tag("id"))
        Next
        newTopGroups = Nothing

        'Get items of bottom groups
        '----------------------------------
        'Get military into groups
        For Each g As xml_node In Military.Nodes

            'Check if new group needs to be created
            Dim groupId As String = g("id")
            Dim groupCollapsed As Boolean = True
            If Not mGroups Is Nothing Then
                If mGroups.Contains(groupId) Then
                    groupCollapsed = mGroups(groupId).Collapsed
                End If
            End If

            'Create new group object
            Dim group As uiGROUP = New uiGROUP(groupId, groupCollapsed, Nothing, Nothing)
            group.Items = New Collection
            group.Tag = g

            'Go through each group and get all objects
            Dim filteredObjects As New SortedList(Of String, xml_node)
            Dim name As String = Nothing
            For Each item As xml_node In g.Nodes

                'Get name
                name = Languages.GetText(item("properties.identification.name"))

                'Skip if mask doesn't match
                If Not (main.CheckFilterMask(mask, item, name)) Then Continue For

                'Add item to filtered list
                filteredObjects.Add(name & "_" & item("id"), item)
            Next
            For Each item As KeyValuePair(Of String, xml_node) In filteredObjects
                Dim subItem As xml_node = item.Value
                ' Items are keyed by id in the group Collection. A second item with the same id
                ' makes Add throw.
                Dim subItemId As String = subItem("id")

                'Add to items
                group.Items.Add(subItem, subItemId)

            Next
            filteredObjects = Nothing


            'Add topgroups item
            newGroups2.Add(g("index").ToString, group)

        Next

        'Build group structure
        '------------------------
        For Each g As KeyValuePair(Of String, uiGROUP) In newGroups2

            Dim group As uiGROUP = g.Value
            Dim groupId As String = g.Value.Id

            'Only add group if it has items
            If group.Items.Count Then

                'Check to which top group the group belongs
                If group.Tag("top_group") Is Nothing Then
                    newGroups.Add(group, groupId)
                Else

                    'Check if group is in collection
                    Dim groupName As String = group.Tag("top_group")
                    ' A group whose top_group names no known top group is left out of the tree.
                    If newGroups.Contains(groupName) Then

                        'Get subgroup list
                        newGroups.Item(groupName).Items.Add(group, groupId)

                    End If
                End If

            End If

        Next
        newGroups2 = Nothing

        'Remove empty groups
        Dim emptyGroups As New Collection
        ' Empty top groups are collected first and removed afterwards, because a Collection cannot
        ' be changed while For Each walks it.
        For Each item As uiGROUP In newGroups
            If item.Items.Count = 0 Then emptyGroups.Add(item.Id, item.Id)
        Next
        For Each id As String In emptyGroups
            newGroups.Remove(id)
        Next


        'Set new groups
        '----------------------
        mGroups = newGroups


    End Sub

    'use clicked on column
    'Change sorting and order
    '
    Protected Overrides Sub GroupColumnClicked(ByVal item As uiGROUP_COLUMN)

        'Exit if no xml node is defined
        If item.Parent Is Nothing Or item.Tag Is Nothing Then Exit Sub
        If TypeOf (item.Parent) IsNot xml_node Or TypeOf (item.Tag) IsNot xml_node Then Exit Sub

        'Get group / column id
        Dim groupId As String = item.Parent("id")
        Dim colName As String = item.Tag("id")
        If groupId Is Nothing Or colName Is Nothing Then Exit Sub

        'Increase sorting, reset to 0 if not increasing
        Dim incValue As Double = 0.0000001

        'Check sort column and get current group
        If Not item.Parent("sort_column") = colName Then
            ' Picking a different column keeps the current sort_reverse value. Only a second click
            ' on the same column flips the direction.
            item.Parent("sort_column") = colName
        Else

            'Increase sorting by 1
            item.Parent("sort_reverse") = Not item.Parent("sort_reverse")

            'Change increasing
            If item.Parent("sort_reverse") = True Then incValue = -incValue

        End If

        'Loop through all items and get sort value
        Dim groupItems As New SortedList(Of String, xml_node)
        Dim groupItemsNumeric As New SortedList(Of Double, xml_node)
        Dim sortValue As String = Nothing
        Dim sortColumn As xml_node = Military_Defaults("columns").Nodes(item.Parent("columns_group")).Nodes(colName)
        For Each listItem As xml_node In item.Parent.Nodes


            'Get value
            sortValue = listItem(sortColumn("value"))
            ' A missing value sorts as the tiny number incValue, which is just above or below 0
            ' depending on direction, so it sorts with the numbers rather than the text.
            If sortValue Is Nothing Then sortValue = incValue

            'Sort numeric / string
            If IsNumeric(sortValue) Then

                'Check if already in list
                While groupItemsNumeric.ContainsKey(sortValue)
                    ' Equal numeric values are nudged by incValue until the key is unique, so
                    ' three items of 5 become 5, 5.0000001 and 5.0000002. In reverse order the
                    ' nudge is negative, and after Reverse the tied items still come out in their
                    ' original order.
                    sortValue += incValue
                End While

                'Add to numeric list
                groupItemsNumeric.Add(sortValue, listItem)

            Else

                'Get translation if defined
                If sortColumn("translate") = True Then sortValue = Languages.GetText(sortValue)
                sortValue = sortValue & "_" & listItem("id")

                'Add to string list
                groupItems.Add(sortValue, listItem)

            End If


        Next

        'Remove current group
        '---------------------
        Dim filterGroup As uiGROUP = Nothing
        ' A group that is not a top group is searched inside every top group, and the last match
        ' found is used.
        If mGroups.Contains(groupId) Then
            filterGroup = mGroups.Item(groupId)
        Else

            'Check if its a top group item
            For Each topGroup As uiGROUP In mGroups
                Dim ttGroup As uiGROUP = GetSubGroupById(topGroup, groupId)
                If Not (ttGroup Is Nothing) Then filterGroup = ttGroup
            Next

        End If
        If filterGroup Is Nothing Then Exit Sub

        'Add new sorted items
        filterGroup.Items.Clear()
        ' The sort lists run ascending, so the reverse direction walks them backwards.
        If item.Parent("sort_reverse") = True Then

            'Reverse string list
            If groupItems.Count > 0 Then
                For Each kvItem As KeyValuePair(Of String, xml_node) In groupItems.Reverse
                    filterGroup.Items.Add(kvItem.Value, kvItem.Value("id"))
                Next
            End If
            If groupItemsNumeric.Count > 0 Then
                'Reverse numeric list
                For Each kvItem As KeyValuePair(Of Double, xml_node) In groupItemsNumeric.Reverse
                    filterGroup.Items.Add(kvItem.Value, kvItem.Value("id"))
                Next
            End If

        Else
            'Send sorted items to group
            If groupItems.Count > 0 Then
                For Each kvItem As KeyValuePair(Of String, xml_node) In groupItems
                    filterGroup.Items.Add(kvItem.Value, kvItem.Value("id"))
                Next
            End If
            If groupItemsNumeric.Count > 0 Then
                For Each kvItem As KeyValuePair(Of Double, xml_node) In groupItemsNumeric
                    filterGroup.Items.Add(kvItem.Value, kvItem.Value("id"))
                Next
            End If

        End If
        Painting()

    End Sub

    'A button in a group was clicked
    '
    Public Overrides Sub GroupButtonClicked(ByVal buttonId As String, ByVal obj() As Object)

        Select Case buttonId

            Case "button_edit"

                'Open config editor and get sorting into order
                If Form_ColumsEditor.ShowDialog() = DialogResult.OK Then

                    'Get groups editor
                    Dim newGroup As xml_node = Form_ColumsEditor.ColumnsGroups
                    If newGroup Is Nothing Then Exit Sub
                    Dim defaultNode As xml_node = GetMilitaryDefaults()("columns")

                    'Add new node and get default values
                    For Each subNode As xml_node In newGroup.Nodes
                        ' An edited column missing its id or name gets a copy of the default one
                        ' inserted at position 1.
                        Dim colNode As xml_node = defaultNode.Nodes(subNode("id"))
                        Dim nameNode As xml_node = colNode.Nodes("name")
                        Dim idNode As xml_node = colNode.Nodes("id")
                        If subNode.Nodes.Contains("id") = False Then subNode.Nodes.Add(idNode.Clone(True, True), idNode("id"), 1)
                        If subNode.Nodes.Contains("name") = False Then subNode.Nodes.Add(nameNode.Clone(True, True), nameNode("id"), 1)
                    Next

                    'Remove default column node
                    Military_Defaults.RemoveSubNodes({"columns"})
                    ' The edited columns node replaces the old one as a whole.
                    Military_Defaults.Nodes.Add(newGroup)
                    Painting()

                End If

            Case "button_add"

                'Exit if not all items are defined
                If Not (buttonId = "button_add" And obj.Length > 1) Then Exit Sub

                'Check if first is collection type
                If Not (TypeOf (obj(0)) Is Collection) Then Exit Sub

                'Loop through all columns and add them to a droplist
                Dim newDropList As New Collection
                Dim selectedIndex As Integer = 0
                Dim dropListWidth As Integer = 0
                Dim dropListIndex As Integer = 1
                Dim measureGraphics As Graphics = Container.CreateGraphics
                For Each item As xml_node In obj(0)
                    ' Only columns not marked default are offered, numbered from 1 in the order
                    ' they appear.
                    If Not CBool(item("default")) Then

                        'Get name
                        Dim dropListItemName As String = Languages.GetText(item("name"))
                        ' The drop list is as wide as the widest name plus 10 px.
                        Dim dropListItemWidth As Single = measureGraphics.MeasureString(dropListItemName, uiF_NORMAL).Width + 10
                        If dropListItemWidth > dropListWidth Then dropListWidth = dropListItemWidth

                        'Create item and add
                        Dim dropListItem As New Form_DropList.DropListItem
                        dropListItem.Name = dropListItemName
                        dropListItem.Index = dropListIndex
                        dropListItem.ForeColor = mForeColor
                        ' Hidden columns are still listed but shown in gray.
                        If item("hidden") Then dropListItem.ForeColor = Color.Gray
                        newDropList.Add(dropListItem, dropListIndex)

                        'Increase index
                        dropListIndex += 1
                    End If
                Next

                measureGraphics.Dispose()

                'Create droplist
                mDropList = New Form_DropList
                mDropList.SetList(newDropList, selectedIndex, obj(1))
                mDropList.ShowDropList(dropListWidth, Cursor.Position.X, Cursor.Position.Y)

            Case "button_left"
                If Not (buttonId = "button_left" And obj.Length = 1) Then Exit Sub
                ' The left and right buttons are only tracked while there is room to move, so each
                ' click shifts the start by one within range.
                CType(obj(0), xml_node)("startColumn") -= 1
                Painting()

            Case "button_right"
                If Not (buttonId = "button_right" And obj.Length = 1) Then Exit Sub
                CType(obj(0), xml_node)("startColumn") += 1
                Painting()

        End Select

    End Sub

    'Droplist changed (column clicked)
    '
    Protected Overrides Sub DropListSelectChanged(ByVal tag As Object, ByRef selectedIndex As Integer)

        'Exit if no tag is defined
        If tag Is Nothing Then Exit Sub
        If TypeOf (tag) IsNot xml_node Then Exit Sub

        'Get group
        Dim cGroup As String = tag("columns_group")
        If cGroup Is Nothing Then Exit Sub

        ' selectedIndex is zero-based while Nodes counts from 1.
        Dim node As xml_node = Military_Defaults("columns").Nodes(cGroup).Nodes(selectedIndex + 1)

        'Enable / Disable item
        Dim hidden As Boolean = node("hidden")
        hidden = Not hidden
        ' After the toggle, true means the column is now hidden.
        node("hidden") = hidden

        'Change sorting if to be removed
        If hidden = True And tag("sort_column") = node("id") Then tag("sort_column") = "name"
        Painting()

    End Sub

    'Event item was clicked and changed to selected
    '
    Public Overrides Sub RaiseEvent_ItemClicked(ByVal item As Object)
        ' Only the id is kept, so the selection survives CreateGroups replacing the group objects.
        Dim node As xml_node = item
        mSelectedItem = node("id")
        Painting()
    End Sub


    'Helper functions
    'Loop through all objects of a group and get a count of the items
    Private Function GetGroupSubItemsCount(ByVal group As uiGROUP) As Integer
        If group Is Nothing Then Return 0
        If group.Items Is Nothing Then Return 0
        Dim itemCount As Integer = 0
        For Each o As Object In group.Items
            If TypeOf (o) Is xml_node Then
                itemCount += 1
            ElseIf TypeOf (o) Is uiGROUP Then
                itemCount += GetGroupSubItemsCount(o)
            End If
        Next
        Return itemCount
    End Function

    ''' <summary>
    ''' Depth-first search that returns the first nested group with this id, or Nothing.
    ''' </summary>
    Private Function GetSubGroupById(ByVal group As uiGROUP, ByVal subGroupId As String) As uiGROUP
        If group Is Nothing Or subGroupId Is Nothing Then Return Nothing
        For Each item As Object In group.Items
            If TypeOf (item) Is uiGROUP Then

                'Get id, check if this can be added
                Dim iGroup As uiGROUP = CType(item, uiGROUP)
                If iGroup.Id = subGroupId Then
                    Return iGroup
                End If

                'Check subitems, continue if items are there
                If Not (iGroup.Items Is Nothing) Then
                    Dim subItems As uiGROUP = GetSubGroupById(iGroup, subGroupId)
                    If Not (subItems Is Nothing) Then
                        Return subItems
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Function GetMaxVisibleColumns(ByVal g As Graphics, ByVal dx As Integer, ByVal mainColumn As uiGROUP_COLUMN, ByVal visibleColumns As Collection, ByVal startColumn As Integer) As Integer

        'Loop through all columns and get max available
        Dim maxColumns As Integer = 0
        ' Available width is the clip width minus the indent, two default cell widths and 3 px.
        Dim maxGroupWidth As Integer = g.VisibleClipBounds.Width - dx - uiSIZE_CELL_WIDTH * 2 - 3
        Dim maxItemWidth As Integer = 0

        'Loop through all items and add to width / count up max
        For i As Integer = startColumn To visibleColumns.Count

            'Get column
            Dim subColumn As xml_node = visibleColumns(i)

            'Check width
            Dim addWidth As Integer = (uiSIZE_CELL_WIDTH + 3) * uiColumnWidthFactor

            'Add width if defined (else default width)
            If Not (subColumn("width") Is Nothing) Then addWidth *= subColumn("width")

            'Check if max width reached
            If maxItemWidth + addWidth > maxGroupWidth Then Exit For

            'Add width
            maxItemWidth += addWidth
            ' Each column costs (uiSIZE_CELL_WIDTH + 3) × uiColumnWidthFactor, times its width
            ' when set. Counting stops at the first column that does not fit, even if later ones
            ' are narrower.
            maxColumns += 1

        Next

        Return maxColumns

    End Function


End Class
