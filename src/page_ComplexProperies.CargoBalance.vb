Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

#Region "members"
#End Region

#Region "paint cargo"
    ''' <summary>
    ''' Draws the collapsible cargo group: one header row, then one sub-group per storage, then,
    ''' under each expanded storage, one row per ware. dy is ByRef and moves down by one row height
    ''' for every row, drawn or not, so the caller's next section starts below the whole cargo
    ''' block.
    ''' </summary>
    Private Sub Paint_Cargo(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        Dim cargo As xml_node = module_Station.Analyzer_Station_Storages(station, False)
        If cargo Is Nothing Then Return
        ' An empty storage list draws nothing and leaves dy unchanged, so no empty cargo header
        ' appears.
        If cargo.Nodes.Count = 0 Then Return
        ' The same two column objects serve the header, every storage caption and every ware row.
        ' Their text, colours and signs are overwritten before each use, so any property not reset
        ' there carries over from the previous row.
        Dim cCapacity As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim cLimit As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim columns() As uiGROUP_COLUMN = New uiGROUP_COLUMN() {cCapacity, cLimit}
        ' group: cargo
        Dim sort() As String = Nothing
        Dim collapsed As Boolean = False
        Dim groupId As String = "cargo"
        ' The cargo group starts expanded. After that, its collapsed state comes from mGroups,
        ' which SetGroup keeps across repaints.
        If mGroups.Contains(groupId) Then collapsed = mGroups(groupId).Collapsed
        SetGroup(groupId, collapsed, True)
        ' Row width is the visible width minus the indent and a 5 pixel margin.
        Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        mNextItemIsOdd = True
        ' Only rows that touch the visible clip are drawn and tracked. The dy advance further down
        ' still runs for hidden rows, so scrolled layout stays the same.
        If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then
            Dim hint As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            ' If any storage has zero capacity, the header gets the waiting-for-storages icon. The
            ' first such storage ends the search.
            For Each xStorage As xml_node In cargo.Nodes
                If xStorage("capacity") = 0 Then
                    hint = uiSTYLES_STATE_ICON.WaitingForStorages
                    Exit For
                End If
            Next
            cLimit.Text = Languages.GetText("{1001,7105}").Trim
            cCapacity.Text = Languages.GetText("{1001,1202}").Trim
            If collapsed = False Then
                ' The sort button shown depends on the current mode: Amount shows the name button,
                ' the enum's zero value shows the amount button, and any other value shows none. A
                ' collapsed group shows no button.
                If mSortCargo = uiSortMethods.Amount Then
                    sort = New String() {"button_sort_name"}
                ElseIf mSortCargo = uiSortMethods.Name Then
                    sort = New String() {"button_sort_amount"}
                End If
            End If
            Dim items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,3289}").Trim, columns, collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, sort, False, False, False, hint)
            For Each item As uiTRACKED_ITEM In items
                Select Case item.Style
                    ' Tagging the collapser with its group entry is what lets a click find the
                    ' state to toggle.
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        item.Tag = mGroups(groupId)
                        mTrackedItems.Add(item)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' Header cells and texts are tracked for hover only when they carry tip
                        ' text.
                        If item.Tip.Length Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        ' The button's own tag is paired with a key array, so the tracked item
                        ' carries both.
                        Dim sort1() As Object = {"balance", "sort_cargo"}
                        item.Tag = {item.Tag, sort1}
                        item.BackColor = mBackColor
                        mTrackedItems.Add(item)
                End Select
            Next
        End If
        dy += r.Height
        ' group items
        If collapsed Then Return
        ' The shared columns switch from header style to right-aligned bold for the storage
        ' captions.
        cCapacity.Font = uiF_BOLD
        cCapacity.Format = uiSF_RIGHT
        cCapacity.BackColor = mBackColor
        cLimit.Font = uiF_BOLD
        cLimit.Format = uiSF_RIGHT
        cLimit.BackColor = mBackColor
        ' Storage rows are indented by one cell height. Ware rows below them are indented by a
        ' second one.
        dx += uiSIZE_CELL_HEIGHT
        For Each storage As xml_node In cargo.Nodes
            ' Unlike the cargo group, each storage sub-group starts collapsed. Its state is keyed
            ' by the storage id.
            Dim bCollapsed As Boolean = True
            Dim bGroupId As String = "storage_" + storage("id")
            If mGroups.Contains(bGroupId) Then bCollapsed = mGroups(bGroupId).Collapsed
            SetGroup(bGroupId, bCollapsed, True)
            Dim wareColor As Color = storage("color")
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            ' Reset at each storage, so the first ware row under it always takes the even
            ' background.
            mNextItemIsOdd = False
            If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then
                Dim cap As Long = storage("capacity")
                Dim limit As Single = storage("limit_volume")
                ' The volume limit is capped at 1, so the "#0%" format shows at most 100%. For
                ' example, 0.75 shows as "75%" and 1.3 shows as "100%".
                If limit >= 1 Then limit = 1
                Dim name As String = Languages.GetText(storage("name"))
                cCapacity.Font = uiF_BOLD
                cCapacity.Sign = uiSTYLES_STATE_ICON.NONE
                cCapacity.ForeColor = Nothing
                ' The spaced pattern groups digits in threes and can leave leading spaces, which
                ' Trim removes. For example, 1234567 becomes "1 234 567".
                cCapacity.Text = Format(cap, "### ### ### ##0").Trim + " " + Languages.GetText("{1001,110}")
                If cCapacity.ForeColor.IsEmpty Then
                    cCapacity.ForeColor = storage("color")
                Else
                    cCapacity.Text = "~" + cCapacity.Text
                End If
                ' A zero-capacity storage is marked red with the same waiting icon that the header
                ' hint uses.
                If cap = 0 Then
                    cCapacity.ForeColor = Color.Red
                End If
                If cap = 0 Then
                    cCapacity.Sign = uiSTYLES_STATE_ICON.WaitingForStorages
                Else
                    cCapacity.Sign = uiSTYLES_STATE_ICON.NONE
                End If
                cLimit.Text = Format(limit, "#0%")
                cLimit.ForeColor = wareColor
                cLimit.Font = uiF_BOLD
                cLimit.Sign = uiSTYLES_STATE_ICON.NONE
                cCapacity.BackColor = mBackColor
                cLimit.BackColor = mBackColor
                ' The storage caption draws its name in the storage's ware colour on the plain
                ' background.
                Dim it() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, name, columns, bCollapsed, g, r, uiF_BOLD, mBackColor, wareColor, False, False, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE)
                For Each item As uiTRACKED_ITEM In it
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ' The collapser is tracked only when the storage has child wares, so a
                            ' storage without wares cannot be expanded by click.
                            If storage.Nodes IsNot Nothing AndAlso storage.Nodes.Count > 0 Then
                                item.Tag = mGroups(bGroupId)
                                item.BackColor = mBackColor
                                mTrackedItems.Add(item)
                            End If
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            If item.Tip.Length Then
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If
                        Case uiSTYLES_TRACKED_ITEM.Text
                            If item.Tip.Length Then
                                item.ToolTip = New ToolTip
                                mTrackedItems.Add(item)
                            End If
                    End Select
                Next
            End If
            dy += r.Height
            ' group items
            If bCollapsed Then Continue For
            Dim bItems As Collection = storage.Nodes
            ' Amount mode orders the wares by the Exist key. Every other mode orders them by name.
            Select Case mSortCargo
                Case uiSortMethods.Amount
                    module_Station.SortBalance(bItems, uiSortMethods.Exist)
                Case Else
                    module_Station.SortBalance(bItems, uiSortMethods.Name)
            End Select
            For Each itm As xml_node In bItems
                ' Ware rows sit one more cell height to the right, and their width shrinks by the
                ' same amount.
                r = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)
                If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then
                    Dim bColor As Color = mBackColor
                    ' Background alternates between the plain and even colours. The toggle below
                    ' runs for hidden rows too, so the stripes do not shift on scrolling.
                    If mNextItemIsOdd = False Then bColor = mEvenBackColor
                    cLimit.Text = Format(itm("limit"), "### ### ##0").Trim
                    cLimit.ForeColor = mForeColor
                    cLimit.Sign = uiSTYLES_STATE_ICON.NONE
                    cLimit.Font = uiF_NORMAL
                    cLimit.BackColor = bColor
                    ' Stock above the ware's limit gets an exclamation. For example, exist 500
                    ' with limit 400 shows the sign, and exist 400 does not.
                    If itm("exist") > itm("limit") Then
                        cLimit.Sign = uiSTYLES_STATE_ICON.Exclamation
                    End If
                    ' In ware rows the capacity column shows the existing amount. A warning
                    ' appears when the ware's minimum exceeds it.
                    cCapacity.Text = Format(itm("exist"), "### ### ##0").Trim
                    cCapacity.ForeColor = mForeColor
                    cCapacity.Sign = uiSTYLES_STATE_ICON.NONE
                    cCapacity.Font = uiF_NORMAL
                    cCapacity.BackColor = bColor
                    If itm("min") > itm("exist") Then
                        cCapacity.Sign = uiSTYLES_STATE_ICON.Warning
                    End If
                    ' The array is rebuilt from the same two column objects that were just
                    ' restyled.
                    columns = New uiGROUP_COLUMN() {cCapacity, cLimit}
                    Dim name As String = Languages.GetText(itm("name")).Trim
                    uiDraw_GroupItem(True, name, columns, g, r, uiF_NORMAL, bColor, wareColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                End If
                dy += r.Height
                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        Next
    End Sub
#End Region


#Region "paint_Orders"
    ''' <summary>
    ''' Draws one module's details: its product balance, then its loadout, then its military part.
    ''' Each call moves dy down past what it drew, so this order is their order on the page.
    ''' </summary>
    Private Sub Paint_Module(g As Graphics, dx As Integer, ByRef dy As Integer, connection As xml_node)
        ' Connections whose state is "building" are skipped and draw nothing.
        If connection("state") = "building" Then Return
        Dim macro As xml_node = main.GetMacro(connection("macro"))
        If macro Is Nothing Then Return
        ' The balance is computed for this module's macro within the station found from the
        ' "parent" key, ordered by mSortProducts.
        Dim balance As Collection = module_modules.GetProductionModuleBalance(module_complex.ComplexGetStationByKey(Item("parent")), macro, mSortProducts, 3600)
        Paint_Products(g, dx, dy, balance, "products")
        Paint_Loadout(g, dx, dy, connection)
        Paint_Module_Military(g, dx, dy, connection)
    End Sub

#End Region

#Region "paint accumulated balance"
    ''' <summary>
    ''' Draws the accumulated ware balance as a collapsible group. With hasBuildmodules a
    ''' construction column is added, and credit is shown net of construction use. groupId keys the
    ''' collapsed state, so several balance groups can coexist.
    ''' </summary>
    Private Sub Paint_FullBalance(g As Graphics, dx As Integer, ByRef dy As Integer, balance As Collection, groupId As String, Optional hasBuildmodules As Boolean = False)
        ' Each value column is two thirds of a normal cell minus one pixel. For example, a cell
        ' width of 90 gives 59.
        Dim colWidth As Integer = CInt(uiSIZE_CELL_WIDTH * 2 / 3 - 1)
        Dim cBalance As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, colWidth)
        Dim cNeed As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, colWidth)
        Dim cBuild As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, colWidth)
        Dim cAmount As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, colWidth)
        Dim columns() As uiGROUP_COLUMN = Nothing
        ' group: Balance
        Dim sort() As String = Nothing
        Dim collapsed As Boolean = False
        ' The group starts expanded unless mGroups already holds a state for this id.
        If mGroups.Contains(groupId) Then collapsed = mGroups(groupId).Collapsed
        SetGroup(groupId, collapsed, True)
        mNextItemIsOdd = True
        Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then
            cBalance.Text = Languages.GetText("{1001,1600}").Trim
            cNeed.Text = Languages.GetText("{1001,1609}").Trim
            cAmount.Text = Languages.GetText("{1001,2442}").Trim
            If hasBuildmodules Then
                cBuild.Text = Languages.GetText("{1001,7875}").Trim
                ' The construction column exists only with build modules. Each row below builds a
                ' matching three- or four-column array.
                columns = New uiGROUP_COLUMN() {cBalance, cNeed, cBuild, cAmount}
            Else
                columns = New uiGROUP_COLUMN() {cBalance, cNeed, cAmount}
            End If
            If collapsed = False Then
                ' The sort button shown depends on the current mode: Amount shows the balance
                ' button, Balance shows the name button, the zero value shows the amount button,
                ' and other values show none.
                If mSortBalance = uiSortMethods.Amount Then
                    sort = New String() {"button_sort_balance"}
                ElseIf mSortBalance = uiSortMethods.Balance Then
                    sort = New String() {"button_sort_name"}
                ElseIf mSortBalance = uiSortMethods.Name Then
                    sort = New String() {"button_sort_amount"}
                End If
            End If
            Dim items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,46}").Trim, columns, collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, sort, False, False, False, uiSTYLES_STATE_ICON.NONE)
            For Each item As uiTRACKED_ITEM In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        item.Tag = mGroups(groupId)
                        mTrackedItems.Add(item)
                    ' Header cells with a tip are tracked as plain text with no tag, so hovering
                    ' shows only the tip.
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length Then
                            item.Style = uiSTYLES_TRACKED_ITEM.Text
                            item.Tag = Nothing
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        ' Same pairing as in the cargo header, with this group's own key array.
                        Dim sort1() As Object = {"balance", "sort_balance"}
                        item.Tag = {item.Tag, sort1}
                        item.BackColor = mBackColor
                        mTrackedItems.Add(item)
                End Select
            Next
        End If
        dy += r.Height
        If collapsed Then Return
        ' group items
        dx += uiSIZE_CELL_HEIGHT
        For Each itm As xml_node In balance
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then
                Dim bColor As Color = mBackColor
                If mNextItemIsOdd = False Then bColor = mEvenBackColor
                Dim factories As Object = Nothing
                Dim name As String = Languages.GetText(itm("name"))
                ' Construction use is subtracted from credit only for the four-column layout. For
                ' example, credit 1000 and construction 300 show 700 as credit and 300 as
                ' construction.
                Dim productionBuild As Single = itm("construction")
                Dim debit As Single = itm("debit")
                Dim credit As Single = itm("credit") - productionBuild
                Dim amount As Single = itm("amount")
                Dim ware As xml_node = Wares.Item(itm("id"))
                ' Factories are taken only when the viewed item is a station and the ware defines
                ' them. They decide the add button below.
                If mItem("class") = "station" AndAlso ware("factories") IsNot Nothing Then
                    factories = ware("factories")
                End If
                ' The row's name is drawn in the colour of the ware's transport type.
                Dim wareColor As Color = ui_WareTransportColor(ware("transport"))
                If hasBuildmodules Then
                    columns = New uiGROUP_COLUMN() {GetColumnsByValue(debit, "### ### ### ### ##0", colWidth, bColor), GetColumnsByValue(credit, "### ### ### ### ##0", colWidth, bColor), GetColumnsByValue(productionBuild, "### ### ### ### ##0", colWidth, bColor), GetColumnsByValue(amount, "### ### ### ### ##0", colWidth, bColor, uiF_BOLD)}
                Else
                    ' Without build modules, the raw debit, credit and amount are shown and
                    ' construction is not subtracted.
                    columns = New uiGROUP_COLUMN() {GetColumnsByValue(CDbl(itm("debit")), "### ### ### ### ##0", colWidth, bColor), GetColumnsByValue(CDbl(itm("credit")), "### ### ### ### ##0", colWidth, bColor), GetColumnsByValue(CDbl(itm("amount")), "### ### ### ### ##0", colWidth, bColor, uiF_BOLD)}
                End If
                Dim super() As String = Nothing
                If factories IsNot Nothing And mItem("class") = "station" Then super = New String() {"button_add"}
                Dim gItems() As uiTRACKED_ITEM = uiDraw_GroupItem(True, name, columns, g, r, uiF_NORMAL, bColor, wareColor, False, False, False, False, super, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                For Each gItem As uiTRACKED_ITEM In gItems
                    Select Case gItem.Style
                        ' Name cells become ware items tagged with the ware node. They are tracked
                        ' even without a tip, while a tooltip is created only when there is tip
                        ' text.
                        Case uiSTYLES_TRACKED_ITEM.Text
                            gItem.Tag = Wares.Item(itm("id"))
                            gItem.Style = uiSTYLES_TRACKED_ITEM.Ware
                            If gItem.Tip.Length Then
                                gItem.ToolTip = New ToolTip
                            End If
                            mTrackedItems.Add(gItem)
                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            ' The add button carries its id together with the ware's factories in
                            ' one tag.
                            gItem.Tag = {"button_add", factories}
                            gItem.Tip = Languages.GetText("{1001,3106}: {20102,1001}")
                            gItem.ToolTip = New System.Windows.Forms.ToolTip()
                            mTrackedItems.Add(gItem)
                    End Select
                Next
            End If
            ' Every row advances dy and flips the stripe flag, whether or not it was visible.
            dy += r.Height
            mNextItemIsOdd = Not mNextItemIsOdd
        Next
    End Sub

#End Region

End Class
