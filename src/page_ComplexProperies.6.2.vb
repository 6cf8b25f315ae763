' Draws a ship's details panel onto a Graphics surface as a column of collapsible groups, reading
' nearly everything from the mShipInfo node tree and using the ship node passed in only for id,
' class, the model link tag and the diplomacyagent check. The vertical position dy is passed ByRef
' through every painter, and each caption adds its own height to it, so each group starts below
' the previous one. Collapse state lives in mGroups under a fixed group name and is registered
' with SetGroup before the caption is drawn. Collapser, clipboard, model-link and tooltip regions
' returned by the drawing helpers are tagged and appended to mTrackedItems. Paint_Ship draws the
' ship_info group first, then calls Paint_Ship_Orders, draws the crew group, and then calls the
' remaining section painters in a fixed order.
Partial Public Class page_ComplexProperies
 Inherits ui_Page_Template

 ''' <summary>
 ''' Leaves without drawing anything when either ship or mShipInfo is Nothing. Everything below,
 ''' including orders, crew and every later section, sits inside the check for the "properties"
 ''' node, so a ship without that node draws nothing at all.
 ''' </summary>
 Private Sub Paint_Ship(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
  '--------------------
  If ship Is Nothing Or mShipInfo Is Nothing Then Exit Sub
  Dim node_props As xml_node = mShipInfo("properties")
  ' Firepower and crew are optional; their rows and groups are skipped when these lookups return
  ' Nothing.
  Dim node_firepower As xml_node = mShipInfo("firepower")
  Dim node_crew As xml_node = mShipInfo("crew")
  '-----
  If node_props Is Nothing = False Then
   Dim item_ As uiTRACKED_ITEM
   Dim tracked() As uiTRACKED_ITEM
   Dim rect_ As Rectangle
   ' Header column used only on the crew caption, two cells wide and centred.
   Dim group_column As New uiGROUP_COLUMN(Languages.GetText("{1001,1202}"), uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2)
   Dim group_columns() As uiGROUP_COLUMN = {group_column}
   ' Single value column reused for every property row: its Text, ForeColor and other settings are
   ' changed just before each Paint_Group_Item call that passes group_item_columns.
   Dim group_item_column As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_LEFT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH)
   Dim group_item_columns() As uiGROUP_COLUMN = {group_item_column}
   Dim txt_ As String = Nothing
   Dim tt_ As String
   '-----
   mNextItemIsOdd = True
   '-----
   tt_ = node_props("name")
   '-----
   Dim clr_ As Color = node_props("nameColor")
   Dim icon_ As String = node_props("icon")
   Dim args As Object = {icon_, clr_, Nothing}
   ' Appends the code in parentheses, so a name "Alpha" with code "A1" becomes "Alpha (A1)".
   If node_props("code") IsNot Nothing Then tt_ &= " (" & node_props("code") & ")"
   ' Title row carrying the icon and name colour through args; its tracked items are not kept.
   Paint_Group_Item(g, dx, dy, tt_, clr_, uiF_NORMAL, Nothing, uiSTYLES_STATE_ICON.NONE, args)
   '-----
   Dim collapsed As Boolean = False
   Dim group_name_ As String = "ship_info"
   ' ship_info starts expanded the first time it is seen, while crew and orders start collapsed;
   ' after that the stored mGroups state wins.
   If mGroups.Contains(group_name_) Then collapsed = mGroups(group_name_).Collapsed
   SetGroup(group_name_, collapsed)
   '-----
   rect_ = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
   ' The caption is drawn only when its rectangle meets the visible clip, but dy still advances
   ' below, so the layout of later rows is the same whether or not the caption was painted.
   If RectangleF.Intersect(g.VisibleClipBounds, rect_).IsEmpty = False Then
    Dim state_ As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
    If Not node_props("hullFactor") = 1 Then
     state_ = uiSTYLES_STATE_ICON.NotWorking
    End If
    ' Checked after the hull test, so a ship with no pilot shows NoManager even when hullFactor
    ' also differs from 1.
    If node_props("pilotName") Is Nothing = True AndAlso
       node_props("pilot2Name") Is Nothing = True Then
     state_ = uiSTYLES_STATE_ICON.NoManager
    End If
    '-----
    tracked = uiDraw_GroupCaption(True, Languages.GetText("{1001,1111}"), Nothing, collapsed, g, rect_, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, state_)
    '-----
    For Each item_ In tracked
     ' Only the collapser region is kept, tagged with its mGroups entry.
     Select Case item_.Style
      Case uiSTYLES_TRACKED_ITEM.GroupCollapser
       item_.Tag = mGroups(group_name_)
       mTrackedItems.Add(item_)
      Case Else
     End Select
    Next
    '-----
   End If
   '-----
   dy += rect_.Height
   mNextItemIsOdd = True
   If collapsed = False Then
    ' Value cells from here on are two cells wide, right-aligned and bold.
    group_item_column.Width = uiSIZE_CELL_WIDTH * 2
    group_item_column.Format = uiSF_RIGHT
    group_item_column.Font = uiF_BOLD
    group_item_column.Text = ship("id")
    group_item_column.ForeColor = Color.Green
    '-----
    tracked = Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, "ID", mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
    ' The ID value cell is retyped as ClipboardText with the id as its tag.
    If tracked Is Nothing = False Then
     For Each item_ In tracked
      Select Case item_.Style
       Case uiSTYLES_TRACKED_ITEM.GroupColumn
        item_.Font = uiF_BOLD
        item_.Format = uiSF_RIGHT
        item_.Tag = ship("id")
        item_.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
        mTrackedItems.Add(item_)
      End Select
     Next
    End If
    '-----
    group_item_column.Text = node_props("model")
    group_item_column.ForeColor = ui_WareTransportColor("ship")
    txt_ = Languages.GetText("{1001,94}")
    tracked = Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
    If tracked Is Nothing = False Then
     For Each item_ In tracked
      Select Case item_.Style
       Case uiSTYLES_TRACKED_ITEM.GroupColumn
        ' The model value cell becomes a ShipModelLink tagged with the whole ship node.
        item_.Style = uiSTYLES_TRACKED_ITEM.ShipModelLink
        item_.Tag = ship
        mTrackedItems.Add(item_)
      End Select
     Next
    End If
    '-----
    If node_props("speed") Is Nothing = False Then
     ' The "### ### ### ##0" format groups digits in threes separated by spaces and Trim drops the
     ' leading spaces left by unused placeholders, so 1234567 becomes "1 234 567" before the unit
     ' text is added.
     group_item_column.Text = Format(node_props("speed"), "### ### ### ##0").Trim & Languages.GetText(" {1001,113}")
     group_item_column.ForeColor = mForeColor
     txt_ = Languages.GetText("{1001,8051}")
     Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
    End If
    '-----
    If node_props("travel") Is Nothing = False And Not ship("class") = "spacesuit" Then
     group_item_column.Text = Format(node_props("travel"), "### ### ### ##0").Trim & Languages.GetText(" {1001,113}")
     group_item_column.ForeColor = mForeColor
     txt_ = Languages.GetText("{1001,8053}")
     Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
    End If
    '-----
    group_item_column.Text = node_props("hull")
    group_item_column.ForeColor = mForeColor
    Dim state_ As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
    ' A hullFactor other than 1 turns the hull value orange and adds the NotWorking icon.
    If Not node_props("hullFactor") = 1 Then
     group_item_column.ForeColor = Color.DarkOrange
     state_ = uiSTYLES_STATE_ICON.NotWorking
    End If
    txt_ = Languages.GetText("{1001,1}")
    Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, state_)
    '-----
    If node_props("shield") Is Nothing = False And Not ship("class") = "spacesuit" Then
     group_item_column.Text = node_props("shield")
     group_item_column.ForeColor = node_props("shieldColor")
     txt_ = Languages.GetText("{1001,2}")
     Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
    End If
    '-----
    If node_props("pilotName") Is Nothing = False Then
     group_item_column.Text = node_props("pilotName")
     group_item_column.ForeColor = node_props("pilotColor")
     txt_ = Languages.GetText("{1001,4847}")
     Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
    End If
    '-----
    If node_props("pilot2Name") Is Nothing = False Then
     group_item_column.Text = node_props("pilot2Name")
     group_item_column.ForeColor = node_props("pilot2Color")
     txt_ = Languages.GetText("{1001,9403}")
     Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
    End If
    '--------------------
    If node_props("pilotName") Is Nothing = True AndAlso
       node_props("pilot2Name") Is Nothing = True Then
     ' With no pilot of either kind, a red placeholder row with the NoManager icon is drawn under
     ' the first pilot label, with periods removed from its text.
     group_item_column.Text = Replace(Languages.GetText("{1026,7801}"), ".", "")
     group_item_column.ForeColor = Color.Red
     txt_ = Languages.GetText("{1001,4847}")
     Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NoManager)
    End If
    '-----
    If node_firepower Is Nothing = False Then
     '-----
     If node_firepower("weapons_peak") Is Nothing = False Then
      ' The three firepower rows share the same digit grouping and unit text, and each is shown
      ' only when its value is present.
      group_item_column.Text = Format(node_firepower("weapons_peak"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}")
      group_item_column.ForeColor = mForeColor
      txt_ = Languages.GetText("{1001,9092}")
      Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
     End If
     '-----
     If node_firepower("weapons_sustained") Is Nothing = False Then
      group_item_column.Text = Format(node_firepower("weapons_sustained"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}")
      group_item_column.ForeColor = mForeColor
      txt_ = Languages.GetText("{1001,9093}")
      Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
     End If
     '-----
     If node_firepower("turrets_peak") Is Nothing = False Then
      group_item_column.Text = Format(node_firepower("turrets_peak"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}")
      group_item_column.ForeColor = mForeColor
      txt_ = Languages.GetText("{1001,8532}")
      tracked = Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
      If tracked Is Nothing = False Then
       For Each item_ In tracked
        Select Case item_.Style
         Case uiSTYLES_TRACKED_ITEM.Text
          ' Only Text regions that have no tip yet get the tip and a new ToolTip and are tracked;
          ' regions that already carry a tip are dropped.
          If item_.Tip.Length = 0 Then
           item_.Tip = Languages.GetText("{1026,8017}")
           item_.ToolTip = New ToolTip
           mTrackedItems.Add(item_)
          End If
         Case Else
        End Select
       Next
      End If
     End If
     '-----
    End If
    '-----
    If node_crew Is Nothing = False Then
     '-----
     If node_crew("boarding_attack") Is Nothing = False Then
      ' Val turns the attribute into a number before formatting, so non-numeric text is shown as
      ' 0.
      group_item_column.Text = Format(Val(node_crew("boarding_attack")), "### ### ### ##0").Trim
      group_item_column.ForeColor = mForeColor
      txt_ = Languages.GetText("{1001,1325}")
      Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, txt_, mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
     End If
     '-----
    End If
   End If
   ' Orders are drawn whether or not ship_info is collapsed, directly below it.
   Paint_Ship_Orders(g, dx, dy, ship)
   If node_crew Is Nothing = False Then
    ' Both amount and size must be present, because ToString is called on them; 12 and 20 give a
    ' caption ending in "(12/20)".
    txt_ = Languages.GetText("{1001,80}") & " (" & node_crew("amount").ToString & "/" & node_crew("size").ToString & ")"
    ' Crew without child nodes gets a plain, non-collapsible row, and the odd flag is flipped by
    ' hand because no Paint_Group_Item call is made for it.
    If node_crew.Nodes.Count = 0 Then
     '-----
     rect_ = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
     If RectangleF.Intersect(g.VisibleClipBounds, rect_).IsEmpty = False Then uiDraw_GroupItem(True, txt_, Nothing, g, rect_, uiF_BOLD, mGroupBackColor, mForeColor, False, False, False)
     '-----
     dy += rect_.Height
     mNextItemIsOdd = Not mNextItemIsOdd
     '-----
    Else
     '-----
     collapsed = True
     group_name_ = "ship_crew"
     If mGroups.Contains(group_name_) Then collapsed = mGroups(group_name_).Collapsed
     SetGroup(group_name_, collapsed)
     '-----
     rect_ = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
     If RectangleF.Intersect(g.VisibleClipBounds, rect_).IsEmpty = False Then
      Dim sticon As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
      ' The unassigned-crew icon appears whenever an "unassigned" entry is present, whatever its
      ' amount.
      If node_crew("unassigned") Is Nothing = False Then sticon = uiSTYLES_STATE_ICON.ShipUnssignedCrew
      tracked = uiDraw_GroupCaption(True, txt_, group_columns, collapsed, g, rect_, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, sticon)
      For Each item_ In tracked
       Select Case item_.Style
        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
         item_.Tag = mGroups(group_name_)
         mTrackedItems.Add(item_)
        Case Else
       End Select
      Next
     End If
     '-----
     dy += rect_.Height
     mNextItemIsOdd = True
     If collapsed = False Then
      ' The shared column still holds values set earlier, so its background is reset to the row
      ' colour before the crew rows.
      group_item_column.BackColor = mBackColor
      For Each node_ As xml_node In node_crew.Nodes
       Dim node_clr As Color = mForeColor
       Select Case node_.Name
        Case "unassigned"
         ' The unassigned entry is shown in orange so it stands out from the assigned crew.
         node_clr = Color.DarkOrange
       End Select
       group_item_column.ForeColor = node_clr
       group_item_column.Text = node_("amount")
       Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, node_("name"), mForeColor, uiF_NORMAL, group_item_columns, uiSTYLES_STATE_ICON.NONE)
      Next
     End If
     '--------------------
    End If
    '--------------------
   End If
   ' The remaining sections follow in fixed order, each receiving dy ByRef and starting where the
   ' previous one ended.
   Paint_Ship_Ammunition(g, dx, dy, ship)
   '--------------------
   Paint_Ship_Engines(g, dx, dy, ship)
   '--------------------
   Paint_Ship_Thruster(g, dx, dy, ship)
   '--------------------
   Paint_Ship_Shields(g, dx, dy, ship)
   '--------------------
   Paint_Ship_Weapons(g, dx, dy, ship)
   '--------------------
   Paint_Ship_Software(g, dx, dy, ship)
   '--------------------
   Paint_Ship_Modifications(g, dx, dy, ship)
   '-----
   Paint_Ship_Storage(g, dx, dy, ship)
   '-----
  End If
  '--------------------
 End Sub

 ''' <summary>
 ''' Draws the orders group from mShipInfo("orders"): a caption, then up to three nested levels of
 ''' rows, each level indented one more cell height. Ships carrying a diplomacyagent entry, and
 ''' orders nodes with no children, draw nothing.
 ''' </summary>
 Private Sub Paint_Ship_Orders(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
  '-----
  If ship("diplomacyagent") IsNot Nothing Then Exit Sub
  '-----
  Dim node_ As xml_node = mShipInfo("orders")
  If node_ Is Nothing = True Then Exit Sub
  ' Reads as (Count = 0) = True, i.e. leave when the orders node has no children.
  If node_.Nodes.Count = 0 = True Then Exit Sub
  '-----
  Dim item_ As uiTRACKED_ITEM
  Dim tracked() As uiTRACKED_ITEM
  Dim rect_ As Rectangle
  ' Right-aligned value column shared by the caption and every nested level; each row sets its
  ' fields before drawing it.
  Dim group_column As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2)
  Dim group_columns() As uiGROUP_COLUMN = {group_column}
  '-----
  Dim collapsed As Boolean = True
  Dim group_name_ As String = "ship_orders"
  If mGroups.Contains(group_name_) Then collapsed = mGroups(group_name_).Collapsed
  SetGroup(group_name_, collapsed)
  '-----
  rect_ = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
  If RectangleF.Intersect(g.VisibleClipBounds, rect_).IsEmpty = False Then
   Dim state_ As uiSTYLES_STATE_ICON
   Dim txt_ As String = node_("name")
   ' The "sign" attribute gives the caption's state icon directly.
   state_ = node_("sign")
   If node_("value") Is Nothing = False Then
    group_column.Text = node_("value")
    group_column.ForeColor = mForeColor
    group_column.BackColor = mGroupBackColor
    group_column.Font = uiF_BOLD
    ' The array is rebuilt because an earlier branch may have set group_columns to Nothing.
    group_columns = {group_column}
   Else
    ' Without a "value" attribute the caption has no value column at all.
    group_columns = Nothing
   End If
   '-----
   tracked = uiDraw_GroupCaption(True, txt_, group_columns, collapsed, g, rect_, uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, False, False, state_)
   For Each item_ In tracked
    Select Case item_.Style
     Case uiSTYLES_TRACKED_ITEM.GroupCollapser
      item_.Tag = mGroups(group_name_)
      mTrackedItems.Add(item_)
     Case Else
    End Select
   Next
  End If
  '-----
  dy += rect_.Height
  mNextItemIsOdd = True
  If collapsed = False Then
   ' The caption used the group background; rows below go back to the normal row colour.
   group_column.BackColor = mBackColor
   '-----
   For Each sub_node As xml_node In node_.Nodes
    '-----
    If sub_node("value") Is Nothing = False Then
     group_column.Text = sub_node("value")
     group_column.ForeColor = mForeColor
     group_column.Font = uiF_BOLD
     group_columns = {group_column}
    Else
     group_columns = Nothing
    End If
    '-----
    Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, sub_node("name"), mForeColor, uiF_BOLD, group_columns, sub_node("sign"))
    '-----
    For Each sub_node2 As xml_node In sub_node.Nodes
     '-----
     If sub_node2("value") Is Nothing = False Then
      group_column.Text = sub_node2("value")
      ' Third-level values take their colour from the node's own valueColor.
      group_column.ForeColor = sub_node2("valueColor")
      group_column.Font = uiF_BOLD
      group_columns = {group_column}
     ElseIf sub_node2("message") Is Nothing = False Then
      ' When there is no value, a message is shown instead, in orange and with periods removed; a
      ' row with neither has no value column.
      group_column.Text = Replace(sub_node2("message"), ".", "")
      group_column.ForeColor = Color.DarkOrange
      group_column.Font = uiF_BOLD
      group_columns = {group_column}
     Else
      group_columns = Nothing
     End If
     '-----
     Dim txt_ As String = sub_node2("name")
     Dim std_font As Font = uiF_NORMAL
     ' Third-level rows that have children are drawn bold, marking them as sub-headers.
     If sub_node2.Nodes.Count > 0 Then std_font = uiF_BOLD
     ' A timeback attribute is put before the name, so timeback "T" and name "N" give "(T) N".
     If sub_node2("timeback") Is Nothing = False Then txt_ = "(" & sub_node2("timeback") & ") " & sub_node2("name")
     Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT * 2, dy, txt_, mForeColor, std_font, group_columns, uiSTYLES_STATE_ICON.NONE)
     '-----
     If sub_node2.Nodes.Count > 0 Then
      '-----
      For Each sub_node3 As xml_node In sub_node2.Nodes
       '-----
       If sub_node3("value") Is Nothing = False Then
        ' Fourth-level rows use the same value, message or empty-column rule as the level above,
        ' indented three cell heights and always in the normal font.
        group_column.Text = sub_node3("value")
        group_column.ForeColor = sub_node3("valueColor")
        group_column.Font = uiF_BOLD
        group_columns = {group_column}
       ElseIf sub_node3("message") Is Nothing = False Then
        group_column.Text = Replace(sub_node3("message"), ".", "")
        group_column.ForeColor = Color.DarkOrange
        group_column.Font = uiF_BOLD
        group_columns = {group_column}
       Else
        group_columns = Nothing
       End If
       '-----
       Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT * 3, dy, sub_node3("name"), mForeColor, uiF_NORMAL, group_columns, uiSTYLES_STATE_ICON.NONE)
       '-----
      Next
      '-----
     End If
     '-----
    Next
   Next
   '-----
  End If
  '-----
 End Sub

End Class
