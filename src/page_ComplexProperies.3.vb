Partial Public Class page_ComplexProperies

    Inherits ui_Page_Template

    ''' <summary>
    ''' Paint balance of one wares group
    ''' </summary>
    Private Sub Paint_SubBalance(g As Graphics, dx As Integer, ByRef dy As Integer, balance As Collection, groupId As String, groupName As String)

        Dim rec As Rectangle
        Dim BackColor As Color

        ' The `/` operator yields a Double, which is then converted back to Integer. For example,
        ' a cell width of 150 gives 150*2/3 = 100, minus 1, which is 99. This lets three columns
        ' fit in roughly the space of two full cells.
        Dim collumnSize As Integer = uiSIZE_CELL_WIDTH * 2 / 3 - 1

        Dim columnAmount As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, collumnSize, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columnVolume As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, collumnSize, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columnValue As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, collumnSize, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = {columnAmount, columnVolume, columnValue}

        ' Balance groups default to expanded (False) when no collapse state has been stored for
        ' the id yet. Products, by contrast, default to collapsed.
        Dim toggle As Boolean = False
        If mGroups.Contains(groupId) Then
            toggle = CBool(mGroups.Item(groupId).Collapsed)
        End If

        ' The state is handed to SetGroup on every paint, before the header is drawn. The
        ' collapser tag below reads the same id back from mGroups.
        SetGroup(groupId, toggle, True)

        'Draw balance of one ware group
        rec = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
        ' Row striping restarts with each group, so the first ware row always gets the normal back
        ' colour.
        mNextItemIsOdd = True

        ' Drawing and hit-tracking happen only when the row intersects the visible clip. The
        ' vertical offset is still advanced below, so off-screen rows keep their place in the
        ' layout.
        If Not RectangleF.Intersect(g.VisibleClipBounds, rec).IsEmpty Then
            columnAmount.Text = Languages.GetText("{1001,1600}").Trim
            columnVolume.Text = Languages.GetText("{1001,1609}").Trim
            columnValue.Text = Languages.GetText("{1001,2442}").Trim

            Dim sort() As String = Nothing

            ' The sort button advertises the next method in the cycle Amount, Balance, Name and
            ' back to Amount. For example, while sorted by Amount the button is
            ' "button_sort_balance". A collapsed group shows no sort button.
            If Not toggle Then
                If mSortBalance = uiSortMethods.Amount Then
                    sort = {"button_sort_balance"}
                ElseIf mSortBalance = uiSortMethods.Balance Then
                    sort = {"button_sort_name"}
                ElseIf mSortBalance = uiSortMethods.Name Then
                    sort = {"button_sort_amount"}
                End If
            End If
            '_____________________________________________________________________________________________________________________
            Dim items As uiTRACKED_ITEM() ' Draw/track group names
            items = uiDraw_GroupCaption(True, Languages.GetText(groupName).Trim, columns, toggle, g, rec, uiF_BOLD, mGroupBackColor, mForeColor, False, True, sort, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            For Each item In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        ' Checkboxes in the header are not tracked, so they receive no click
                        ' handling.
                        Continue For

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser 'Group Collapser 
                        item.Tag = mGroups.Item(groupId)
                        mTrackedItems.Add(item, Nothing)

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        ' Header columns and text are tracked only when they have a tooltip. They
                        ' are converted to plain Text style and lose their tag, so a click on them
                        ' carries no group data.
                        If item.Tip.Length = 0 Then Continue For
                        item.Style = uiSTYLES_TRACKED_ITEM.Text

                        item.Tag = Nothing
                        item.ToolTip = New ToolTip
                        mTrackedItems.Add(item, Nothing)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        ' The original button tag is wrapped with a flag pair. This lets the click
                        ' handler tell that the button belongs to the balance lists and requests
                        ' the balance sort, as opposed to the products sort flag.
                        Dim flag() As Object = {"balance", "sort_balance"}
                        item.Tag = {item.Tag, flag}
                        item.BackColor = mBackColor
                        mTrackedItems.Add(item, Nothing)
                End Select
            Next
        End If

        'Next group
        dy += rec.Height

        ' A collapsed group contributes only its header height.
        If toggle Then
            Exit Sub
        End If
        '_____________________________________________________________________________________________________________________

        'Draw balance's wares by group
        dx += uiSIZE_CELL_HEIGHT

        For Each ware As xml_node In balance
            rec = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, rec).IsEmpty Then
                'Set colors
                BackColor = mBackColor
                If Not mNextItemIsOdd Then
                    BackColor = mEvenBackColor
                End If

                Dim factories As Object = Nothing
                Dim name As String = Languages.GetText(ware("name"))
                Dim debit As Single = ware("debit")
                Dim credit As Single = ware("credit")
                ' The total column is the sum of the incoming and outgoing figures. For example,
                ' debit 300 and credit 200 show a volume of 500.
                Dim volume As Single = debit + credit
                Dim wareItem As xml_node = Wares(ware("id"))

                ' Factory data is looked up only when the complex is a station. Otherwise
                ' factories stays Nothing and no add button is offered.
                If mItem("class") = "station" Then
                    If Not wareItem("factories") Is Nothing Then factories = wareItem("factories")
                End If

                ' The coloured line beside the ware name comes from the ware's transport type.
                Dim colorLine As Color = ui_WareTransportColor(wareItem("transport"))

                ' The literal spaces in the pattern group digits by thousands, so 1234567 renders
                ' as "1 234 567". Only the total column is bold.
                columns = {GetColumnsByValue(debit, "### ### ### ### ##0", collumnSize, BackColor, Nothing, Nothing, Nothing),
                           GetColumnsByValue(credit, "### ### ### ### ##0", collumnSize, BackColor, Nothing, Nothing, Nothing),
                           GetColumnsByValue(volume, "### ### ### ### ##0", collumnSize, BackColor, uiF_BOLD, Nothing, Nothing)}

                'Draw item
                Dim button() As String = Nothing
                If Not (factories Is Nothing) And mItem("class") = "station" Then
                    button = {"button_add"}
                End If
                ' uiDraw_GroupItem returns the hit areas it drew. Each is then given a tag and
                ' tooltip and registered in mTrackedItems.
                Dim items As uiTRACKED_ITEM() = uiDraw_GroupItem(True, name, columns, g, rec, uiF_NORMAL, BackColor, colorLine, False, False, False, False, button, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.Text 'Draw ware name 
                            ' The name area is retagged as a Ware item holding the full ware node.
                            ' A tooltip is attached only when the item has tip text.
                            item.Tag = Wares(ware("id"))
                            item.Style = uiSTYLES_TRACKED_ITEM.Ware

                            If item.Tip.Length Then item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)


                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            'Set Tag as (flag, factories) and Tip attributes
                            item.Tag = {"button_add", factories}
                            item.Tip = Languages.GetText("{1001,3106}: {20102,1001}")
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)

                    End Select
                Next
            End If
            'Next item
            dy += rec.Height
            ' The stripe state flips for every row, including rows skipped by the clip test, so
            ' stripes do not shift while scrolling.
            mNextItemIsOdd = Not mNextItemIsOdd
        Next
    End Sub

    ''' <summary>
    ''' Draw products of the complex with their amounts, prices and total value
    ''' </summary>
    Private Sub Paint_Products(g As Graphics, dx As Integer, ByRef dy As Integer, balance As Collection, groupId As String)

        'Nothing to draw without products
        If IsNothing(balance) OrElse balance.Count = 0 Then Exit Sub

        Dim rec As Rectangle
        Dim BackColor As Color

        Dim collumnSize As Integer = uiSIZE_CELL_WIDTH

        Dim columnAmount As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, collumnSize, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columnPrice As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, collumnSize, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

        Dim columns() As uiGROUP_COLUMN = {columnAmount, columnPrice}
        Dim sort() As String = Nothing

        ' Unlike the balance groups, the products group starts collapsed until a state is stored
        ' for its id.
        Dim toggle As Boolean = True
        If mGroups.Contains(groupId) Then
            toggle = CBool(mGroups.Item(groupId).Collapsed)
        End If

        SetGroup(groupId, toggle, True)

        'Draw group product with sort options
        rec = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
        mNextItemIsOdd = True

        ' The total is computed before the header because the collapsed header displays it.
        Dim total_value As Long = GetBalanceTotalPrice(balance)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rec).IsEmpty Then
            ' When collapsed, the header shows only the total value. It is right-aligned, bold,
            ' and coloured green for a gain, dark red for a loss and gray for zero. The whole
            ' columns array is replaced by this single column.
            If toggle Then
                'Collapsed group shows total value only
                columnAmount.Text = Format(total_value, "### ### ##0").Trim & Languages.GetText(" {1001,101}")
                columnAmount.Format = uiSF_RIGHT
                columnAmount.Font = uiF_BOLD
                columnAmount.ForeColor = Color.Gray
                If total_value > 0 Then columnAmount.ForeColor = Color.Green
                If total_value < 0 Then columnAmount.ForeColor = Color.DarkRed
                columns = {columnAmount}
            Else
                ' When expanded, the header instead shows captions for the amount and price
                ' columns. The sort button toggles between Amount and Name.
                columnAmount.Text = Languages.GetText("{1001,1202}").Trim & " / " & Languages.GetText("{1001,102}")
                columnPrice.Text = Languages.GetText("{1001,2980}, {1001,101}")

                If mSortProducts = uiSortMethods.Amount Then
                    sort = {"button_sort_name"}
                ElseIf mSortProducts = uiSortMethods.Name Then
                    sort = {"button_sort_amount"}
                End If
            End If

            Dim items As uiTRACKED_ITEM()
            items = uiDraw_GroupCaption(True, Languages.GetText("{1001,2003}").Trim, columns, toggle, g, rec, uiF_BOLD, mGroupBackColor, mForeColor, False, False, sort, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            For Each item In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        Continue For

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser 'Group Collapser 
                        item.Tag = mGroups.Item(groupId)
                        mTrackedItems.Add(item, Nothing)

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length = 0 Then Continue For
                        item.ToolTip = New ToolTip
                        mTrackedItems.Add(item, Nothing)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        ' This flag pair marks the button as the products sort, which the click
                        ' handler distinguishes from the balance sort flag.
                        Dim flag() As Object = {"balance", "sort_amount"}
                        item.Tag = {item.Tag, flag}
                        item.BackColor = mBackColor
                        mTrackedItems.Add(item, Nothing)
                End Select
            Next
        End If


        'Next group
        dy += rec.Height
        '___________________________________________________________________________________________________________________
        If toggle Then Exit Sub
        '___________________________________________________________________________________________________________________

        columnAmount.Font = uiF_BOLD
        columnAmount.Format = uiSF_RIGHT
        columnAmount.BackColor = mBackColor

        columnPrice.Font = uiF_BOLD
        columnPrice.Format = uiSF_RIGHT
        columnPrice.BackColor = mBackColor

        'Draw wares
        dx += uiSIZE_CELL_HEIGHT

        For Each product As xml_node In balance
            Dim wareId As String = product("id")

            ' The per-ware "enabled" flag drives the row checkbox and decides whether a price is
            ' shown.
            Dim orderEnable As Boolean = mEnabledWares(wareId)("enabled")

            'Draw background
            rec = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rec).IsEmpty Then
                BackColor = mBackColor
                If Not mNextItemIsOdd Then
                    BackColor = mEvenBackColor
                End If

                Dim factories As Object = Nothing
                Dim name As String = Languages.GetText(product("name"))
                Dim amount As Single = product("amount")
                Dim price As Single = product("price")

                Dim ware As xml_node = Wares(product("id"))
                If mItem("class") = "station" Then
                    If Not ware("factories") Is Nothing Then factories = ware("factories")
                End If
                Dim colorLine As Color = ui_WareTransportColor(ware("transport"))

                Dim fontColor As Color = Color.Gray
                ' Whole numbers print without decimals, and others are rounded to one decimal. For
                ' example, 12 shows "12" and 12.34 shows "12.3". The absolute value is used, and
                ' the sign is added back below.
                If CInt(amount) = amount Then
                    columnAmount.Text = Format(CInt(Math.Abs(amount)), "### ### ##0").Trim
                Else
                    columnAmount.Text = Format(Math.Round(Math.Abs(amount), 1), "### ### ##0.0").Trim
                End If
                If CInt(price) = price Then
                    columnPrice.Text = Format(CInt(Math.Abs(price)), "### ### ##0").Trim
                Else
                    columnPrice.Text = Format(Math.Round(Math.Abs(price), 1), "### ### ##0.0").Trim
                End If

                If amount > 0 Then fontColor = Color.Green

                ' A negative amount marks both cells with a leading minus and dark red text. For
                ' example, amount -12.5 and price 300 show "-12.5" and "-300".
                If amount < 0 Then
                    fontColor = Color.DarkRed
                    columnAmount.Text = "-" & columnAmount.Text
                    columnPrice.Text = "-" & columnPrice.Text
                End If

                'Draw item
                Dim button As String() = Nothing
                If Not (factories Is Nothing) And mItem("class") = "station" Then
                    button = {"button_add"}
                End If
                columnAmount.ForeColor = fontColor
                columnAmount.BackColor = BackColor
                columnPrice.ForeColor = fontColor
                columnPrice.BackColor = BackColor
                ' For disabled wares the price is replaced by "---" in a dimmed colour, but the
                ' amount keeps its sign colour.
                If Not orderEnable Then
                    columnPrice.ForeColor = SystemColors.ControlDark
                    columnPrice.Text = "---"
                End If
                ' orderEnable is passed as the checkbox state, so the drawn checkbox mirrors the
                ' stored flag.
                Dim items As uiTRACKED_ITEM() = uiDraw_GroupItem(True, name, columns, g, rec, uiF_NORMAL, BackColor, colorLine, False, True, orderEnable, False, button, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                For Each item In items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.SVGButton 'This is the add quota button
                            'Set Tag as (flag, factories) and Tip attributes
                            item.Tag = {"button_add", factories}
                            item.Tip = Languages.GetText("{1001,3106}: {20102,1001}")
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.Text 'Draw ware name
                            item.Tag = Wares(product("id"))
                            item.Style = uiSTYLES_TRACKED_ITEM.Ware
                            If item.Tip.Length Then item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            If item.Tip.Length = 0 Then Continue For
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                            'Set Tag as (ware) which will be used to keep checkboxe's state 
                            item.Tag = mEnabledWares(wareId)
                            item.Tip = "enabled"
                            mTrackedItems.Add(item)
                    End Select
                Next
            End If

            dy += rec.Height
            mNextItemIsOdd = Not mNextItemIsOdd
        Next

        'Draw total value
        rec = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rec).IsEmpty Then
            'Set colors
            BackColor = mBackColor
            If Not mNextItemIsOdd Then
                BackColor = mEvenBackColor
            End If

            Dim fontColor As Color = Color.Gray
            If CLng(total_value) = total_value Then
                columnAmount.Text = Format(Math.Abs(total_value), "### ### ##0").Trim
            Else
                columnAmount.Text = Format(Math.Round(Math.Abs(total_value), 1), "### ### ##0.0").Trim
            End If

            ' The total's colour follows its sign, as in the collapsed header. A negative total
            ' gets its minus sign back after the absolute value was formatted.
            If total_value > 0 Then fontColor = Color.Green

            If total_value < 0 Then
                fontColor = Color.DarkRed
                columnAmount.Text = "-" & columnAmount.Text
            End If

            columnAmount.ForeColor = fontColor
            columnAmount.BackColor = BackColor

            ' Only the amount column is shown, with the row label right-aligned through
            ' uiSF_RIGHT.
            columns = {columnAmount}
            Dim items As uiTRACKED_ITEM() = uiDraw_GroupItem(True, Languages.GetText("{1001,2442}"), columns, g, rec, uiF_BOLD, BackColor, mForeColor, False, False, False, False, Nothing, uiSF_RIGHT, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            For Each item In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                        If item.Tip.Length = 0 Then Continue For
                        item.ToolTip = New ToolTip
                        mTrackedItems.Add(item)
                End Select
            Next
        End If
        dx -= uiSIZE_CELL_HEIGHT
        ' This advances past the total row, whether or not it was visible.
        dy += rec.Height
    End Sub

  Private Sub Paint_Description(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal item As xml_node, ByVal groupId As String)

    If item Is Nothing Or groupId Is Nothing Then Exit Sub
    Dim textBrush As New SolidBrush(mForeColor)
    Dim backBrush As New Pen(Color.LightGray, 1)

    ' Draw group caption
    Dim rect As New Rectangle()
    Dim note As String = item("note")
    ' A missing note is replaced by placeholder text drawn in light gray.
    If note Is Nothing Then
      note = Languages.GetText("{20006,102}")
      textBrush.Color = Color.LightGray
    End If

    If Not note Is Nothing Then
      rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
      Dim uiSortBy As String() = Nothing

      ' Check group state
      Dim collapsed As Boolean = True
      ' The note group keeps its state in mGroupsState and builds a fresh uiGROUP on every paint.
      ' SetGroup runs only the first time.
      If mGroupsState.Contains(groupId) Then collapsed = mGroupsState(groupId).state Else Me.SetGroup(groupId, collapsed)
      Dim ug As uiGROUP = New uiGROUP(groupId, collapsed)

      If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

        If Not collapsed Then uiSortBy = New String() {"button_edit"}
        Dim trackedItems_caption As uiTRACKED_ITEM() =
                    uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), , ug.Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor,
                                        False, True, uiSortBy, )

        For Each ti As uiTRACKED_ITEM In trackedItems_caption
          Select Case ti.Style
            Case uiSTYLES_TRACKED_ITEM.GroupCollapser
              ' The collapser is tagged with this paint's uiGROUP, not with an mGroups entry as in
              ' the other sections.
              ti.Tag = ug
              Me.mTrackedItems.Add(ti)
            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
              If ti.Tip.Length Then
                ti.tooltip = New ToolTip
                Me.mTrackedItems.Add(ti)
              End If
            Case uiSTYLES_TRACKED_ITEM.SVGButton
              ti.Tag = New Object() {ti.Tag, New Object() {"note", item}}
              ti.Tip = Languages.GetText("{1001,3105}: {1001,2404}").Trim
              ti.tooltip = New ToolTip
              ti.BackColor = mBackColor
              Me.mTrackedItems.Add(ti)
            Case uiSTYLES_TRACKED_ITEM.CheckBox ' Do not need this style here
          End Select
        Next
      End If

      dy += rect.Height

      If Not ug.Collapsed Then
        ' The width is inset by one more cell height to match the indented text start.
        Dim availableWidth As Integer = g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT
        ' Measuring with a wrap width lets the height grow with the number of wrapped lines.
        Dim sizeF As SizeF = g.MeasureString(note, uiF_NORMAL, availableWidth, uiSF_LEFT)
        ' Fix plus one rounds the measured height up. For example, 37.6 gives 38.
        rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, availableWidth, Fix(sizeF.Height) + 1)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

          g.DrawString(note, uiF_NORMAL, textBrush, rect, uiSF_LEFT)
          ' The separator sits one cell height below the top, under the first text line.
          g.DrawLine(backBrush, rect.X, rect.Y + uiSIZE_CELL_HEIGHT + 1,
                     rect.X + rect.Width, rect.Y + uiSIZE_CELL_HEIGHT + 1)
        End If

        ' Three extra pixels separate the note from whatever is drawn next.
        dy += rect.Height + 3
      End If
    End If

    ' The early exit above happens before these are created, so every created brush and pen
    ' reaches this point.
    textBrush.Dispose()
    backBrush.Dispose()

  End Sub


End Class
