' Paints sections of a properties page onto a Graphics surface: a cargo section grouped by
' storage, the product, loadout and military sections of a production module, and a full ware
' balance table. Each painter takes a horizontal offset by value and a vertical cursor by
' reference, and advances the cursor by every row's height whether or not that row is drawn.
' Sections therefore stack in call order, and scrolling stays consistent. Drawing is skipped for
' rows outside g.VisibleClipBounds. Clickable parts of drawn rows are appended to mTrackedItems,
' and expand/collapse state is read from and registered in mGroups through SetGroup.
Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

    ''' <summary>
    ''' Draws a collapsible cargo header, then one sub-group per storage node, then, if that storage
    ''' is expanded, one row per ware with existing amount and limit. Returns without drawing or
    ''' moving dy when the station has no storages.
    ''' </summary>
    Private Sub Paint_Cargo(g As Graphics, dx As Integer, ByRef dy As Integer, ByVal station As xml_node)
        Dim storages As xml_node = Analyzer_Station_Storages(station, False)
        If storages Is Nothing OrElse storages.Nodes.Count = 0 Then
            Return
        End If

        ' Both column objects are created once and reused for the header, every storage row and
        ' every ware row. Each row overwrites their text, colours, font and sign before drawing.
        Dim xColumn, yColumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
        Dim gcArray() As uiGROUP_COLUMN = {xColumn, yColumn}

        Dim rcGroup As Rectangle
        Dim tgGroup() As uiTRACKED_ITEM
        Dim tName() As String = Nothing
        Dim tgi As uiTRACKED_ITEM
        Dim i As Integer

        ' The section defaults to expanded; a stored state in mGroups overrides it, and SetGroup
        ' registers the group so later clicks can toggle it.
        Dim collapsed As Boolean = False
        Dim groupId As String = "cargo"
        If mGroups.Contains(groupId) Then
            collapsed = mGroups.Item(groupId).Collapsed
        End If
        SetGroup(groupId, collapsed, True)

        rcGroup = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' Resets the stripe phase for this section so row shading does not depend on earlier
        ' sections.
        mNextItemIsOdd = True
        If Not RectangleF.Intersect(g.VisibleClipBounds, rcGroup).IsEmpty Then
            ' The header gets the waiting-for-storages icon as soon as any storage reports zero
            ' capacity; the loop stops at the first one.
            Dim gicon = uiSTYLES_STATE_ICON.NONE
            For Each storage As xml_node In storages.Nodes
                If storage("capacity") = 0 Then
                    gicon = uiSTYLES_STATE_ICON.WaitingForStorages
                    Exit For
                End If
            Next
            yColumn.Text = Languages.GetText("{1001,7105}").Trim
            xColumn.Text = Languages.GetText("{1001,1202}").Trim
            ' The sort button offers the other order: with Amount active it shows the name button,
            ' and with sort value 0 it shows the amount button. Other sort values and a collapsed
            ' header get no button.
            If Not collapsed Then
                If mSortCargo = uiSortMethods.Amount Then
                    tName = {"button_sort_name"}
                ElseIf mSortCargo = 0 Then
                    tName = {"button_sort_amount"}
                End If
            End If

            tgGroup = uiDraw_GroupCaption(True, Languages.GetText("{1001,3289}").Trim, gcArray, collapsed, g, rcGroup, uiF_BOLD,
                                          mGroupBackColor, mForeColor, , True, tName, , , , gicon, , )
            ' CheckBox items are ignored. The collapser is tagged with its mGroups entry. Text and
            ' column cells are tracked only when they carry a tip. The sort button's Tag is
            ' wrapped with a "balance"/"sort_cargo" pair so the click handler can tell which list
            ' to re-sort.
            For i = 0 To tgGroup.Length - 1
                tgi = tgGroup(i)
                Select Case tgi.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tgi.Tag = mGroups(groupId)
                        mTrackedItems.Add(tgi)
                    Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                        If tgi.Tip.Length = 0 Then Continue For
                        tgi.ToolTip = New ToolTip
                        mTrackedItems.Add(tgi)
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Dim tag() As Object = {"balance", "sort_cargo"}
                        tgi.Tag = {tgi.Tag, tag}
                        tgi.BackColor = mBackColor
                        mTrackedItems.Add(tgi)
                End Select
            Next
        End If

        ' dy advances even when the header was clipped, which keeps every row below it at its true
        ' position.
        dy += rcGroup.Height

        If collapsed Then Return

        xColumn.Font = uiF_BOLD
        xColumn.Format = uiSF_RIGHT
        xColumn.BackColor = mBackColor
        yColumn.Font = uiF_BOLD
        yColumn.Format = uiSF_RIGHT
        yColumn.BackColor = mBackColor
        ' dx is by value, so this indent only affects rows drawn in this call.
        dx += uiSIZE_CELL_HEIGHT

        For Each storage As xml_node In storages.Nodes
            ' Storage sub-groups start collapsed unless mGroups already holds a state for this
            ' storage id.
            Dim storageCollapse As Boolean = True
            Dim storageGroupId As String = "storage_" + storage("id")
            If mGroups.Contains(storageGroupId) Then
                storageCollapse = mGroups.Item(storageGroupId).Collapsed
            End If
            SetGroup(storageGroupId, storageCollapse, True)

            Dim col As Color = storage("color")

            rcGroup = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            ' False here makes the first ware row under each storage use mEvenBackColor, after
            ' which the shading alternates.
            mNextItemIsOdd = False
            If Not RectangleF.Intersect(g.VisibleClipBounds, rcGroup).IsEmpty Then
                Dim capacity As Long = storage("capacity")
                Dim limit_volume As Single = storage("limit_volume")
                ' limit_volume is capped at 1 so the column never shows more than 100%; for
                ' example 0.75 is formatted by "#0%" as "75%".
                If limit_volume >= 1 Then limit_volume = 1

                Dim name As String = Languages.GetText(storage("name"))

                xColumn.Font = uiF_BOLD
                xColumn.Sign = uiSTYLES_STATE_ICON.NONE
                xColumn.ForeColor = Nothing
                ' "### ### ### ##0" puts literal spaces between digit groups and leaves leading
                ' spaces for short numbers; Trim removes them, so 1234567 becomes "1 234 567" and
                ' 42 becomes "42".
                xColumn.Text = Format(capacity, "### ### ### ##0").Trim + " " + Languages.GetText("{1001,110}")
                If (xColumn.ForeColor.IsEmpty) Then
                    xColumn.ForeColor = storage("color")
                Else
                    xColumn.Text = "~" + xColumn.Text
                End If
                ' A zero-capacity storage is shown in red with the same waiting icon that the
                ' section header uses.
                If (capacity = 0) Then
                    xColumn.ForeColor = Color.Red
                End If
                If (capacity = 0) Then
                    xColumn.Sign = uiSTYLES_STATE_ICON.WaitingForStorages
                Else
                    xColumn.Sign = uiSTYLES_STATE_ICON.NONE
                End If

                yColumn.Text = Format(limit_volume, "#0%")
                yColumn.ForeColor = col
                yColumn.Font = uiF_BOLD
                yColumn.Sign = uiSTYLES_STATE_ICON.NONE

                xColumn.BackColor = mBackColor
                yColumn.BackColor = mBackColor

                tgGroup = uiDraw_GroupCaption(True, name, gcArray, storageCollapse, g, rcGroup, uiF_BOLD, mBackColor, col)
                For i = 0 To tgGroup.Length - 1
                    tgi = tgGroup(i)
                    Select Case tgi.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ' The collapser is only made clickable for storages that have ware
                            ' nodes, so an empty storage cannot be expanded.
                            If storage.Nodes Is Nothing OrElse storage.Nodes.Count <= 0 Then Continue For
                            tgi.Tag = mGroups(storageGroupId)
                            tgi.BackColor = mBackColor
                            mTrackedItems.Add(tgi)
                        Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                            If tgi.Tip.Length = 0 Then Continue For
                            tgi.ToolTip = New ToolTip
                            mTrackedItems.Add(tgi)
                    End Select
                Next
            End If

            dy += rcGroup.Height

            If Not storageCollapse Then
                Dim cargo As Collection = storage.Nodes
                ' With Amount sorting the wares are ordered by SortBalance using Exist; every
                ' other setting orders them by name.
                Select Case mSortCargo
                    Case uiSortMethods.Amount
                        SortBalance(cargo, uiSortMethods.Exist)
                    Case Else
                        SortBalance(cargo, uiSortMethods.Name)
                End Select
                For Each goods As xml_node In cargo

                    rcGroup = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rcGroup).IsEmpty Then
                        Dim bkcol As Color = mBackColor
                        If Not mNextItemIsOdd Then bkcol = mEvenBackColor

                        yColumn.Text = Format(goods("limit"), "### ### ##0").Trim
                        yColumn.ForeColor = mForeColor
                        yColumn.Sign = uiSTYLES_STATE_ICON.NONE
                        yColumn.Font = uiF_NORMAL
                        yColumn.BackColor = bkcol
                        ' The limit column is flagged when the stored amount exceeds the limit,
                        ' and the amount column is flagged when it falls below "min".
                        If goods("exist") > goods("limit") Then yColumn.Sign = uiSTYLES_STATE_ICON.Exclamation

                        xColumn.Text = Format(goods("exist"), "### ### ##0").Trim
                        xColumn.ForeColor = mForeColor
                        xColumn.Sign = uiSTYLES_STATE_ICON.NONE
                        xColumn.Font = uiF_NORMAL
                        xColumn.BackColor = bkcol
                        If goods("min") > goods("exist") Then xColumn.Sign = uiSTYLES_STATE_ICON.Warning

                        ' Rebuilds the array from the same two reused column objects, so it
                        ' carries the values just assigned.
                        gcArray = {xColumn, yColumn}

                        Dim gname As String = Languages.GetText(goods("name")).Trim

                        uiDraw_GroupItem(True, gname, gcArray, g, rcGroup, uiF_NORMAL, bkcol, col)
                    End If

                    dy += rcGroup.Height
                    ' The stripe flag flips for clipped rows too, so a row keeps its shading while
                    ' the view scrolls.
                    mNextItemIsOdd = Not mNextItemIsOdd
                Next
            End If

        Next
    End Sub

    ''' <summary>
    ''' Modules still in the "building" state and connections whose macro cannot be resolved draw
    ''' nothing. Otherwise the product balance, loadout and military sections are painted in that
    ''' order, each starting where the previous one left dy.
    ''' </summary>
    Private Sub Paint_Module(g As Graphics, dx As Integer, ByRef dy As Integer, connection As xml_node)
        If connection("state") = "building" Then
            Return
        End If

        Dim macro As xml_node = GetMacro(connection("macro"))
        If macro Is Nothing Then Return

        Dim balance As Collection = GetProductionModuleBalance(ComplexGetStationByKey(Item("parent")), macro, mSortProducts, 3600)
        Paint_Products(g, dx, dy, balance, "products")
        Paint_Loadout(g, dx, dy, connection)
        Paint_Module_Military(g, dx, dy, connection)
    End Sub

    ''' <summary>
    ''' Draws a collapsible table of ware balances with one row per node of balance. hasBuildmodules
    ''' adds a fourth column and changes how the values are derived.
    ''' </summary>
    Private Sub Paint_FullBalance(g As Graphics, dx As Integer, ByRef dy As Integer, balance As Collection,
                                  groupId As String, Optional hasBuildmodules As Boolean = False)
        Dim rcGroup As Rectangle
        Dim tgGroup() As uiTRACKED_ITEM
        Dim tName() As String = Nothing
        Dim tgi As uiTRACKED_ITEM
        Dim i As Integer

        ' "/" divides as floating point and the result is rounded into the Integer; for example a
        ' cell width of 100 gives 66.67 - 1 = 65.67, stored as 66.
        Dim gcWidth As Integer = uiSIZE_CELL_WIDTH * 2 / 3 - 1
        ' All four column objects start with the same style, but yColumn is only placed in the
        ' header when build modules are present.
        Dim xsColumn, groupColumn, yColumn, allColumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, gcWidth)
        Dim gcArray() As uiGROUP_COLUMN = Nothing


        Dim collapsed As Boolean = False
        If mGroups.Contains(groupId) Then collapsed = mGroups.Item(groupId).Collapsed
        SetGroup(groupId, collapsed, True)

        mNextItemIsOdd = True
        rcGroup = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rcGroup).IsEmpty Then
            xsColumn.Text = Languages.GetText("{1001,1600}").Trim
            groupColumn.Text = Languages.GetText("{1001,1609}").Trim
            allColumn.Text = Languages.GetText("{1001,2442}").Trim
            If hasBuildmodules Then
                yColumn.Text = Languages.GetText("{1001,7875}").Trim
                gcArray = {xsColumn, groupColumn, yColumn, allColumn}
            Else
                gcArray = {xsColumn, groupColumn, allColumn}
            End If

            ' The sort button cycles through three orders: Amount shows the balance button,
            ' Balance shows the name button, and 0 shows the amount button.
            If Not collapsed Then
                If mSortBalance = uiSortMethods.Amount Then
                    tName = {"button_sort_balance"}
                ElseIf mSortBalance = uiSortMethods.Balance Then
                    tName = {"button_sort_name"}
                ElseIf mSortBalance = 0 Then
                    tName = {"button_sort_amount"}
                End If
            End If

            tgGroup = uiDraw_GroupCaption(True, Languages.GetText("{1001,46}").Trim, gcArray, collapsed, g, rcGroup, uiF_BOLD,
                                          mGroupBackColor, mForeColor, , True, tName, , , , , , )
            For i = 0 To tgGroup.Length - 1
                tgi = tgGroup(i)
                Select Case tgi.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tgi.Tag = mGroups(groupId)
                        mTrackedItems.Add(tgi)
                    ' Header cells with a tip are tracked as plain Text with no Tag, so hovering
                    ' them only shows the tooltip.
                    Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                        If tgi.Tip.Length = 0 Then Continue For
                        tgi.Style = uiSTYLES_TRACKED_ITEM.Text
                        tgi.Tag = Nothing
                        tgi.ToolTip = New ToolTip
                        mTrackedItems.Add(tgi)
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Dim tag() As Object = {"balance", "sort_balance"}
                        tgi.Tag = {tgi.Tag, tag}
                        tgi.BackColor = mBackColor
                        mTrackedItems.Add(tgi)
                End Select
            Next
        End If

        dy += rcGroup.Height

        If collapsed Then Return
        dx += uiSIZE_CELL_HEIGHT

        For Each goods As xml_node In balance

            rcGroup = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rcGroup).IsEmpty Then
                Dim bkcol As Color = mBackColor
                If Not mNextItemIsOdd Then bkcol = mEvenBackColor
                Dim groupData As Object = Nothing
                Dim gname As String = Languages.GetText(goods("name"))
                ' With build modules, the transfer column is credit minus construction; for
                ' example credit 500 and construction 200 show 300, and construction 200 appears
                ' separately.
                Dim needed As Single = goods("construction")
                Dim prod As Single = goods("debit")
                Dim trans As Single = goods("credit") - needed
                Dim total As Single = goods("amount")
                Dim wareNode As xml_node = Wares(goods("id"))
                ' Factory data is attached only when the page item is a station and the ware node
                ' lists factories; it drives the add button below.
                If mItem("class") = "station" AndAlso wareNode("factories") IsNot Nothing Then
                    groupData = wareNode("factories")
                End If
                Dim gcol As Color = ui_WareTransportColor(wareNode("transport"))

                If hasBuildmodules Then
                    gcArray = {GetColumnsByValue(prod, "### ### ### ### ##0", gcWidth, bkcol),
                               GetColumnsByValue(trans, "### ### ### ### ##0", gcWidth, bkcol),
                               GetColumnsByValue(needed, "### ### ### ### ##0", gcWidth, bkcol),
                               GetColumnsByValue(total, "### ### ### ### ##0", gcWidth, bkcol, uiF_BOLD)}
                Else
                    ' Without build modules the raw debit, credit and amount values are shown
                    ' directly in three columns.
                    gcArray = {GetColumnsByValue(goods("debit"), "### ### ### ### ##0", gcWidth, bkcol),
                               GetColumnsByValue(goods("credit"), "### ### ### ### ##0", gcWidth, bkcol),
                               GetColumnsByValue(goods("amount"), "### ### ### ### ##0", gcWidth, bkcol, uiF_BOLD)}
                End If

                tName = Nothing
                If groupData IsNot Nothing And mItem("class") = "station" Then
                    tName = {"button_add"}
                End If

                tgGroup = uiDraw_GroupItem(True, gname, gcArray, g, rcGroup, uiF_NORMAL, bkcol, gcol,
                                           False, False, , , tName)
                For i = 0 To tgGroup.Length - 1
                    tgi = tgGroup(i)
                    Select Case tgi.Style
                        ' Row text becomes a Ware-style tracked item tagged with the ware node. It
                        ' is tracked even without a tip, but gets a ToolTip only when it has one.
                        Case uiSTYLES_TRACKED_ITEM.Text
                            tgi.Tag = Wares(goods("id"))
                            tgi.Style = uiSTYLES_TRACKED_ITEM.Ware
                            If tgi.Tip.Length <> 0 Then
                                tgi.ToolTip = New ToolTip
                            End If
                            mTrackedItems.Add(tgi)
                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            ' The add button carries its action name plus the factory data, and it
                            ' gets a fixed localized tip.
                            tgi.Tag = {"button_add", groupData}
                            tgi.Tip = Languages.GetText("{1001,3106}: {20102,1001}")
                            tgi.ToolTip = New ToolTip
                            mTrackedItems.Add(tgi)
                    End Select
                Next
            End If

            dy += rcGroup.Height
            ' Stripe shading alternates per row, including clipped rows, so scrolling does not
            ' change the pattern.
            mNextItemIsOdd = Not mNextItemIsOdd
        Next

    End Sub


End Class
