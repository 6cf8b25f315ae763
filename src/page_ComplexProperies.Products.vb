' Paints three collapsible sections of a complex's property page: a sub-balance table with three
' numeric columns per ware, a products table with amount, price and a total row, and an editable
' note section. Each method draws a group caption at the current y, adds each drawn height to the
' ByRef dy, and returns early once its group is collapsed. Rectangles outside the graphics clip
' are not drawn, but dy and the odd/even stripe still advance, so rows keep their positions while
' scrolling. Clickable parts returned by the drawing helpers are tagged with the data their action
' needs and collected in mTrackedItems.
Imports X4Builder.module_translate
Imports X4Builder.module_ware
Imports X4Builder.ui_draw

Partial Public Class page_ComplexProperies
  Inherits ui_Page_Template

#Region "Property delaration"

#End Region

#Region "Draw"

  ''' <summary>
  ''' Draws the sub-balance group: a caption with three column headers and a sort button, then,
  ''' unless collapsed, one row per node in balance showing two values and their sum. dy is advanced
  ''' past everything drawn, so the caller can place the next group below it.
  ''' </summary>
  Private Sub Paint_SubBalance(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal balance As Collection,
                               ByVal groupId As String, ByVal groupName As String)

    Dim rect As Rectangle
    ' The three columns share two thirds of one cell width, less a pixel; the Double result is
    ' rounded on assignment, so a cell width of 150 gives 99.
    Dim colWidth As Integer = uiSIZE_CELL_WIDTH * 2 / 3 - 1
    Dim groupColumn1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, colWidth)
    Dim groupColumn2 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, colWidth)
    Dim groupColumn3 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, colWidth)
    Dim columns As uiGROUP_COLUMN() = {groupColumn1, groupColumn2, groupColumn3}


    Dim uiSortBy As String() = Nothing

    ' Check group state
    Dim collapsed As Boolean = False
    ' Unlike the products group, this group is expanded when no state is stored for groupId. The
    ' collapser below is tagged with mGroups(groupId), which is read only after SetGroup has
    ' handled the id.
    If mGroups.Contains(groupId) Then collapsed = mGroups(groupId).Collapsed
    Me.SetGroup(groupId, collapsed)

    ' Draw group caption
    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    ' Striping restarts with the first row treated as odd in every group.
    Me.mNextItemIsOdd = True

    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

      groupColumn1.Text = Languages.GetText("{1001,1600}").Trim
      groupColumn2.Text = Languages.GetText("{1001,1609}").Trim
      groupColumn3.Text = Languages.GetText("{1001,2442}").Trim

      ' The sort button names the next method in the cycle amount, balance, name, amount rather
      ' than the current one; for example, while sorting by amount it shows button_sort_balance. A
      ' collapsed caption gets no sort button.
      If Not collapsed Then
        If Me.mSortBalance = uiSortMethods.Amount Then
          uiSortBy = New String() {"button_sort_balance"}
        ElseIf Me.mSortBalance = uiSortMethods.Balance Then
          uiSortBy = New String() {"button_sort_name"}
        ElseIf Me.mSortBalance = uiSortMethods.Name Then
          uiSortBy = New String() {"button_sort_amount"}
        End If
      End If

      Dim trackedItems_caption As uiTRACKED_ITEM() =
                  uiDraw_GroupCaption(True, Languages.GetText(groupName).Trim, columns, collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor,
                                      False, True, uiSortBy, )
      ' Caption parts are kept only when they are clickable or carry a tip; column headers with a
      ' tip are turned into plain text with no tag.
      For Each ti As uiTRACKED_ITEM In trackedItems_caption

        Select Case ti.Style
          Case uiSTYLES_TRACKED_ITEM.GroupCollapser
            ti.Tag = Me.mGroups(groupId)
            Me.mTrackedItems.Add(ti)
          Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
            If ti.Tip.Length Then
              ti.Style = uiSTYLES_TRACKED_ITEM.Text
              ti.Tag = Nothing
              ti.tooltip = New ToolTip
              Me.mTrackedItems.Add(ti)
            End If
          Case uiSTYLES_TRACKED_ITEM.SVGButton
            ' The sort button keeps its original tag and pairs it with the balance / sort_balance
            ' marker.
            ti.Tag = New Object() {ti.Tag, New Object() {"balance", "sort_balance"}}
            ti.BackColor = mBackColor
            Me.mTrackedItems.Add(ti)
          Case uiSTYLES_TRACKED_ITEM.CheckBox ' not used for this item
        End Select
      Next
    End If

    ' dy advances even when the caption was clipped, so the rows below keep their positions.
    dy += rect.Height

    If collapsed Then Exit Sub

    ' ##### FIRST ROW ##### 

    ' Draw balance
    dx += uiSIZE_CELL_HEIGHT
    For Each item As xml_node In balance
      rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

      ' Rows outside the clip are not drawn, but dy and the stripe parity still change at the end
      ' of the loop.
      If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

        Dim backColor As Color = mBackColor
        If Me.mNextItemIsOdd = False Then backColor = mEvenBackColor

        Dim factories As Object = Nothing

        Dim name As String = Languages.GetText(CStr(item("name")))
        Dim valueCredit As Single = item("debit")
        Dim valueDebit As Single = item("credit")
        ' The third column is the plain sum of the two values and is drawn bold; for example, 500
        ' and -200 give 300.
        Dim valueTotal As Single = valueCredit + valueDebit

        ' Ware
        Dim ware As xml_node = Wares(item("id"))
        ' Factories are looked up only when the shown item is a station and the ware lists some;
        ' they end up in the add button's tag.
        If Me.mItem("class") = "station" AndAlso Not ware("factories") Is Nothing Then
          factories = ware("factories")
        End If
        ' Transport color
        Dim transportColor As Color = ui_WareTransportColor(ware("transport"))

        columns = {
                   GetColumnsByValue(valueCredit, "### ### ### ### ##0", colWidth, backColor),
                   GetColumnsByValue(valueDebit, "### ### ### ### ##0", colWidth, backColor),
                   GetColumnsByValue(valueTotal, "### ### ### ### ##0", colWidth, backColor, uiF_BOLD)
                  }

        uiSortBy = Nothing
        ' The add button is requested only for a station whose ware has factories; otherwise
        ' uiSortBy stays Nothing and no button is drawn.
        If Not factories Is Nothing And
           Me.mItem("class") = "station" Then uiSortBy = New String() {"button_add"}
        Dim trackedItems_item As uiTRACKED_ITEM() =
                    uiDraw_GroupItem(True, name, columns, g, rect, uiF_NORMAL, backColor,
                                     transportColor, False, False, False, False,
                                     uiSortBy, , , , , True)

        For Each ti As uiTRACKED_ITEM In trackedItems_item

          Select Case ti.Style
            Case uiSTYLES_TRACKED_ITEM.Text
              ' The row's name text becomes a Ware item tagged with the ware node instead of
              ' staying plain text.
              ti.Tag = Wares(item("id"))
              ti.Style = uiSTYLES_TRACKED_ITEM.Ware
              If ti.Tip.Length Then ti.tooltip = New ToolTip
              Me.mTrackedItems.Add(ti)

            Case uiSTYLES_TRACKED_ITEM.SVGButton
              ' The add button's tag carries its kind and the ware's factories node.
              ti.Tag = {"button_add", factories}
              ti.Tip = Languages.GetText("{1001,3106}: {20102,1001}")
              ti.tooltip = New ToolTip
              Me.mTrackedItems.Add(ti)
          End Select
        Next
      End If

      dy += rect.Height
      Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
    Next

  End Sub

  ''' <summary>
  ''' Draws the products group. Collapsed, its caption shows only the summed price; expanded, it
  ''' lists each ware's amount and price with an enable checkbox and ends with a total row. An empty
  ''' or missing balance draws nothing and leaves dy unchanged.
  ''' </summary>
  Private Sub Paint_Products(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal balance As Collection,
                           ByVal groupId As String)

    If balance Is Nothing OrElse balance.Count = 0 Then Exit Sub

    Dim rect As Rectangle

    Dim groupColumn1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, )
    Dim groupColumn2 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, )
    Dim columns As uiGROUP_COLUMN() = {groupColumn1, groupColumn2}

    Dim uiSortBy As String() = Nothing

    ' Check group state
    Dim collapsed As Boolean = True
    ' This group starts collapsed when no state is stored for groupId.
    If mGroups.Contains(groupId) Then collapsed = mGroups(groupId).Collapsed
    Me.SetGroup(groupId, collapsed)

    ' Draw group caption
    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    Me.mNextItemIsOdd = True

    ' Count total total cargo production/consumption
    Dim balanceTotalPrice As Long = GetBalanceTotalPrice(balance)

    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
      If collapsed Then
        ' Collapsed, the caption's single column shows the summed price with the space-grouped
        ' mask, for example 12345 as 12 345, in green above zero, dark red below and gray at zero.
        groupColumn1.Text = Format$(balanceTotalPrice, "### ### ##0").Trim & Languages.GetText(" {1001,101}")
        groupColumn1.Format = uiSF_RIGHT
        groupColumn1.Font = uiF_BOLD
        groupColumn1.ForeColor = Color.Gray
        If balanceTotalPrice > 0 Then groupColumn1.ForeColor = Color.Green
        If balanceTotalPrice < 0 Then groupColumn1.ForeColor = Color.DarkRed
        columns = {
                   groupColumn1
                  }
      Else
        groupColumn1.Text = Languages.GetText("{1001,1202}").Trim & " / " & Languages.GetText("{1001,102}")
        groupColumn2.Text = Languages.GetText("{1001,2980}, {1001,101}")
        ' Only amount and name sorting apply here, and the button offers the other one; any other
        ' mSortProducts value gives no button.
        If Me.mSortProducts = uiSortMethods.Amount Then
          uiSortBy = New String() {"button_sort_name"}
        ElseIf Me.mSortProducts = uiSortMethods.Name Then
          uiSortBy = New String() {"button_sort_amount"}
        End If
      End If


      Dim trackedItems_caption As uiTRACKED_ITEM() =
                  uiDraw_GroupCaption(True, Languages.GetText("{1001,2003}").Trim, columns, collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor,
                                      False, False, uiSortBy, )
      For Each ti As uiTRACKED_ITEM In trackedItems_caption
        Select Case ti.Style
          Case uiSTYLES_TRACKED_ITEM.GroupCollapser
            ti.Tag = Me.mGroups(groupId)
            Me.mTrackedItems.Add(ti)
          Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
            If ti.Tip.Length Then
              ti.tooltip = New ToolTip
              Me.mTrackedItems.Add(ti)
            End If
          Case uiSTYLES_TRACKED_ITEM.SVGButton
            ' The sort button pairs its original tag with the balance / sort_amount marker.
            ti.Tag = New Object() {ti.Tag, New Object() {"balance", "sort_amount"}}
            ti.BackColor = mBackColor
            Me.mTrackedItems.Add(ti)
        End Select
      Next
    End If

    dy += rect.Height

    If collapsed Then Exit Sub

    ' ##### FIRST ROW ##### 

    groupColumn1.Font = uiF_BOLD
    ' Font and alignment are set once, and the same two column objects are refilled for every row,
    ' so each row must reset their text and colors.
    groupColumn1.Format = uiSF_RIGHT
    groupColumn1.BackColor = mBackColor
    groupColumn2.Font = uiF_BOLD
    groupColumn2.Format = uiSF_RIGHT
    groupColumn2.BackColor = mBackColor

    ' Draw balance
    dx += uiSIZE_CELL_HEIGHT
    For Each item As xml_node In balance
      Dim wareId As String = item("id")
      ' The enabled flag is read before the clip test, so it is looked up in mEnabledWares for
      ' every ware in balance, drawn or not.
      Dim wareEnabled As Boolean = Me.mEnabledWares(wareId)("enabled")
      rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

      If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

        Dim backColor As Color = mBackColor
        If Me.mNextItemIsOdd = False Then backColor = mEvenBackColor

        Dim factories As Object = Nothing

        Dim name As String = Languages.GetText(CStr(item("name")))
        Dim amount As Single = item("amount")
        Dim price As Single = item("price")

        ' Ware
        Dim ware As xml_node = Wares(item("id"))
        If Me.mItem("class") = "station" AndAlso Not ware("factories") Is Nothing Then
          factories = ware("factories")
        End If
        ' Transport color
        Dim transportColor As Color = ui_WareTransportColor(ware("transport"))

        ' Amount and price
        Dim uiColor As Color = Color.Gray
        ' Whole values print without decimals, and others are rounded to one place. The sign is
        ' stripped here and restored below; for example, -2.5 fails the CInt test, is formatted as
        ' 2.5 and later becomes -2.5.
        If CInt(amount) = amount Then
          groupColumn1.Text = Format$(CInt(Math.Abs(amount)), "### ### ##0").Trim
        Else
          groupColumn1.Text = Format$(Math.Round(Math.Abs(amount), 1), "### ### ##0.0").Trim
        End If
        If CInt(price) = price Then
          groupColumn2.Text = Format$(CInt(Math.Abs(price)), "### ### ##0").Trim
        Else
          groupColumn2.Text = Format$(Math.Round(Math.Abs(price), 1), "### ### ##0.0").Trim
        End If
        ' Set style
        If amount > 0 Then
          uiColor = Color.Green
        End If
        ' A negative amount puts a minus on both columns, whatever the sign of price; for example,
        ' amount -3 with price 120 shows -3 and -120.
        If amount < 0 Then
          uiColor = Color.DarkRed
          groupColumn1.Text = "-" & groupColumn1.Text
          groupColumn2.Text = "-" & groupColumn2.Text
        End If

        uiSortBy = Nothing
        If Not factories Is Nothing And
           Me.mItem("class") = "station" Then uiSortBy = New String() {"button_add"}

        groupColumn1.ForeColor = uiColor
        groupColumn1.BackColor = backColor
        groupColumn2.ForeColor = uiColor
        groupColumn2.BackColor = backColor
        ' A disabled ware keeps its amount, but its price is replaced by dashes in a dimmed color.
        If Not wareEnabled Then
          groupColumn2.ForeColor = SystemColors.ControlDark
          groupColumn2.Text = "---"
        End If

        Dim trackedItems_item As uiTRACKED_ITEM() =
                    uiDraw_GroupItem(True, name, columns, g, rect, uiF_NORMAL, backColor,
                                     transportColor, False, True, wareEnabled, False,
                                     uiSortBy, , , , , True)
        For Each ti As uiTRACKED_ITEM In trackedItems_item

          Select Case ti.Style
            Case uiSTYLES_TRACKED_ITEM.SVGButton
              ti.Tag = {"button_add", factories}
              ti.Tip = Languages.GetText("{1001,3106}: {20102,1001}")
              ti.tooltip = New ToolTip
              Me.mTrackedItems.Add(ti)
            Case uiSTYLES_TRACKED_ITEM.CheckBox
              ' The checkbox is tagged with the ware's entry in mEnabledWares, and its tip holds
              ' enabled, the same key read at the top of the loop.
              ti.Tag = Me.mEnabledWares(wareId)
              ti.Tip = "enabled"
              Me.mTrackedItems.Add(ti)
            Case uiSTYLES_TRACKED_ITEM.Text
              ti.Tag = Wares(item("id"))
              ti.Style = uiSTYLES_TRACKED_ITEM.Ware
              If ti.Tip.Length Then ti.tooltip = New ToolTip
              Me.mTrackedItems.Add(ti)
            Case uiSTYLES_TRACKED_ITEM.GroupColumn
              If ti.Tip.Length Then
                ti.tooltip = New ToolTip
                Me.mTrackedItems.Add(ti)
              End If
          End Select
        Next
      End If

      dy += rect.Height
      Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
    Next

    ' ##### TOTAL ROW ######
    ' ######################

    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

    ' The total row uses only the first column and shows the summed price, colored and signed by
    ' the same rules as the amounts.
    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
      Dim backColor As Color = mBackColor
      If Me.mNextItemIsOdd = False Then backColor = mEvenBackColor
      Dim uiColor As Color = Color.Gray
      If CLng(balanceTotalPrice) = balanceTotalPrice Then
        groupColumn1.Text = Format$(Math.Abs(balanceTotalPrice), "### ### ##0").Trim
      Else
        groupColumn1.Text = Format$(Math.Round(Math.Abs(balanceTotalPrice), 1), "### ### ##0.0").Trim
      End If
      ' Set style
      If balanceTotalPrice > 0 Then
        uiColor = Color.Green
      End If
      If balanceTotalPrice < 0 Then
        uiColor = Color.DarkRed
        groupColumn1.Text = "-" & groupColumn1.Text
      End If
      groupColumn1.ForeColor = uiColor
      groupColumn1.BackColor = backColor
      columns = {groupColumn1}
      Dim trackedItems_item As uiTRACKED_ITEM() =
                  uiDraw_GroupItem(True, Languages.GetText("{1001,2442}"), columns, g, rect, uiF_BOLD, backColor,
                                    mForeColor, , , , , , uiSF_RIGHT, , , , True)
      For Each ti As uiTRACKED_ITEM In trackedItems_item
        Select Case ti.Style
          Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
            If ti.Tip.Length Then
              ti.tooltip = New ToolTip
              Me.mTrackedItems.Add(ti)
            End If
        End Select
      Next
    End If

    dx -= uiSIZE_CELL_HEIGHT
    dy += rect.Height


  End Sub

    ''' <summary>
    ''' Draw group description
    ''' </summary>
    Private Sub Paint_Description(g As Graphics, dx As Integer, ByRef dy As Integer, item As xml_node, groupId As String)
        ' The method exits, drawing nothing and leaving dy unchanged, when there is no node or no
        ' group id.
        If item Is Nothing Or groupId Is Nothing Then Exit Sub

        ' The brush starts in the normal fore color and is switched to light gray only for the
        ' placeholder text.
        Dim fontBrush As New SolidBrush(mForeColor)
        Dim linePen As New Pen(Color.LightGray, 1)
        Dim rec As New Rectangle

        'Draw group description
        Dim text As String = item("note")
        ' With no note on the node, a localized placeholder is shown instead, dimmed.
        If text Is Nothing Then
            text = Languages.GetText("{20006,102}")
            fontBrush.Color = Color.LightGray
        End If

        If Not text Is Nothing Then
            rec = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

            Dim buttons() As String = Nothing
            ' The description group defaults to collapsed. Its state comes from mGroupsState, and
            ' only a missing state is registered through SetGroup.
            Dim toggle As Boolean = True
            If mGroupsState.Contains(groupId) Then
                toggle = mGroupsState(groupId).state
            Else
                SetGroup(groupId, toggle, True)
            End If

            ' A fresh uiGROUP is built on each paint and attached to the collapser, which then
            ' toggles this id.
            Dim group As New uiGROUP(groupId, toggle, Nothing, Nothing)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rec).IsEmpty Then
                ' The edit button appears only while the description is expanded.
                If Not toggle Then buttons = {"button_edit"}
                'DrawGroupTitle
                Dim items As uiTRACKED_ITEM() =
                    uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, group.Collapsed, g, rec, uiF_BOLD, mGroupBackColor, mForeColor, False, True, buttons, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                ' Caption checkboxes are ignored; the collapser, tipped texts and the edit button
                ' are tracked.
                For Each _item In items
                    Select Case _item.Style
                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                            Continue For

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser 'Group Collapser 
                            _item.Tag = group
                            mTrackedItems.Add(_item)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If _item.Tip.Length = 0 Then Continue For
                            _item.ToolTip = New ToolTip
                            mTrackedItems.Add(_item)

                        Case uiSTYLES_TRACKED_ITEM.SVGButton

                            ' The edit button's tag pairs its original tag with a "note" flag and
                            ' the node. The handler can then edit that node's note.
                            Dim flag() As Object = {"note", item}
                            _item.Tag = {_item.Tag, flag}
                            _item.Tip = Languages.GetText("{1001,3105}: {1001,2404}").Trim
                            _item.ToolTip = New ToolTip
                            _item.BackColor = mBackColor
                            mTrackedItems.Add(_item)
                    End Select
                Next
            End If

            'Next group
            dy += rec.Height

            ' The expanded body wraps the text to the width left after indenting by one cell
            ' height.
            If Not group.Collapsed Then
                Dim width As Integer = CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT)
                'Draw group description
                Dim area As SizeF = g.MeasureString(text, uiF_NORMAL, width, uiSF_LEFT)

                ' The body height is the measured height, truncated, plus one pixel. For example,
                ' a measured 41.7 becomes 42.
                rec = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, width, CInt(Fix(area.Height) + 1))

                If Not RectangleF.Intersect(g.VisibleClipBounds, rec).IsEmpty Then
                    ' The text is drawn into the measured rectangle, so wrapping matches the
                    ' height used to advance dy.
                    g.DrawString(text, uiF_NORMAL, fontBrush, rec, uiSF_LEFT)
                    ' A light separator is drawn one pixel below the first cell height of the text
                    ' block.
                    g.DrawLine(linePen, rec.X, rec.Y + uiSIZE_CELL_HEIGHT + 1, rec.X + rec.Width, rec.Y + uiSIZE_CELL_HEIGHT + 1)
                End If
                'Next group
                dy += rec.Height + 3
            End If
        End If

        ' The brush and pen are created for each call and released here on every path that reaches
        ' this point.
        fontBrush.Dispose()
        linePen.Dispose()

    End Sub


#End Region

End Class
