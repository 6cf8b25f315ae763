Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Menu

Partial Public Class page_ShipProperties
  Inherits ui_Page_Template

#Region "Members"


#End Region

#Region "Properties"

#End Region

#Region "Paint"


  ''' <summary>
  ''' Draws one row per matching shield slot and then four summary rows. dy is ByRef so the caller
  ''' continues below the last row; it advances even for rows outside the visible clip.
  ''' </summary>
  Private Sub Paint_PropertiesShield(g As Graphics, dx As Integer, ByRef dy As Integer)
    If IsSpecialShip() Then Return
    If mShipEquipment("shields") Is Nothing Then Return

    Dim xRectangle As New Rectangle
    Dim xItems As uiTRACKED_ITEM() = Nothing
    Dim xItem As uiTRACKED_ITEM = Nothing

    Dim xDelay As Single = 0

    ' The name of the first child under shields becomes the tag a connection must carry to be
    ' listed here.
    Dim xConnectionTag As String = mShipEquipment("shields").Nodes(1).Name

    Dim xCapacity As Long = 0
    Dim xRechargeRate As Long = 0
    Dim xDelayTime As Double = 0
    Dim xShield As xml_node = Nothing

    ' One column object reused by every summary row; its colors and text are overwritten before
    ' each draw.
    Dim xEmptyColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

    Dim xTags As uiGROUP_COLUMN()
    Dim xNumber As Integer = 0
    ' xNumber counts every matching slot, xFittedCount only slots with a fitted shield, and
    ' xFittedCount is the divisor when averaging delays.
    Dim xFittedCount As Integer = 0

    For Each xNode As xml_node In mShip("connections").Nodes
      If xNode("tags") Is Nothing Then Continue For
      If Not xNode("tags").Contains("shield") Then Continue For
      ' A slot tagged noshield is skipped even though it passed the shield test above.
      If xNode("tags").Contains("noshield") Then Continue For
      If Not xNode("tags").Contains(xConnectionTag) Then Continue For

      xNumber = xNumber + 1
      xRectangle = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

      ' Totals are summed before the visibility check, so slots scrolled out of view still count.
      ' Sums are raw; ship and modification factors are applied later.
      xShield = Nothing
      If xNode.Nodes.Count > 0 AndAlso xNode.Nodes(1)("ref") IsNot Nothing Then xShield = GetShipShield("shields." & xConnectionTag, xNode.Nodes(1)("ref"))
      If xShield IsNot Nothing Then
        xCapacity += xShield("properties.recharge.max")
        xRechargeRate += xShield("properties.recharge.rate")
        xDelayTime += xShield("properties.recharge.delay")
        xFittedCount = xFittedCount + 1
      Else
        ' An empty slot, or one whose part the data lacks, shows a placeholder item and adds
        ' nothing to the totals or to xFittedCount.
        xShield = GetEmptyItem("shieldgenerator")
      End If

      ' Only drawing is skipped for invisible rows; counting and layout still happen.
      If Not RectangleF.Intersect(g.VisibleClipBounds, xRectangle).IsEmpty Then


        Dim xBackColor As Color = mBackColor
        ' Rows alternate background by the shared mNextItemIsOdd flag, toggled once per row.
        If mNextItemIsOdd = False Then
          xBackColor = mEvenBackColor
        End If

        ' The display name is read before the connection data is written onto the cloned node
        ' below.
        Dim xName As String = Languages.GetText(xShield("properties.identification.name"))

        ' The connection name and tags are set on the result of Clone, not on the node
        ' GetShipShield returned.
        xShield = xShield.Clone(True, True)
        xShield("connection") = xNode("name")
        xShield("connection_tags") = xNode("tags")

        Dim xGroupName As String = Languages.GetText("{1001,8072}") & " " & xNumber & ":"
        xItems = uiDraw_GroupItem(True, xGroupName, Nothing, g, xRectangle, uiF_NORMAL, xBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

        For Each xItem In xItems
          Select Case xItem.Style
            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
              If xItem.Tip.Length > 0 Then
                xItem.ToolTip = New ToolTip
                mTrackedItems.Add(xItem)
              End If
          End Select
        Next

        ' Connections marked virtual are shown read-only.
        Dim xEditable As Boolean = Not CBool(xNode("virtual"))

        ' The drop list starts one cell width plus one cell height to the right of the slot label.
        Dim xX As Integer = dx + uiSIZE_CELL_WIDTH + uiSIZE_CELL_HEIGHT
        Dim xWidth As Integer = CInt(g.VisibleClipBounds.Width - 5 - xX)
        xRectangle = uiGetRectangle(xX, dy, xWidth, uiSIZE_CELL_HEIGHT)

        ' xItem still holds the last item from the loop above, so no drop list is drawn when the
        ' group produced no items.
        If xItem IsNot Nothing Then
          xItem = uiDRAW_DropList(xName, g, xRectangle, mForeColor, xBackColor, False, xEditable, Nothing)
          If xEditable = True Then
            ' The cloned shield, carrying its connection name and tags, travels with the editable
            ' drop list in Tag.
            xItem.Tag = xShield
          Else
            ' A read-only slot is turned into plain text.
            xItem.Style = uiSTYLES_TRACKED_ITEM.Text
          End If

          If xItem.Tip.Length > 0 Then
            xItem.ToolTip = New ToolTip
          End If
          mTrackedItems.Add(xItem)
        End If
      End If
      ' Every slot advances dy and flips the row parity, drawn or not, so row positions and colors
      ' stay stable while scrolling.
      dy += uiSIZE_GROUP_HEIGHT
      mNextItemIsOdd = Not mNextItemIsOdd
    Next


    ' Summary rows appear only when at least one matching slot exists, even if every slot is
    ' empty.
    If xNumber > 0 Then

      '-----------------***---------------
      '-----------------***--------------- Total Capacity


      '------------ Capacity Factors -----------------
      Dim xCapacityFactor As Single = 1.0F
      Dim xRechargerateFactor As Single = 1.0F
      Dim xRechargedelayFactor As Single = 1.0F
      ' Ship-level shield factors default to 1.0 and are overridden only by the entries present
      ' under properties.modifiers.shield.
      Dim xShipModifier As xml_node = GetShip(Ship("macro"))

      If xShipModifier IsNot Nothing AndAlso xShipModifier("properties.modifiers.shield") IsNot Nothing Then
        Dim xModifier As xml_node = xShipModifier("properties.modifiers.shield")
        If xModifier("capacity") IsNot Nothing Then
          xCapacityFactor = xModifier("capacity")
        End If
        If xModifier("rechargerate") IsNot Nothing Then
          xRechargerateFactor = xModifier("rechargerate")
        End If

        If xModifier("rechargedelay") IsNot Nothing Then
          xRechargedelayFactor = xModifier("rechargedelay")
        End If
      End If
      '-----------------------------------------------


      mShip("statistics.shield") = CInt(xCapacity * GetModificationValue("capacity") * xCapacityFactor)
      ' statistics.shield was stored just above, outside the visibility check, so it is refreshed
      ' on every paint that reaches here.
      xRectangle = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

      If Not RectangleF.Intersect(g.VisibleClipBounds, xRectangle).IsEmpty Then

        Dim xBackColor As Color = mBackColor
        Dim xForeColor As Color = mForeColor
        Dim xColumnText As String = Languages.GetText("{1001,9060}").Trim
        Dim xColumnFont As Font = uiF_NORMAL
        ' The label shows the ship factor as a signed percent: 1.25 gives +25 percent in green.
        ' Below 1 the negative value supplies its own minus sign, hence no added plus.
        If xCapacityFactor > 1 Then
          xColumnFont = uiF_BOLD
          xForeColor = Color.Green
          xColumnText &= " (+" & Format(xCapacityFactor - 1, "###.#%") & ")"
        ElseIf xCapacityFactor < 1.0F Then
          xColumnFont = uiF_BOLD
          xForeColor = Color.DarkRed
          xColumnText &= " (" & Format(xCapacityFactor - 1, "###.#%") & ")"
        End If


        If mNextItemIsOdd = False Then
          xBackColor = mEvenBackColor
        End If

        ' The value is colored by GetModificationColor, independent of the label color chosen from
        ' the ship factor.
        xEmptyColumn.ForeColor = GetModificationColor("capacity")
        xEmptyColumn.BackColor = xBackColor
        ' Capacity is raw sum times modification value times ship factor. Two shields of 1000 with
        ' factor 1.2 and modification 1 show 2400.
        xEmptyColumn.Text = Format(CInt(xCapacity * GetModificationValue("capacity") * xCapacityFactor), "### ### ### ##0").Trim & Languages.GetText(" {1001,118}").TrimEnd
        xTags = {xEmptyColumn}
        xItems = uiDraw_GroupItem(True, xColumnText, xTags, g, xRectangle, xColumnFont, xBackColor, xForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

        If xItems(0).Tip.Length > 0 Then
          xItems(0).ToolTip = New ToolTip
          mTrackedItems.Add(xItems(0))
        End If
      End If
      dy += xRectangle.Height
      mNextItemIsOdd = Not mNextItemIsOdd

      '-----------------***--------------- Recharge Rate

      xRectangle = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

      If Not RectangleF.Intersect(g.VisibleClipBounds, xRectangle).IsEmpty Then

        Dim xBackColor As Color = mBackColor
        If mNextItemIsOdd = False Then
          xBackColor = mEvenBackColor
        End If


        Dim xHead As String = Languages.GetText("{1001,9079}").Trim
        Dim xColumnFont As Font = uiF_NORMAL
        Dim xForeColor As Color = mForeColor
        If xRechargerateFactor > 1.0F Then
          xColumnFont = uiF_BOLD
          xForeColor = Color.Green
          xHead &= " (+" & Format(xRechargerateFactor - 1, "###.#%") & ")"
        ElseIf xRechargerateFactor < 1.0F Then
          xColumnFont = uiF_BOLD
          xForeColor = Color.DarkRed
          xHead &= " (" & Format(xRechargerateFactor - 1, "###.#%") & ")"
        End If

        xEmptyColumn.ForeColor = GetModificationColor("rechargerate")
        xEmptyColumn.BackColor = xBackColor
        ' Rate is truncated after the ship factor and before the modification value: 15 times 1.1
        ' is 16.5, which Fix cuts to 16.
        xEmptyColumn.Text = Format(Fix(xRechargeRate * xRechargerateFactor) * GetModificationValue("rechargerate"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}").TrimEnd

        xTags = {xEmptyColumn}
        xItems = uiDraw_GroupItem(True, xHead, xTags, g, xRectangle, xColumnFont, xBackColor, xForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

        For Each xItem In xItems
          Select Case xItem.Style
            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
              If xItem.Tip.Length > 0 Then
                xItem.ToolTip = New ToolTip
                mTrackedItems.Add(xItem)
              End If
          End Select
        Next
      End If
      dy += xRectangle.Height
      mNextItemIsOdd = Not mNextItemIsOdd

      '-----------------***---------------
      '-----------------***--------------- Delay Time
      xRectangle = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

      If Not RectangleF.Intersect(g.VisibleClipBounds, xRectangle).IsEmpty Then
        xDelay = 0
        ' Delay is the average over fitted shields, scaled by both factors. Delays 2 and 4 with
        ' factor 0.9 give 3 times 0.9, which is 2.7. The xFittedCount guard avoids dividing by zero.
        If xFittedCount > 0 Then xDelay = CSng(xDelayTime * GetModificationValue("rechargedelay") * xRechargedelayFactor / xFittedCount)

        Dim xBackColor As Color = mBackColor
        If mNextItemIsOdd = False Then
          xBackColor = mEvenBackColor
        End If

        Dim xForeColor As Color = mForeColor
        Dim xHead As String = Languages.GetText("{20110,13011}").Trim
        Dim xColumnFont As Font = uiF_NORMAL
        ' For delay the colors are inverted: a factor below 1 shortens the delay and is shown
        ' green.
        If xRechargedelayFactor < 1.0F Then
          xColumnFont = uiF_BOLD
          xForeColor = Color.Green
          xHead &= " (" & Format(xRechargedelayFactor - 1, "###.#%") & ")"
        ElseIf xRechargedelayFactor > 1.0F Then
          xColumnFont = uiF_BOLD
          xForeColor = Color.DarkRed
          xHead &= " (+" & Format(xRechargedelayFactor - 1, "###.#%") & ")"
        End If

        xEmptyColumn.ForeColor = GetModificationColor("rechargedelay")
        xEmptyColumn.BackColor = xBackColor
        xEmptyColumn.Text = Format(xDelay, "### ### ##0.00") & Languages.GetText(" {1001,100}")

        xTags = {xEmptyColumn}
        xItems = uiDraw_GroupItem(True, xHead, xTags, g, xRectangle, xColumnFont, xBackColor, xForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

        For Each xItem In xItems
          Select Case xItem.Style
            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
              If xItem.Tip.Length > 0 Then
                xItem.ToolTip = New ToolTip
                mTrackedItems.Add(xItem)
              End If
          End Select
        Next
      End If
      dy += xRectangle.Height
      mNextItemIsOdd = Not mNextItemIsOdd

      '-----------------***---------------
      '-----------------***--------------- Total Regeneration
      xRectangle = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
      If Not RectangleF.Intersect(g.VisibleClipBounds, xRectangle).IsEmpty Then

        Dim xBackColor As Color = mBackColor
        If mNextItemIsOdd = False Then
          xBackColor = mEvenBackColor
        End If

        xEmptyColumn.ForeColor = mForeColor
        xEmptyColumn.BackColor = xBackColor

        Dim xTrueRegen As Single = 0
        Dim xRegen As Single = 0
        ' Both times use capacity over rate plus average delay, and neither applies
        ' GetModificationValue. Without a rate or a fitted shield both stay 0 and the row is
        ' uncolored.
        If xRechargeRate > 0 And xFittedCount > 0 Then
          xRegen = CSng(Math.Round(xCapacity * xCapacityFactor / xRechargeRate + xDelayTime / xFittedCount, 2))
          ' xRegen applies only the capacity factor and xTrueRegen adds the rate and delay
          ' factors. Capacity 1000, rate 100, average delay 2 and rate factor 1.25 give 12 against
          ' 10, so the row turns green.
          xTrueRegen = CSng(Math.Round(xCapacity * xCapacityFactor / (xRechargeRate * xRechargerateFactor) + xDelayTime * xRechargedelayFactor / xFittedCount, 2))
        End If

        Dim xColumnFont As Font = uiF_NORMAL
        Dim xFg As Color = mForeColor
        If xTrueRegen < xRegen Then
          xColumnFont = uiF_BOLD
          xFg = Color.Green
        ElseIf xTrueRegen > xRegen Then
          xColumnFont = uiF_BOLD
          xFg = Color.DarkRed
        End If


        ' Only the factored time xTrueRegen is displayed; xRegen serves only to pick the color.
        xEmptyColumn.Text = Format(xTrueRegen, "### ### ##0.00") & Languages.GetText(" {1001,100}")
        xTags = {xEmptyColumn}
        xItems = uiDraw_GroupItem(True, Languages.GetText("{1001,82}").Trim, xTags, g, xRectangle, xColumnFont, xBackColor, xFg, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
        For Each xItem In xItems
          Select Case xItem.Style
            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
              If xItem.Tip.Length > 0 Then
                xItem.ToolTip = New ToolTip
                mTrackedItems.Add(xItem)
              End If
          End Select
        Next
      End If
      ' The last summary row advances dy and the parity like the others, so whatever the caller
      ' draws next continues the alternation.
      dy += xRectangle.Height
      mNextItemIsOdd = Not mNextItemIsOdd
    End If
  End Sub

#End Region

End Class
