Imports System.Drawing.Drawing2D

''' <summary>
''' Draws the build costs of the selected item onto a panel and answers clicks on it. Painting
''' allocates an off-screen buffer and then calls Paint_BuildCosts, which draws the resource balance
''' and the build time. Every drawing step moves the shared ByRef dy down by one row, so the final
''' dy marks the bottom of the content. While drawing, each clickable area is added to
''' mTrackedItems, and the handlers read those areas back through their tags.
''' </summary>
Public Class page_BuildCosts
    Inherits ui_Page_Template

    ''' <summary>
    ''' Holds the node whose costs are shown. When nothing is set, or the node is a complex,
    ''' Painting only clears the background.
    ''' </summary>
    Private mItem As xml_node
    ''' <summary>
    ''' GroupButtonClicked switches this value between Name and Amount, and Paint_BuildCosts hands
    ''' it to SortBalance before the rows are drawn.
    ''' </summary>
    Private mSortBuild As uiSortMethods = uiSortMethods.Name
    ''' <summary>
    ''' The order of this array matters. DropList_Activate uses each position as the list item
    ''' index, and SelectChanged turns the chosen index back into an entry of this array. Each entry
    ''' is also the attribute name that holds the price on every balance node.
    ''' </summary>
    Private mPrices() As String = {"price_min", "price_average", "price_max"}
    ''' <summary>
    ''' Starts with the maximum price. The field initializers run in declaration order, so mPrices
    ''' must stay declared above this line.
    ''' </summary>
    Private mBuildPriceId As String = mPrices(2)

    ''' <summary>
    ''' The container may be Nothing. In that case the colours stay black on white and no panel
    ''' events are wired.
    ''' </summary>
    Public Sub New(container As Windows.Forms.Panel, scroll As myVScrollBar, inputBox As Windows.Forms.TextBox)
        Me.Container = container
        Me.Scroll = scroll

        '/// Design
        mForeColor = Color.Black
        ' These are the fallback colours when there is no container; a given panel's own colours
        ' replace them.
        mBackColor = Color.White
        If Me.Container IsNot Nothing Then
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor
            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
            AddHandler Me.Container.MouseDoubleClick, AddressOf MouseDoubleClick
            AddHandler Me.Container.MouseDown, AddressOf MouseDown
            AddHandler Me.Container.MouseUp, AddressOf MouseUp
        End If

        ' The scroll bar starts with an empty range at zero.
        If Me.Scroll IsNot Nothing Then
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            ' ValueChanged and Scrolling both lead to the same Scrolling handler, so setting the
            ' value by code and scrolling by the user repaint the same way.
            AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling '/// Value set
            AddHandler Me.Scroll.Scrolling, AddressOf Scrolling    '/// Scroll Wheel or arrowKeys
        End If

        '/// Init Vars
        mGroupsState = New Collection
        mGroups = New Collection
        ' The wares' on/off states, keyed by ware id. GetBalanceTotalPrice fills it lazily, and it
        ' is never cleared when Item changes, so a ware that was switched off stays off for the
        ' next item that needs it.
        mEnabledWares = New Collection
        ' While this flag is False, Painting draws but skips UpdateScroll.
        mEventEnabled = True

    End Sub

    Public Property Item As xml_node
        Get
            Return mItem
        End Get
        Set(value As xml_node)
            ' Setting the property always triggers a repaint, even when the same node is set
            ' again.
            mItem = value
            '/// Ignore if its a complex
            If mItem IsNot Nothing AndAlso mItem("class") = "complex" Then mItem = Nothing
            Painting()
        End Set
    End Property

    '/// Update ListBox
    Protected Overrides Sub Painting()
        If Container Is Nothing Then Exit Sub
        ' When the call comes from another thread, Invoke runs Painting again on the UI thread,
        ' and this call returns without drawing.
        If Container.InvokeRequired Then
            '/// Invoke until control is visible and InvokeRequired is false
            Container.Invoke(New PaintDelegate(AddressOf Painting))
            Exit Sub
        End If

        Dim scrollValue As Long = 0
        If Scroll IsNot Nothing Then scrollValue = Scroll.Value
        ' The content is shifted up by the scroll offset. For example, a top padding of 4 and a
        ' scroll value of 100 give dy = -96, so the first rows lie above the visible area and are
        ' skipped, but they still move dy down.
        Dim dy As Integer = Container.Padding.Top - scrollValue
        Dim dx As Integer = Container.Padding.Left

        '/// Store current Tracking
        InitTrackedItems()


        Dim g As Graphics
        Dim dbuff As BufferedGraphics
        Dim allocGraphics As Graphics = Nothing
        Try
            ' Everything is drawn into an off-screen buffer and then copied to the panel in one
            ' step. If the buffer cannot be allocated, Painting leaves without drawing anything.
            allocGraphics = Container.CreateGraphics
            dbuff = BufferedGraphicsManager.Current.Allocate(allocGraphics, Container.DisplayRectangle)
            g = dbuff.Graphics
        Catch ex As Exception
            If allocGraphics IsNot Nothing Then allocGraphics.Dispose()
            Exit Sub
        End Try

        Dim pen As Pen = New Pen(Color.LightGray, 1)

        g.Clear(mBackColor)

        '/// Draw Items
        If mItem IsNot Nothing AndAlso TypeOf (mItem) Is xml_node Then
            ' Paint_BuildCosts moves dy, so afterwards dy holds the bottom edge of the whole
            ' content.
            Paint_BuildCosts(g, dx, dy, Item)
        End If

        ' The finished buffer is rendered onto a fresh Graphics of the panel, and after that the
        ' drawing objects are disposed.
        Using targetGraphics As Graphics = Container.CreateGraphics
            dbuff.Render(targetGraphics)
        End Using
        pen.Dispose()
        g.Dispose()
        dbuff.Dispose()
        allocGraphics.Dispose()

        If Not mEventEnabled Then Exit Sub

        ' UpdateScroll receives the scroll value used for this paint and the final dy.
        UpdateScroll(scrollValue, dy)
    End Sub

    ''' <summary>
    ''' Stations use the build cost of the whole station, and every other item uses the build cost
    ''' of its connection. In both cases the result is a node whose children are the ware lines and
    ''' whose "time" attribute is the build time.
    ''' </summary>
    Private Sub Paint_BuildCosts(g As Graphics, dx As Integer, ByRef dy As Integer,
                                       buildItem As xml_node)
        ' When the panel is hidden, nothing is drawn and dy is not moved.
        If Not Container.Visible Then Exit Sub

        Dim balance As Collection = Nothing
        Dim build As xml_node = Nothing
        Dim time As Long = 0
        If buildItem("class") = "station" Then
            '/// Get Total Balance
            build = GetStationBuildcost(buildItem)
            If build IsNot Nothing Then
                '/// Draw Build Resources
                balance = build.Nodes
                SortBalance(balance, mSortBuild)
                time = build("time")
            End If
        Else
            '/// Get Connection Buildcost
            build = GetConnectionBuildcost(buildItem)
            If build IsNot Nothing Then
                '/// Draw Build Resources
                balance = build.Nodes
                SortBalance(balance, mSortBuild)

                time = build("time")
            End If
        End If

        ' The balance stays Nothing when no build cost was found. Paint_ResourceBalance then draws
        ' nothing, but Paint_Total still draws a build time of 0.
        Paint_ResourceBalance(g, dx, dy, balance, "buildbalance", "{1001,7925}", mBuildPriceId)
        Paint_Total(g, dx, dy, time)
    End Sub

    ''' <summary>
    ''' Draws one caption row. When the group is expanded, it also draws one row per ware and a
    ''' total row. Every row moves dy down, even when it lies outside the visible area, so the
    ''' layout and the scroll height always cover the whole list.
    ''' </summary>
    Private Sub Paint_ResourceBalance(g As Graphics, dx As Integer, ByRef dy As Integer,
                                      balance As Collection, groupId As String, groupName As String, priceId As String)
        ' A Count of zero converts to False, so an empty balance draws nothing and leaves dy
        ' unchanged.
        If balance IsNot Nothing AndAlso balance.Count Then
            Dim collapsed As Boolean = True
            '/// Innerbox
            Dim dItem As Rectangle
            '/// Group
            If mGroups.Contains(groupId) Then collapsed = mGroups(groupId).Collapsed
            '/// Groups
            SetGroup(groupId, collapsed, True)

            '/// Groupbar
            Dim groupColumn As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
            ' The second column shows the totals or prices; the first column shows the labels or
            ' amounts.
            Dim columnAmount As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
            Dim gColumns() As uiGROUP_COLUMN = {groupColumn, columnAmount}
            Dim buttons() As String = Nothing
            dItem = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            ' This is reset so that the first ware row always gets the normal background colour.
            mNextItemIsOdd = True

            ' The total is computed before any row is drawn. This also adds every ware not seen
            ' before to mEnabledWares, and the ware loop below needs that, because indexing a
            ' Collection with a missing key throws.
            Dim totalPrice As Long = GetBalanceTotalPrice(balance, priceId)
            '/// Next Group
            If Not RectangleF.Intersect(g.VisibleClipBounds, dItem).IsEmpty Then
                dItem = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                If Not RectangleF.Intersect(g.VisibleClipBounds, dItem).IsEmpty Then
                    ' A collapsed caption shows the price name and the total on the right. For
                    ' example, a total of 1234567 formatted as "### ### ### ### ##0" gives "1 234
                    ' 567" once the leading spaces are trimmed.
                    If collapsed Then
                        groupColumn.Text = GetPriceName(priceId) & ":"
                        groupColumn.Format = uiSF_RIGHT

                        columnAmount.Text = Format(totalPrice, "### ### ### ### ##0").Trim & Languages.GetText(" {1001,101}")
                        columnAmount.Format = uiSF_RIGHT
                        columnAmount.Font = uiF_BOLD
                    Else
                        groupColumn.Text = Languages.GetText("{1001,1202}").Trim
                        ' Here the column holds the raw price id. The GroupColumn case below uses
                        ' that id to find this cell and put the price drop list in its place.
                        columnAmount.Text = priceId
                        '/// Sortbutton
                        Select Case mSortBuild
                            Case uiSortMethods.Amount
                                buttons = {"button_sort_name"}
                            Case uiSortMethods.Name
                                buttons = {"button_sort_amount"}
                        End Select
                    End If
                    Dim gItems As uiTRACKED_ITEM() = uiDraw_GroupCaption(True, Languages.GetText(groupName).Trim, gColumns, collapsed, g, dItem, uiF_BOLD, mGroupBackColor, mForeColor, False, False, buttons)

                    '/// Tooltip
                    For Each trackedItem As uiTRACKED_ITEM In gItems
                        Select Case trackedItem.Style
                            Case uiSTYLES_TRACKED_ITEM.CheckBox
                                Continue For

                            Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                                ' The collapser is tagged with this group's entry from mGroups, so
                                ' a click can reach the group's state.
                                trackedItem.Tag = mGroups(groupId)
                                mTrackedItems.Add(trackedItem)

                            Case uiSTYLES_TRACKED_ITEM.Text
                                If trackedItem.Tip.Length = 0 Then Continue For
                                trackedItem.ToolTip = New ToolTip
                                mTrackedItems.Add(trackedItem)

                            Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                '/// Pricename: ID = item.tag, Column: Id = groupID , Price as Text
                                If trackedItem.Tag.Text = priceId Then
                                    Dim priceName As String = GetPriceName(priceId) & Languages.GetText(", {1001,101}")
                                    '/// dropList Small Button like
                                    Dim dropItem As uiTRACKED_ITEM = uiDRAW_DropList(priceName, g, trackedItem.DrawRect, mForeColor, mBackColor, False, True, Nothing)
                                    If dropItem.Tip.Length <> 0 Then dropItem.ToolTip = New ToolTip()
                                    dropItem.Tag = New Object() {priceName, groupId, priceId}
                                    mTrackedItems.Add(dropItem)
                                    Continue For
                                End If

                                If trackedItem.Tip.Length = 0 Then Continue For
                                trackedItem.ToolTip = New ToolTip
                                mTrackedItems.Add(trackedItem)

                            Case uiSTYLES_TRACKED_ITEM.SVGButton
                                ' The original tag is kept, and the pair {"balance", groupId} is
                                ' added. GroupButtonClicked checks for that pair, with
                                ' "buildbalance" as the id, before it switches the sort.
                                trackedItem.Tag = New Object() {trackedItem.Tag, New Object() {"balance", groupId}}
                                trackedItem.BackColor = mBackColor
                                mTrackedItems.Add(trackedItem)

                        End Select
                    Next

                End If
            End If

            ' The caption height is added even when the caption was not drawn.
            dy += dItem.Height

            ' In the ware rows both columns are right-aligned and lose the caption background.
            If Not collapsed Then
                '/// remove collapser caption
                groupColumn.Font = uiF_BOLD
                groupColumn.Format = uiSF_RIGHT
                groupColumn.BackColor = mBackColor
                columnAmount.Font = uiF_NORMAL
                columnAmount.Format = uiSF_RIGHT
                columnAmount.BackColor = mBackColor

                '/// Indent Ware
                dx += uiSIZE_CELL_HEIGHT

                '/// Check next Bar if event false stop
                buttons = Nothing

                For Each node As xml_node In balance
                    Dim wareId As String = node("id")
                    ' This lookup needs the entry that GetBalanceTotalPrice created for this ware.
                    Dim enabled As Boolean = mEnabledWares(wareId)("enabled")

                    '/// Next Group
                    dItem = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                    ' Only rows that touch the visible area are drawn, but dy and the odd/even
                    ' alternation move on for every row.
                    If Not RectangleF.Intersect(g.VisibleClipBounds, dItem).IsEmpty Then
                        '/// Alternating Background Color
                        Dim backColor As Color = mBackColor
                        If Not mNextItemIsOdd Then backColor = mEvenBackColor
                        Dim srcWareName As String = Languages.GetText(node("name"))
                        Dim ammount As Single = node("amount")            '/// Ammount
                        ' The row cost is amount times price. For example, 120 × 58 shows "6 960".
                        Dim price As Single = node(priceId)
                        '/// Find Transportcolor
                        Dim iconColor As Color = ui_WareTransportColor(module_ware.Wares(node("id"))("transport"))
                        Dim groupTextColor As Color = Color.Gray


                        '/// Groupbar
                        groupColumn.Text = Format(ammount, "### ### ### ### ##0").Trim
                        columnAmount.Text = Format(ammount * price, "### ### ### ### ##0").Trim
                        columnAmount.ForeColor = mForeColor

                        ' A disabled ware shows "---" in a dimmed colour, matching its exclusion
                        ' from the total.
                        If Not enabled Then
                            columnAmount.ForeColor = SystemColors.ControlDark
                            columnAmount.Text = "---"
                        End If
                        '/// Ware fill
                        groupColumn.BackColor = backColor
                        columnAmount.BackColor = backColor

                        Dim gItems As uiTRACKED_ITEM() = uiDraw_GroupItem(True, srcWareName, gColumns, g, dItem, uiF_NORMAL, backColor, iconColor, False, True, enabled, False, buttons)

                        '/// Tooltip
                        For Each trackedItem As uiTRACKED_ITEM In gItems
                            Select Case trackedItem.Style
                                Case uiSTYLES_TRACKED_ITEM.Text
                                    trackedItem.Tag = module_ware.Wares(node("id"))
                                    trackedItem.Style = uiSTYLES_TRACKED_ITEM.Ware
                                    If trackedItem.Tip.Length <> 0 Then trackedItem.ToolTip = New ToolTip
                                    mTrackedItems.Add(trackedItem)

                                Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                    If trackedItem.Tip.Length = 0 Then Continue For
                                    trackedItem.ToolTip = New ToolTip
                                    mTrackedItems.Add(trackedItem)

                                Case uiSTYLES_TRACKED_ITEM.CheckBox
                                    ' The checkbox is bound to the shared ware_state node, the
                                    ' same node that GetBalanceTotalPrice reads on the next paint.
                                    trackedItem.Tag = mEnabledWares(wareId)
                                    trackedItem.BackColor = mBackColor
                                    trackedItem.Tip = "enabled"
                                    mTrackedItems.Add(trackedItem)

                            End Select
                        Next
                    End If

                    dy += dItem.Height
                    ' The rows alternate between the normal and the even background colour.
                    mNextItemIsOdd = Not mNextItemIsOdd
                Next
                '/// Total Balance
                dItem = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                '/// Next Group
                If Not RectangleF.Intersect(g.VisibleClipBounds, dItem).IsEmpty Then
                    '/// Alternating Background Color
                    Dim backColor As Color = mBackColor
                    ' The total row continues the alternation of the ware rows.
                    If Not mNextItemIsOdd Then backColor = mEvenBackColor

                    '/// Collect GroupBar Columns
                    gColumns = {groupColumn}
                    Dim groupTextColor As Color = Color.Gray

                    '/// Groupbar
                    groupColumn.Text = Format(Math.Abs(totalPrice), "### ### ### ### ##0").Trim
                    If totalPrice > 0 Then groupTextColor = mForeColor

                    groupColumn.ForeColor = groupTextColor
                    groupColumn.BackColor = backColor

                    Dim gItems As uiTRACKED_ITEM() = uiDraw_GroupItem(True, Languages.GetText("{1001,2442}"), gColumns, g, dItem, uiF_BOLD, backColor, mForeColor, False, False, False, False, Nothing, uiSF_RIGHT)
                    '/// Tooltip
                    For Each trackedItem As uiTRACKED_ITEM In gItems
                        Select Case trackedItem.Style
                            Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                                If trackedItem.Tip.Length = 0 Then Continue For
                                trackedItem.ToolTip = New ToolTip
                                mTrackedItems.Add(trackedItem)

                        End Select
                    Next

                End If
                '/// reset Indent
                dx -= uiSIZE_CELL_HEIGHT

                ' This moves dy past the total row, so that Paint_Total starts below it.
                dy += dItem.Height
            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws a single bold row that holds the build time formatted by ui_FormatTime. The row is
    ''' drawn even when the time is 0.
    ''' </summary>
    Private Sub Paint_Total(g As Graphics, dx As Integer, ByRef dy As Integer, time As Long)
        ' The column is two cells wide plus 3 pixels, with the fraction cut off. For example, a
        ' cell width of 60 gives 123.
        Dim columnWidth As Integer = Fix(uiSIZE_CELL_WIDTH * 2) + 3
        Dim groupColumn As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mGroupBackColor, mForeColor, columnWidth, uiSTYLES_STATE_ICON.NONE)
        Dim gColumns() As uiGROUP_COLUMN = {groupColumn}

        Dim dItem As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        '/// Next Group
        If Not RectangleF.Intersect(g.VisibleClipBounds, dItem).IsEmpty Then
            groupColumn.Text = ui_FormatTime(time, True)

            Dim gItems As uiTRACKED_ITEM() = uiDraw_GroupItem(True, Languages.GetText("{1001,8508}"), gColumns, g, dItem, uiF_BOLD, mGroupBackColor, mForeColor, False, False)
            '/// Tooltip
            For Each trackedItem As uiTRACKED_ITEM In gItems
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                        If trackedItem.Tip.Length = 0 Then Continue For
                        trackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(trackedItem)

                End Select
            Next
        End If

        ' The row height is added even when the row is outside the visible area.
        dy += dItem.Height

    End Sub

    ''' <summary>
    ''' Lets callers redraw the page without setting Item again.
    ''' </summary>
    Public Sub Update()
        Painting()
    End Sub

    ''' <summary>
    ''' obj(0) is taken as the tag and obj(1) as the id; buttonId only matters for the amount tuner.
    ''' </summary>
    Public Overrides Sub GroupButtonClicked(buttonId As String, obj() As Object)
        '/// Extract Button Identification
        Dim tag As Object = Nothing
        Dim id As String = Nothing

        ' Calls with fewer than two entries are ignored.
        If obj Is Nothing OrElse obj.Length < 2 Then Exit Sub
        tag = obj(0) : id = obj(1)

        If tag Is Nothing And id Is Nothing Then Exit Sub

        If TypeOf (tag) Is String Then
            If tag = "balance" AndAlso id = "buildbalance" Then
                ' Only Amount and Name alternate; any other sort method is left as it is.
                If mSortBuild = uiSortMethods.Amount Then
                    mSortBuild = uiSortMethods.Name
                ElseIf mSortBuild = uiSortMethods.Name Then
                    mSortBuild = uiSortMethods.Amount
                End If
                Painting()
            End If
        ElseIf TypeOf (tag) Is xml_node Then
            ' The amount tuner moves the value by one and clamps it to 0 to amount_max. For
            ' example, amount 5 with a maximum of 5 and "button_increase" gives 6, which is
            ' clamped back to 5. The result is written to the node's attribute named by id.
            If id = "amount" Then
                '/// Value Tuner
                Dim amount As Long = tag("amount")
                Dim max As Long = tag("amount_max")
                Select Case buttonId
                    Case "button_increase"
                        amount += 1
                    Case "button_decrease"
                        amount -= 1
                End Select
                If amount < 0 Then amount = 0
                If amount > max Then amount = max

                tag(id) = amount

                Painting()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sums amount × price over the enabled wares and registers unseen wares as enabled on the way.
    ''' For example, wares A (10 × 50) and B (4 × 200) with B disabled give 500. An empty balance
    ''' gives 0.
    ''' </summary>
    Private Function GetBalanceTotalPrice(balance As Collection, priceId As String) As Long
        Dim totalPrice As Long = 0

        For Each node As xml_node In balance
            '/// Get State
            Dim enabled As Boolean = True
            Dim wareId As String = node("id")
            If Not mEnabledWares.Contains(wareId) Then
                Dim wareState As New xml_node("ware_state")
                wareState("enabled") = enabled
                mEnabledWares.Add(wareState, wareId)
            Else
                enabled = mEnabledWares(wareId)("enabled")
            End If

            '/// Only enabled Items
            If enabled Then
                '/// Add Price
                totalPrice += node("amount") * node(priceId)
            End If
        Next

        Return totalPrice

    End Function

    Private Function GetPriceName(priceId As String) As String
        Select Case priceId
            Case "price_min"
                Return Languages.GetText("{1041,10070}")
            Case "price_average"
                Return Languages.GetText("{1001,2980}")
            Case "price_max"
                Return Languages.GetText("{1001,3284}")
        End Select
        ' Any id other than the three known price ids gets this generic text.
        Return Languages.GetText("{1001,2808}")
    End Function

    ''' <summary>
    ''' Builds a list of the three price names and preselects the one matching tag(2). The list
    ''' opens in screen coordinates directly below the clicked item.
    ''' </summary>
    Protected Overrides Sub DropList_Activate(trackedItem As uiTRACKED_ITEM, tag As Object())
        '/// Select a defaultvalue in a Form
        Dim items As New Collection
        Dim selectedIndex As Integer = 0
        Dim obj As Object = tag(1)
        Dim append As String = Languages.GetText(", {1001,101}")
        For index = 0 To mPrices.Length - 1
            Dim listItem As New Form_DropList.DropListItem
            listItem.Name = GetPriceName(mPrices(index)) & append
            listItem.Index = index
            listItem.ForeColor = mForeColor
            items.Add(listItem, index)
            If mPrices(index) = tag(2) Then
                selectedIndex = index
            End If
        Next

        If items Is Nothing Then Exit Sub
        mDropList = New Form_DropList
        mDropList.SetList(items, selectedIndex, obj, Nothing)

        '/// Show the list
        Dim dRect As Rectangle = Container.RectangleToScreen(trackedItem.TrackRect)
        ' Subtracting 1 lets the list overlap the bottom pixel row of the item.
        mDropList.ShowDropList(trackedItem.DrawRect.Width, dRect.X, dRect.Y + trackedItem.TrackRect.Height - 1)
    End Sub

    ''' <summary>
    ''' The selected index maps straight into mPrices, and the repaint shows the new prices. The tag
    ''' is not used, because only the build balance has a price choice.
    ''' </summary>
    Private Sub SelectChanged(tag As Object, selectedIndex As Integer) Handles mDropList.SelectedIndexChanged
        mBuildPriceId = mPrices(selectedIndex)
        Painting()
    End Sub

    ''' <summary>
    ''' The reference is cleared when the list closes, so the next activation creates a new list.
    ''' </summary>
    Private Sub DropListClosed() Handles mDropList.ListClosed
        mDropList = Nothing
        Painting()
    End Sub


End Class
