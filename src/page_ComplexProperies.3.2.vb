Imports X4Builder.module_translate
Imports X4Builder.module_ware
Imports X4Builder.ui_draw

Partial Public Class page_ComplexProperies
  Inherits ui_Page_Template

#Region "Property delaration"

#End Region

#Region "Draw"

  Private Sub Paint_SubBalance(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal balance As Collection,
                               ByVal groupId As String, ByVal groupName As String)

    Dim rect As Rectangle
    ' VB "/" divides in floating point and the result is rounded back to Integer. For example, a
    ' cell width of 100 gives 66.67 - 1, which becomes 66.
    Dim colWidth As Integer = uiSIZE_CELL_WIDTH * 2 / 3 - 1
    Dim groupColumn1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, colWidth)
    Dim groupColumn2 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, colWidth)
    Dim groupColumn3 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, colWidth)
    Dim columns As uiGROUP_COLUMN() = {groupColumn1, groupColumn2, groupColumn3}


    Dim uiSortBy As String() = Nothing

    ' Check group state
    Dim collapsed As Boolean = False
    If mGroups.Contains(groupId) Then collapsed = mGroups(groupId).Collapsed
    Me.SetGroup(groupId, collapsed)

    ' Draw group caption
    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    ' Each section restarts the stripe so its first row always uses mBackColor.
    Me.mNextItemIsOdd = True

    ' An off-screen caption is neither drawn nor tracked, but dy still advances below.
    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

      groupColumn1.Text = Languages.GetText("{1001,1600}").Trim
      groupColumn2.Text = Languages.GetText("{1001,1609}").Trim
      groupColumn3.Text = Languages.GetText("{1001,2442}").Trim

      If Not collapsed Then
        ' The button shown names the next method in the cycle Amount, Balance, Name, not the
        ' current one.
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
      For Each ti As uiTRACKED_ITEM In trackedItems_caption

        Select Case ti.Style
          Case uiSTYLES_TRACKED_ITEM.GroupCollapser
            ti.Tag = Me.mGroups(groupId)
            Me.mTrackedItems.Add(ti)
          Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
            ' A non-zero Tip length counts as True. Only columns that carry a tip are tracked,
            ' each with its own ToolTip.
            If ti.Tip.Length Then
              ti.Style = uiSTYLES_TRACKED_ITEM.Text
              ti.Tag = Nothing
              ti.tooltip = New ToolTip
              Me.mTrackedItems.Add(ti)
            End If
          Case uiSTYLES_TRACKED_ITEM.SVGButton
            ' The original tag is kept and paired with an action descriptor; products use the same
            ' "balance" key with "sort_amount".
            ti.Tag = New Object() {ti.Tag, New Object() {"balance", "sort_balance"}}
            ti.BackColor = mBackColor
            Me.mTrackedItems.Add(ti)
          Case uiSTYLES_TRACKED_ITEM.CheckBox ' not used for this item
        End Select
      Next
    End If

    dy += rect.Height

    If collapsed Then Exit Sub

    ' ##### FIRST ROW ##### 

    ' Draw balance
    dx += uiSIZE_CELL_HEIGHT
    For Each item As xml_node In balance
      rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

      If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

        Dim backColor As Color = mBackColor
        If Me.mNextItemIsOdd = False Then backColor = mEvenBackColor

        Dim factories As Object = Nothing

        Dim name As String = Languages.GetText(CStr(item("name")))
        Dim valueCredit As Single = item("debit")
        Dim valueDebit As Single = item("credit")
        Dim valueTotal As Single = valueCredit + valueDebit

        ' Ware
        Dim ware As xml_node = Wares(item("id"))
        If Me.mItem("class") = "station" AndAlso Not ware("factories") Is Nothing Then
          factories = ware("factories")
        End If
        ' Transport color
        Dim transportColor As Color = ui_WareTransportColor(ware("transport"))

        ' Unlike the products list, a new column array is built for each balance row, so no
        ' styling carries between rows.
        columns = {
                   GetColumnsByValue(valueCredit, "### ### ### ### ##0", colWidth, backColor),
                   GetColumnsByValue(valueDebit, "### ### ### ### ##0", colWidth, backColor),
                   GetColumnsByValue(valueTotal, "### ### ### ### ##0", colWidth, backColor, uiF_BOLD)
                  }

        uiSortBy = Nothing
        ' factories is only set for stations, so the add button appears only for a station ware
        ' that has factories.
        If Not factories Is Nothing And
           Me.mItem("class") = "station" Then uiSortBy = New String() {"button_add"}
        Dim trackedItems_item As uiTRACKED_ITEM() =
                    uiDraw_GroupItem(True, name, columns, g, rect, uiF_NORMAL, backColor,
                                     transportColor, False, False, False, False,
                                     uiSortBy, , , , , True)

        For Each ti As uiTRACKED_ITEM In trackedItems_item

          Select Case ti.Style
            Case uiSTYLES_TRACKED_ITEM.Text
              ti.Tag = Wares(item("id"))
              ti.Style = uiSTYLES_TRACKED_ITEM.Ware
              If ti.Tip.Length Then ti.tooltip = New ToolTip
              Me.mTrackedItems.Add(ti)

            Case uiSTYLES_TRACKED_ITEM.SVGButton
              ti.Tag = {"button_add", factories}
              ti.Tip = Languages.GetText("{1001,3106}: {20102,1001}")
              ti.tooltip = New ToolTip
              Me.mTrackedItems.Add(ti)
          End Select
        Next
      End If

      ' dy and the stripe parity advance even for rows outside the clip, so row positions and
      ' colors stay the same while scrolling.
      dy += rect.Height
      Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
    Next

  End Sub

  Private Sub Paint_Products(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal balance As Collection,
                           ByVal groupId As String)

    ' An empty or missing list draws nothing, not even the caption, and leaves dy unchanged.
    If balance Is Nothing OrElse balance.Count = 0 Then Exit Sub

    Dim rect As Rectangle

    Dim groupColumn1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, )
    Dim groupColumn2 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, )
    Dim columns As uiGROUP_COLUMN() = {groupColumn1, groupColumn2}

    Dim uiSortBy As String() = Nothing

    ' Check group state
    Dim collapsed As Boolean = True
    ' Products start collapsed when the group is unknown. The balance section starts expanded.
    If mGroups.Contains(groupId) Then collapsed = mGroups(groupId).Collapsed
    Me.SetGroup(groupId, collapsed)

    ' Draw group caption
    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    Me.mNextItemIsOdd = True

    ' Count total total cargo production/consumption
    Dim balanceTotalPrice As Long = GetBalanceTotalPrice(balance)

    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
      If collapsed Then
        ' Trim drops the spaces left where the upper digit groups are empty. For example, 1234
        ' gives "1 234".
        groupColumn1.Text = Format$(balanceTotalPrice, "### ### ##0").Trim & Languages.GetText(" {1001,101}")
        groupColumn1.Format = uiSF_RIGHT
        groupColumn1.Font = uiF_BOLD
        groupColumn1.ForeColor = Color.Gray
        If balanceTotalPrice > 0 Then groupColumn1.ForeColor = Color.Green
        If balanceTotalPrice < 0 Then groupColumn1.ForeColor = Color.DarkRed
        ' A collapsed caption shows just the colored total in a single column.
        columns = {
                   groupColumn1
                  }
      Else
        groupColumn1.Text = Languages.GetText("{1001,1202}").Trim & " / " & Languages.GetText("{1001,102}")
        groupColumn2.Text = Languages.GetText("{1001,2980}, {1001,101}")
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
    groupColumn1.Format = uiSF_RIGHT
    groupColumn1.BackColor = mBackColor
    groupColumn2.Font = uiF_BOLD
    groupColumn2.Format = uiSF_RIGHT
    groupColumn2.BackColor = mBackColor

    ' Draw balance
    dx += uiSIZE_CELL_HEIGHT
    For Each item As xml_node In balance
      Dim wareId As String = item("id")
      ' This is read before the visibility check. The same entry becomes the checkbox tag, so the
      ' flag and the checkbox share one object.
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
        ' A whole value prints with no decimals and anything else is rounded to one place. For
        ' example, 12 gives "12" and 12.34 gives "12.3".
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
        If amount < 0 Then
          uiColor = Color.DarkRed
          groupColumn1.Text = "-" & groupColumn1.Text
          ' Both values are formatted from their absolute value, so the price column takes its
          ' sign from the amount, not from the price.
          groupColumn2.Text = "-" & groupColumn2.Text
        End If

        uiSortBy = Nothing
        If Not factories Is Nothing And
           Me.mItem("class") = "station" Then uiSortBy = New String() {"button_add"}

        groupColumn1.ForeColor = uiColor
        groupColumn1.BackColor = backColor
        groupColumn2.ForeColor = uiColor
        groupColumn2.BackColor = backColor
        ' A disabled ware keeps its amount but shows "---" in place of the price.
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

    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
      ' The total row continues the stripe parity left by the last product row.
      Dim backColor As Color = mBackColor
      If Me.mNextItemIsOdd = False Then backColor = mEvenBackColor
      Dim uiColor As Color = Color.Gray
      If CInt(balanceTotalPrice) = balanceTotalPrice Then
        groupColumn1.Text = Format$(CInt(Math.Abs(balanceTotalPrice)), "### ### ##0").Trim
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


#End Region

End Class
