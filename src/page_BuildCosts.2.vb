''' <summary>
''' Draws the build cost of the selected station or connection onto a panel: a collapsible group
''' with one row per ware showing its amount and its cost at a chosen price level, a total row, and
''' a build time row. Setting Item, Update and every user action call Painting. Painting draws into
''' an off-screen buffer on the UI thread and calls Paint_BuildCosts, which fetches the cost node
''' and hands its wares to Paint_ResourceBalance and then to Paint_Total. Each paint routine
''' advances dy by reference, so the rows stack and the final dy sizes the scrollbar. Every drawn
''' element that can react to the mouse is registered in mTrackedItems, and clicks come back through
''' GroupButtonClicked (sort toggle, amount change) or DropList_Activate and SelectChanged (price
''' level). mEnabledWares is shared state: GetBalanceTotalPrice creates its entries, and the ware
''' rows read them and let the user toggle them.
''' </summary>
Public Class page_BuildCosts
    Inherits ui_Page_Template

    ''' <summary>
    ''' The node being shown. It is Nothing for complexes, in which case Painting only clears the
    ''' background.
    ''' </summary>
    Private mItem As xml_node

    ''' <summary>
    ''' Sort order of the ware rows. The header button flips it between Name and Amount, and the
    ''' header offers the button for the order not currently in use.
    ''' </summary>
    Private mSortBuild As ui_draw.uiSortMethods = ui_draw.uiSortMethods.Name

    ''' <summary>
    ''' Price field names read from each ware node. Their array positions are the indexes of the
    ''' drop list entries, which SelectChanged maps back into this array.
    ''' </summary>
    Private mPrices() As String = {"price_min", "price_average", "price_max"}
    ''' <summary>
    ''' The default is index 2, "price_max". This field is read from every ware node for the
    ''' subtotals and for the total.
    ''' </summary>
    Private mBuildPriceId As String = mPrices(2)

    '*************************************************
    Public Sub New(ByVal container As Panel, ByVal scroll As myVScrollBar, ByVal inputBox As TextBox)
        ' The container and the scrollbar may both be Nothing. Without a container no handlers are
        ' attached and Painting draws nothing.
        Me.Container = container
        Me.Scroll = scroll

        ' Fallback colors, which are replaced by the container's own colors when a container
        ' exists.
        mForeColor = Color.Black
        mBackColor = Color.White

        If Me.Container IsNot Nothing Then
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor

            ' Routes the panel's paint and mouse events to this page, so hover and clicks reach
            ' the tracked items that Painting registers.
            AddHandler Me.Container.Paint, AddressOf Me.Paint
            AddHandler Me.Container.MouseMove, AddressOf Me.MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf Me.MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf Me.MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf Me.MouseClick
            AddHandler Me.Container.MouseDoubleClick, AddressOf Me.MouseDoubleClick
            AddHandler Me.Container.MouseDown, AddressOf Me.MouseDown
            AddHandler Me.Container.MouseUp, AddressOf Me.MouseUp
        End If

        If Me.Scroll IsNot Nothing Then
            ' Starts with an empty range; the range is set after each paint from the height of the
            ' drawn content.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0

            AddHandler Me.Scroll.ValueChanged, AddressOf Me.Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Me.Scrolling
        End If

        ' Group states keyed by group id and ware states keyed by ware id. mEnabledWares is filled
        ' lazily by GetBalanceTotalPrice.
        mGroupsState = New Collection
        mGroups = New Collection
        mEnabledWares = New Collection

        ' Painting skips the scrollbar update while this flag is False.
        mEventEnabled = True
    End Sub

    Public Property Item As xml_node
        Get
            Return mItem
        End Get
        Set(value As xml_node)
            mItem = value

            ' A "complex" item is cleared, so assigning one blanks the page instead of drawing it.
            If mItem IsNot Nothing AndAlso mItem("class") = "complex" Then
                'Complexes are not displayed.
                mItem = Nothing
            End If

            ' Any assignment repaints at once, including assigning Nothing.
            Painting()
        End Set
    End Property

    '*************************************************
    Protected Overrides Sub Painting()
        'Make sure it's running on the UI thread.
        If Me.Container IsNot Nothing Then
            ' Drawing happens only on the UI thread; other threads are sent through Invoke in the
            ' Else branch.
            If Not Me.Container.InvokeRequired Then
                Dim cY As Long = 0
                If Me.Scroll IsNot Nothing Then
                    cY = Me.Scroll.Value
                End If

                ' Content is shifted up by the scroll value. For example, a top padding of 5 with
                ' a scroll value of 120 places the first row at y = -115, which the clip tests
                ' then skip.
                Dim dY As Integer = Me.Container.Padding.Top - cY
                Dim dX As Integer = Me.Container.Padding.Left

                'When painting, key and mouse events that need to write should be disabled.
                InitTrackedItems()

                Dim gBuff As BufferedGraphics
                Dim g As Graphics
                Dim gTarget As Graphics = Nothing
                Try
                    ' Everything is drawn into a buffer the size of DisplayRectangle and copied
                    ' once by Render, so the screen never shows a half-drawn page.
                    gTarget = Me.Container.CreateGraphics
                    gBuff = BufferedGraphicsManager.Current.Allocate(gTarget, Me.Container.DisplayRectangle)
                    g = gBuff.Graphics
                Catch ex As Exception
                    'In some cases, the control is no longer valid, checking visibility
                    'will throw an exception.
                    If gTarget IsNot Nothing Then gTarget.Dispose()
                    ' If the graphics cannot be created, the page is left as it was and the
                    ' scrollbar is not updated.
                    Exit Sub
                End Try

                Dim gp As New Pen(Color.LightGray, 1)

                'Fill the background before drawing everything.
                g.Clear(mBackColor)

                'Go through everything that should be in this view and display it.
                If mItem IsNot Nothing AndAlso mItem.GetType Is GetType(xml_node) Then
                    'This is a regular build item.
                    Me.Paint_BuildCosts(g, dX, dY, Me.Item)
                End If

                ' The finished buffer is copied to the screen; the graphics objects are disposed
                ' only after this copy.
                gBuff.Render(gTarget)

                gp.Dispose()
                g.Dispose()
                gBuff.Dispose()
                gTarget.Dispose()

                'No event can be handled before the form is draw, as graphics might be disposed.
                If Not mEventEnabled Then
                    'Canceling the paint in progress
                    Exit Sub
                End If

                'Update the scrollbar.
                UpdateScroll(cY, dY)

            Else
                'Recursive call to the same function except it runs in the UI thread so
                'it can draw on the page.
                Me.Container.Invoke(New PaintDelegate(AddressOf Painting))
            End If
        End If
    End Sub

    ''' <summary>
    ''' dy is passed by reference, so when this returns, Painting's dY lies below the last row;
    ''' UpdateScroll uses it to size the scroll range.
    ''' </summary>
    Private Sub Paint_BuildCosts(g As System.Drawing.Graphics, dx As Integer, ByRef dy As Integer, item As xml_node)
        ' A hidden panel draws nothing and leaves dy unchanged, so the scroll range collapses.
        If Not Me.Container.Visible Then
            'If there is nothing to display, exit now.
            Exit Sub
        End If

        Dim wareBalance As Collection = Nothing
        Dim buildcost As xml_node = Nothing
        Dim buildTime As Long = 0

        ' Stations and other items (routes) fetch their cost differently, but both use the cost
        ' node's children as the ware list and its "time" value. With no cost node, the ware group
        ' is skipped while the time row still draws with 0.
        If item("class") = "station" Then
            buildcost = module_Station.GetStationBuildcost(item)

            If buildcost IsNot Nothing Then
                wareBalance = buildcost.Nodes
                module_Station.SortBalance(wareBalance, mSortBuild)

                buildTime = buildcost("time")
            End If
        Else
            'routes have buildcosts to connect stations
            buildcost = module_Station.GetConnectionBuildcost(item)

            If buildcost IsNot Nothing Then
                wareBalance = buildcost.Nodes
                module_Station.SortBalance(wareBalance, mSortBuild)

                buildTime = buildcost("time")
            End If
        End If

        ' "buildbalance" is the group id that GroupButtonClicked tests to toggle the sort order.
        Me.Paint_ResourceBalance(g, dx, dy, wareBalance, "buildbalance", "{1001,7925}", mBuildPriceId)

        Me.Paint_Total(g, dx, dy, buildTime)
    End Sub

    ''' <summary>
    ''' Draws a collapsible header and, when the group is expanded, one row per ware followed by a
    ''' total row. dy grows by the height of every row, whether that row is visible or not.
    ''' </summary>
    Private Sub Paint_ResourceBalance(ByVal g As System.Drawing.Graphics, ByVal dx As Integer, ByRef dy As Integer, balance As Collection, groupId As String, groupName As String, priceId As String)
        Dim groupRect As Rectangle
        Dim hasGroup As Boolean

        ' An empty or missing list draws nothing and leaves dy untouched.
        If balance Is Nothing OrElse balance.Count = 0 Then
            'If there is nothing to display, exit now.
            Exit Sub
        End If

        ' hasGroup really means "collapsed": a group seen for the first time starts collapsed, and
        ' a known group keeps its stored state.
        hasGroup = True
        If mGroups.Contains(groupId) Then
            hasGroup = mGroups(groupId).Collapsed
        End If

        Me.SetGroup(groupId, hasGroup, True)

        ' These two column objects are reused and changed for the header, each ware row and the
        ' total row.
        Dim gc0 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim gc1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim groupColumn() As uiGROUP_COLUMN = {gc0, gc1}
        Dim buttons() As String = Nothing

        groupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' Striping restarts at every group, so the first ware row always uses the base background.
        mNextItemIsOdd = True

        ' Must run before the row loop, because it creates the mEnabledWares entry that each row
        ' reads without checking that it exists.
        Dim totalPrice As Long = Me.GetBalanceTotalPrice(balance, priceId)

        ' The header is drawn only when it overlaps the visible clip area.
        If Not RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty Then
            'Only paint what can be seen.
            groupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty Then
                'Only paint what can be seen.

                If hasGroup Then
                    'This group is collapsed, show the total price.
                    gc0.Text = Me.GetPriceName(priceId) & ":"
                    ' A collapsed header shows the price level name and the total, instead of
                    ' column titles.
                    gc0.Format = uiSF_RIGHT

                    gc1.Text = Format(totalPrice, "### ### ### ### ##0").Trim & Languages.GetText(" {1001,101}")
                    gc1.Format = uiSF_RIGHT
                    gc1.Font = uiF_BOLD
                Else
                    'This group is expanded, keep the buttons.
                    gc0.Text = Languages.GetText("{1001,1202}").Trim
                    ' The price id is used as a marker: the loop below replaces the column
                    ' carrying this text with a drop list.
                    gc1.Text = priceId

                    ' Offers the button for the opposite sort order.
                    Select Case mSortBuild
                        Case ui_draw.uiSortMethods.Amount
                            buttons = {"button_sort_name"}

                        Case ui_draw.uiSortMethods.Name
                            buttons = {"button_sort_amount"}
                    End Select
                End If

                'This is the group condition which acts as the header of a group of items.
                Dim items() As uiTRACKED_ITEM
                ' Returns the clickable parts of the header; each one is tagged below so the base
                ' page can dispatch clicks on it.
                items = uiDraw_GroupCaption(True, Languages.GetText(groupName).Trim, groupColumn, hasGroup, g, groupRect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, buttons)

                For Each item In items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            'Group collapser
                            item.Tag = mGroups(groupId)
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.Text
                            If item.Tip.Length <> 0 Then
                                'Menu button
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            ' The price column becomes a drop list tagged {dropName, groupId,
                            ' priceId}. DropList_Activate reads tag(1) as the list id and tag(2)
                            ' to preselect the current price.
                            If item.Tag.Text = priceId Then
                                Dim dropName As String
                                dropName = Me.GetPriceName(priceId) & Languages.GetText(", {1001,101}")

                                Dim groupItem As uiTRACKED_ITEM
                                groupItem = uiDRAW_DropList(dropName, g, item.DrawRect, mForeColor, mBackColor, False, True)
                                If groupItem.Tip.Length <> 0 Then
                                    groupItem.ToolTip = New ToolTip
                                End If
                                groupItem.Tag = {dropName, groupId, priceId}
                                mTrackedItems.Add(groupItem)
                            ElseIf item.Tip.Length <> 0 Then
                                'Menu button
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            'Buttons
                            item.Tag = {item.Tag, New Object() {"balance", groupId}}
                            item.BackColor = mBackColor
                            mTrackedItems.Add(item)

                    End Select
                Next
            End If
        End If

        ' The header height is always added, even when it is off-screen, so rows keep the same
        ' positions at any scroll value.
        dy += groupRect.Height

        If Not hasGroup Then
            gc0.Font = uiF_BOLD
            gc0.Format = uiSF_RIGHT
            gc0.BackColor = mBackColor

            gc1.Font = uiF_NORMAL
            gc1.Format = uiSF_RIGHT
            gc1.BackColor = mBackColor

            ' Ware rows are indented by one cell height; the indent is removed at the end of the
            ' group.
            dx += uiSIZE_CELL_HEIGHT
            buttons = Nothing

            For Each ware As xml_node In balance
                Dim wareId As String = ware("id")
                ' Relies on the entry that GetBalanceTotalPrice created earlier in this paint.
                Dim wareEnabled As Boolean = mEnabledWares(wareId)("enabled")

                groupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                ' Off-screen rows still advance dy and flip the stripe, so stripe colors do not
                ' shift while scrolling.
                If RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty Then
                    dy += groupRect.Height

                    mNextItemIsOdd = Not mNextItemIsOdd

                    'Only paint what can be seen.
                    Continue For
                End If

                Dim backColor As Color = mBackColor
                If Not mNextItemIsOdd Then backColor = mEvenBackColor

                Dim name As String
                name = Languages.GetText(ware("name"))

                Dim amount As Single
                amount = ware("amount")

                Dim buildPrice As Single
                buildPrice = ware(priceId)

                Dim wareTransportColor As Color
                ' The name color depends on the ware's transport type, looked up in the global
                ' ware table.
                wareTransportColor = ui_WareTransportColor(Wares(ware("id"))("transport"))

                gc0.Text = Format(amount, "### ### ### ### ##0").Trim
                ' Subtotal = amount × unit price; for example, 40 units at 1250 gives 50000, shown
                ' with spaces between digit groups. Trim drops any leading separators left by
                ' unused placeholders.
                gc1.Text = Format(amount * buildPrice, "### ### ### ### ##0").Trim

                gc1.ForeColor = Me.mForeColor
                ' A disabled ware shows "---" in gray and, in GetBalanceTotalPrice, adds nothing
                ' to the total.
                If Not wareEnabled Then
                    'Removing the subtotal.
                    gc1.ForeColor = SystemColors.ControlDark
                    gc1.Text = "---"
                End If

                gc0.BackColor = backColor
                gc1.BackColor = backColor

                Dim items() As uiTRACKED_ITEM
                items = uiDraw_GroupItem(True, name, groupColumn, g, groupRect, uiF_NORMAL, backColor, wareTransportColor, False, True, wareEnabled, False, buttons)

                For Each item In items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.Text
                            item.Tag = module_ware.Wares(ware("id"))
                            item.Style = uiSTYLES_TRACKED_ITEM.Ware
                            If item.Tip.Length <> 0 Then
                                'Menu button
                                item.ToolTip = New ToolTip
                            End If
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            If item.Tip.Length <> 0 Then
                                'Menu button
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                            ' The checkbox carries the same ware_state node that the rows and the
                            ' total read, so toggling it changes both on the next paint.
                            item.Tag = mEnabledWares(wareId)
                            item.BackColor = mBackColor
                            item.Tip = "enabled"
                            mTrackedItems.Add(item)

                    End Select
                Next

                dy += groupRect.Height
                mNextItemIsOdd = Not mNextItemIsOdd
            Next

            ' The total row sits directly under the last ware row and continues the striping.
            groupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty Then
                'Adding total at the bottom
                Dim backColor As Color = mBackColor
                If Not mNextItemIsOdd Then backColor = mEvenBackColor
                Dim textColor As Color = Color.Gray

                ' Whole totals are shown without decimals, and the magnitude is shown through
                ' Math.Abs.
                If Fix(totalPrice) = totalPrice Then
                    gc0.Text = Format(Math.Abs(totalPrice), "### ### ### ### ##0").Trim
                Else
                    gc0.Text = Format(Decimal.Round(Math.Abs(totalPrice), 1), "### ### ### ### ##0.0").Trim
                End If

                ' A total of zero, for example when every ware is disabled, is drawn in gray.
                If totalPrice > 0 Then
                    textColor = Me.mForeColor
                End If

                gc0.ForeColor = textColor
                gc0.BackColor = backColor
                ' The total row has a single value column.
                groupColumn = {gc0}

                Dim items() As uiTRACKED_ITEM
                items = uiDraw_GroupItem(True, Languages.GetText("{1001,2442}"), groupColumn, g, groupRect, uiF_BOLD, backColor, Me.mForeColor, False, False, False, False, Nothing, uiSF_RIGHT)

                For Each item In items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If item.Tip.Length <> 0 Then
                                'Menu button
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If
                    End Select
                Next
            End If

            dx -= uiSIZE_CELL_HEIGHT
            dy += groupRect.Height
        End If
    End Sub

    ''' <summary>
    ''' Draws one row with the build time, right-aligned, and advances dy by its height even when
    ''' the row is off-screen.
    ''' </summary>
    Private Sub Paint_Total(ByVal g As System.Drawing.Graphics, ByVal dx As Integer, ByRef dy As Integer, time As Long)
        'Calculating the space needed to write the product name.
        Dim nameWidth As Integer

        ' The value column is two cells wide plus 3 pixels, so the formatted time fits.
        nameWidth = Fix(uiSIZE_CELL_WIDTH * 2) + 3

        Dim groupColumn0 As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mGroupBackColor, mForeColor, nameWidth)
        Dim groupColumn() As uiGROUP_COLUMN = {groupColumn0}

        Dim groupRect As Rectangle
        groupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty Then
            groupColumn0.Text = ui_FormatTime(time, True)

            Dim items() As uiTRACKED_ITEM
            items = uiDraw_GroupItem(True, Languages.GetText("{1001,8508}"), groupColumn, g, groupRect, uiF_BOLD, mGroupBackColor, mForeColor)

            For Each item In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length <> 0 Then
                            'Menu button
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If
                End Select
            Next
        End If

        dy += groupRect.Height
    End Sub

    Public Sub Update()
        Painting()
    End Sub

    ''' <summary>
    ''' Handles two kinds of button tags: a string pair ("balance", group id) toggles the sort
    ''' order, and a node with "amount" steps that node's amount.
    ''' </summary>
    Public Overrides Sub GroupButtonClicked(buttonId As String, obj() As Object)
        Dim tag0 As Object = Nothing
        Dim tag1 As String = Nothing
        Dim amount As Long
        Dim amount_max As Long
        ' Fewer than two values leaves both tags Nothing, and the method returns.
        If obj IsNot Nothing AndAlso obj.Length > 1 Then
            tag0 = obj(0)
            tag1 = obj(1)
        End If

        If tag0 Is Nothing And tag1 Is Nothing Then
            Exit Sub
        End If

        If TypeOf tag0 Is String Then
            'This is a group button
            Select Case tag0
                Case "balance"
                    Select Case tag1
                        Case "buildbalance"
                            ' Only Name and Amount are swapped; any other sort value stays as it
                            ' is.
                            If mSortBuild = ui_draw.uiSortMethods.Amount Then
                                mSortBuild = ui_draw.uiSortMethods.Name
                            ElseIf mSortBuild = ui_draw.uiSortMethods.Name Then
                                mSortBuild = ui_draw.uiSortMethods.Amount
                            End If

                            Painting()
                    End Select
            End Select

        ElseIf TypeOf tag0 Is xml_node Then
            ' Steps the amount by 1 and clamps it to 0..amount_max. For example, decreasing from 0
            ' gives -1, which becomes 0; increasing from 5 with a maximum of 5 gives 6, which
            ' becomes 5.
            Select Case tag1
                Case "amount"
                    'Changing the ware amount
                    amount = tag0("amount")
                    amount_max = tag0("amount_max")

                    If buttonId = "button_increase" Then
                        amount += 1
                    ElseIf buttonId = "button_decrease" Then
                        amount -= 1
                    End If

                    If amount < 0 Then
                        amount = 0
                    End If

                    If amount > amount_max Then
                        amount = amount_max
                    End If

                    ' Writes the clamped value back into the node under "amount" before
                    ' repainting.
                    tag0(tag1) = amount

                    Me.Painting()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Sums amount × price over the enabled wares. A ware seen for the first time gets a ware_state
    ''' node with enabled = True, so new wares count by default. For example, 10 units at 3 plus a
    ''' disabled ware of 4 units at 25 gives 30.
    ''' </summary>
    Private Function GetBalanceTotalPrice(balance As Collection, priceId As String) As Long
        Dim total As Long = 0

        For Each ware As xml_node In balance
            Dim wareEnabled As Boolean = True
            Dim wareId As String = ware("id")

            If Not mEnabledWares.Contains(wareId) Then
                Dim wareState As New xml_node("ware_state")
                wareState("enabled") = wareEnabled

                mEnabledWares.Add(wareState, wareId)
            Else
                wareEnabled = mEnabledWares(wareId)("enabled")
            End If

            If wareEnabled Then
                total += ware("amount") * ware(priceId)
            End If

        Next

        Return total
    End Function

    ''' <summary>
    ''' Maps a price field name to its localized label; any other id gets a generic label.
    ''' </summary>
    Private Function GetPriceName(priceId As String) As String
        Select Case priceId
            Case "price_min"
                Return Languages.GetText("{1041,10070}")

            Case "price_average"
                Return Languages.GetText("{1001,2980}")

            Case "price_max"
                Return Languages.GetText("{1001,3284}")

            Case Else
                Return Languages.GetText("{1001,2808}")

        End Select

    End Function


    ''' <summary>
    ''' Builds one entry per mPrices element, uses the element's position as its index, preselects
    ''' the entry equal to tag(2), and opens the list under the clicked item.
    ''' </summary>
    Protected Overrides Sub DropList_Activate(trackedItem As uiTRACKED_ITEM, tag() As Object)
        Dim col As New Collection
        Dim selIndex As Integer = 0
        ' tag(1) is the group id stored with the drop list item, passed on as the list's id.
        Dim dropId As Object = tag(1)

        Dim addon As String = Languages.GetText(", {1001,101}")

        For index As Integer = 0 To mPrices.Length - 1
            Dim item As New Form_DropList.DropListItem
            item.Name = Me.GetPriceName(mPrices(index)) & addon
            item.Index = index
            item.ForeColor = mForeColor

            col.Add(item, index)

            'Automatically set the selected item index.
            If mPrices(index) = tag(2) Then
                selIndex = index
            End If
        Next

        If col IsNot Nothing Then
            mDropList = New Form_DropList
            mDropList.SetList(col, selIndex, dropId)

            ' Converts the item to screen coordinates and places the list just below it,
            ' overlapping by one pixel.
            Dim pt As Rectangle = Me.Container.RectangleToScreen(trackedItem.TrackRect)
            mDropList.ShowDropList(trackedItem.DrawRect.Width, pt.X, pt.Y + trackedItem.TrackRect.Height - 1)
        End If
    End Sub

    ''' <summary>
    ''' selectedIndex is an mPrices position, because each entry's Index was set to its array
    ''' position. The new price applies to the subtotals, the total and the header.
    ''' </summary>
    Private Sub SelectChanged(tag As Object, selectedIndex As Integer) Handles mDropList.SelectedIndexChanged
        Me.mBuildPriceId = Me.mPrices(selectedIndex)

        Me.Painting()
    End Sub

    Private Sub DropListClosed() Handles mDropList.ListClosed
        'Reference erased else ui_Page_template thinks there is still a list.
        mDropList = Nothing

        Me.Painting()
    End Sub
End Class
