Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template


    ''' <summary>
    ''' Draws the whole ship page top-down into g, starting at (dx, dy). It begins with a title row,
    ''' then the collapsible "ship_info" group, the orders, and the crew. After that it draws
    ''' equipment and storage. dy is ByRef, so each section starts where the previous one ended, and
    ''' the caller receives the final height.
    ''' </summary>
    Private Sub Paint_Ship(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        ' Both the ship node and mShipInfo are required. The properties child is checked just
        ' below.
        If ship Is Nothing Or mShipInfo Is Nothing Then
            Exit Sub
        End If


        Dim nodeProperies As xml_node = mShipInfo("properties")
        Dim nodeFirepower As xml_node = mShipInfo("firepower")
        Dim nodeCrew As xml_node = mShipInfo("crew")


        If nodeProperies Is Nothing Then
            Exit Sub
        End If

        Dim ct As ui_draw.uiTRACKED_ITEM()
        Dim t As ui_draw.uiTRACKED_ITEM = Nothing

        Dim r As New Rectangle

        ' groupColumns is used only by the crew caption, as a two-cell-wide column. gcn is the
        ' single value cell reused by every detail row.
        Dim groupColumn As New ui_draw.uiGROUP_COLUMN(Languages.GetText("{1001,1202}"), ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim gcn As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

        Dim groupColumns() As ui_draw.uiGROUP_COLUMN = {groupColumn}
        Dim groupColumnsDescr() As ui_draw.uiGROUP_COLUMN = {gcn}

        Dim descr As String = Nothing

        ' The odd/even row alternation restarts before the title row. It restarts again before
        ' each group's rows, so shading does not depend on what was drawn before.
        mNextItemIsOdd = True

        Dim name As String = nodeProperies("name")
        Dim nameColor As Color = nodeProperies("nameColor")
        Dim icon As String = nodeProperies("icon")
        ' Packs the icon name and colour into an Object array. This array is handed to
        ' Paint_Group_Item as the title row's info icon.
        Dim infoIcon As Object = {icon, nameColor, Nothing}

        ' Appends the code in parentheses when present. For example, name "Falcon" with code
        ' "ABC-123" becomes "Falcon (ABC-123)".
        If Not nodeProperies("code") Is Nothing Then
            name &= " (" & nodeProperies("code") & ")"
        End If

        Me.Paint_Group_Item(g, dx, dy, name, nameColor, ui_draw.uiF_NORMAL, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, infoIcon, True)


        ' The collapsed state of each named group is kept in mGroups between repaints. The info
        ' group starts expanded, while crew and orders start collapsed.
        Dim group_collapsed As Boolean = False
        Dim group_name As String = "ship_info"

        If Me.mGroups.Contains(group_name) Then group_collapsed = Me.mGroups(group_name).Collapsed

        Me.SetGroup(group_name, group_collapsed, True)

        ' The caption spans the visible width minus the indent and a 5-pixel margin.
        r = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)

        ' The caption is drawn only when it intersects the visible area. dy is still advanced
        ' below either way, so the layout is identical whether or not the caption is on screen.
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            Dim stateicon = ui_draw.uiSTYLES_STATE_ICON.NONE

            ' The caption icon flags a damaged hull. The pilot check comes after it, so a ship
            ' without any pilot shows NoManager even if the hull is also damaged.
            If Not nodeProperies("hullFactor") = 1 Then
                stateicon = ui_draw.uiSTYLES_STATE_ICON.NotWorking
            End If

            If nodeProperies("pilotName") Is Nothing AndAlso nodeProperies("pilot2Name") Is Nothing Then
                stateicon = ui_draw.uiSTYLES_STATE_ICON.NoManager
            End If

            ct = ui_draw.uiDraw_GroupCaption(True, Languages.GetText("{1001,1111}"), Nothing, group_collapsed, g, r, ui_draw.uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, stateicon, Nothing, Nothing)
            ' Only the collapser element is registered. Its Tag is the group entry, so clicking it
            ' can flip that group's Collapsed flag for the next repaint.
            For Each c In ct
                t = c

                Select Case t.Style
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                        t.Tag = Me.mGroups(group_name)
                        Me.mTrackedItems.Add(t)
                End Select
            Next
        End If

        dy += r.Height

        mNextItemIsOdd = True

        If group_collapsed = False Then
            ' These settings on gcn persist for every later detail row: two cells wide,
            ' right-aligned and bold. Later rows change only Text and ForeColor, and the ID row's
            ' green is replaced immediately.
            gcn.Width = ui_draw.uiSIZE_CELL_WIDTH * 2
            gcn.Format = ui_draw.uiSF_RIGHT
            gcn.Font = ui_draw.uiF_BOLD
            gcn.Text = ship("id")
            gcn.ForeColor = Color.Green

            ' Paint_Group_Item returns the tracked elements of the row it drew. The code below
            ' picks out the value cell.
            ct = Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, "ID", mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)

            If Not ct Is Nothing Then
                For Each c In ct
                    t = c

                    Select Case t.Style
                        ' The ID value cell becomes a clipboard item carrying the raw id. Clicking
                        ' it copies the ID instead of behaving as plain text.
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                            t.Font = ui_draw.uiF_BOLD
                            t.Format = ui_draw.uiSF_RIGHT
                            t.Tag = ship("id")
                            t.Style = ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText

                            Me.mTrackedItems.Add(t)
                    End Select
                Next
            End If

            gcn.Text = nodeProperies("model")
            gcn.ForeColor = ui_draw.ui_WareTransportColor("ship")

            descr = Languages.GetText("{1001,94}")

            ct = Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)

            If Not ct Is Nothing Then
                For Each c In ct
                    t = c

                    Select Case t.Style
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                            ' The model cell becomes a link whose Tag is the whole ship node, so
                            ' the handler has everything it needs to open the model's information.
                            t.Style = ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                            t.Tag = ship

                            Me.mTrackedItems.Add(t)
                    End Select
                Next
            End If

            If Not nodeProperies("speed") Is Nothing Then
                ' "### ### ### ##0" groups digits in threes with spaces, so 1234567 gives "1 234
                ' 567". Trim removes the leading separators left over for short numbers such as
                ' 250. The leading space before the unit is part of the text passed to GetText.
                gcn.Text = Format(nodeProperies("speed"), "### ### ### ##0").Trim & Languages.GetText(" {1001,113}")
                gcn.ForeColor = mForeColor

                descr = Languages.GetText("{1001,8051}")
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)
            End If

            ' Travel speed and shield rows are skipped for ships whose class is "spacesuit".
            If Not nodeProperies("travel") Is Nothing And Not ship("class") = "spacesuit" Then
                gcn.Text = Format(nodeProperies("travel"), "### ### ### ##0").Trim & Languages.GetText(" {1001,113}")
                gcn.ForeColor = mForeColor

                descr = Languages.GetText("{1001,8053}")
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)
            End If

            gcn.Text = nodeProperies("hull")
            gcn.ForeColor = mForeColor

            Dim stateTitle As ui_draw.uiSTYLES_STATE_ICON = ui_draw.uiSTYLES_STATE_ICON.NONE

            ' A hullFactor other than 1 turns the hull value dark orange and puts the NotWorking
            ' icon on its label, matching the caption icon set above.
            If Not nodeProperies("hullFactor") = 1 Then
                gcn.ForeColor = Color.DarkOrange
                stateTitle = ui_draw.uiSTYLES_STATE_ICON.NotWorking
            End If

            descr = Languages.GetText("{1001,1}")
            Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, stateTitle, Nothing, True)

            If Not nodeProperies("shield") Is Nothing And Not ship("class") = "spacesuit" Then
                gcn.Text = nodeProperies("shield")
                ' The shield colour is taken from the data as a Color rather than chosen here.
                gcn.ForeColor = CType(nodeProperies("shieldColor"), Color)

                descr = Languages.GetText("{1001,2}")
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)
            End If

            If Not nodeProperies("pilotName") Is Nothing Then
                gcn.Text = nodeProperies("pilotName")
                gcn.ForeColor = CType(nodeProperies("pilotColor"), Color)

                descr = Languages.GetText("{1001,4847}")
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)
            End If

            If Not nodeProperies("pilot2Name") Is Nothing Then
                gcn.Text = nodeProperies("pilot2Name")
                gcn.ForeColor = CType(nodeProperies("pilot2Color"), Color)

                descr = Languages.GetText("{1001,9403}")
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)
            End If

            ' With neither pilot present, a red placeholder row appears under the pilot label
            ' instead. Periods are stripped from its text, and the row carries the same NoManager
            ' icon as the caption.
            If nodeProperies("pilotName") Is Nothing AndAlso nodeProperies("pilot2Name") Is Nothing Then
                gcn.Text = Replace(Languages.GetText("{1026,7801}"), ".", "")
                gcn.ForeColor = Color.Red

                descr = Languages.GetText("{1001,4847}")
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NoManager, Nothing, True)
            End If

            If Not nodeFirepower Is Nothing Then
                If Not nodeFirepower("weapons_peak") Is Nothing Then
                    gcn.Text = Format(nodeFirepower("weapons_peak"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}")
                    gcn.ForeColor = mForeColor

                    descr = Languages.GetText("{1001,9092}")
                    Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)
                End If

                If Not nodeFirepower("weapons_sustained") Is Nothing Then
                    gcn.Text = Format(nodeFirepower("weapons_sustained"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}")
                    gcn.ForeColor = mForeColor

                    descr = Languages.GetText("{1001,9093}")
                    Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)
                End If

                If Not nodeFirepower("turrets_peak") Is Nothing Then
                    gcn.Text = Format(nodeFirepower("turrets_peak"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}")
                    gcn.ForeColor = mForeColor

                    descr = Languages.GetText("{1001,8532}")
                    ct = Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)

                    ' Only the turret peak row gets extra handling. Any text cell without a tip
                    ' receives a tip text and a new ToolTip, and is then tracked so it can display
                    ' that tip.
                    If Not ct Is Nothing Then
                        For Each c In ct
                            t = c

                            Select Case t.Style
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                    If t.Tip.Length = 0 Then
                                        t.Tip = Languages.GetText("{1026,8017}")
                                        t.ToolTip = New ToolTip()
                                        Me.mTrackedItems.Add(t)
                                    End If
                            End Select
                        Next
                    End If
                End If
            End If

            If Not nodeCrew Is Nothing Then
                If Not nodeCrew("boarding_attack") Is Nothing Then
                    ' Val turns the attribute into a number before formatting. Text that does not
                    ' start with a number becomes 0, and no unit is appended.
                    gcn.Text = Format(Val(nodeCrew("boarding_attack")), "### ### ### ##0").Trim
                    gcn.ForeColor = mForeColor

                    descr = Languages.GetText("{1001,1325}")
                    Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, descr, mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)
                End If
            End If

        End If


        ' Orders are drawn between the info group and the crew, whether or not the info group is
        ' collapsed. They take their own collapsible group.
        Me.Paint_Ship_Orders(g, dx, dy, ship)


        If Not nodeCrew Is Nothing Then
            ' The crew heading shows the amount over the size, for example "(12/20)" after the
            ' localized label. It also serves as the heading when no individual crew entries
            ' exist.
            Dim gName As String = Languages.GetText("{1001,80}") & " (" & nodeCrew("amount").ToString & "/" & nodeCrew("size").ToString & ")"

            ' With no child entries there is nothing to expand, so a single non-collapsible row is
            ' drawn instead of a group caption.
            If nodeCrew.Nodes.Count = 0 Then
                r = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                    ui_draw.uiDraw_GroupItem(True, gName, Nothing, g, r, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                End If

                dy += r.Height

                ' This row bypasses Paint_Group_Item, so the alternation is flipped here to keep
                ' later rows shaded in step.
                mNextItemIsOdd = Not mNextItemIsOdd
            Else
                group_collapsed = True
                group_name = "ship_crew"

                If Me.mGroups.Contains(group_name) Then group_collapsed = Me.mGroups(group_name).Collapsed

                Me.SetGroup(group_name, group_collapsed, True)

                r = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                    Dim stateicon = ui_draw.uiSTYLES_STATE_ICON.NONE

                    ' The presence of an "unassigned" attribute on the crew node puts a warning
                    ' icon on the crew caption.
                    If Not nodeCrew("unassigned") Is Nothing Then
                        stateicon = ui_draw.uiSTYLES_STATE_ICON.ShipUnssignedCrew
                    End If

                    ct = ui_draw.uiDraw_GroupCaption(True, gName, groupColumns, group_collapsed, g, r, ui_draw.uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, stateicon, Nothing, Nothing)
                    For Each c In ct
                        t = c

                        Select Case t.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                t.Tag = Me.mGroups(group_name)
                                Me.mTrackedItems.Add(t)
                        End Select
                    Next
                End If

                dy += r.Height

                mNextItemIsOdd = True

                If group_collapsed = False Then
                    gcn.BackColor = mBackColor

                    ' One row per crew entry, with its name as the label and its amount as the
                    ' value. An entry named "unassigned" shows its amount in dark orange.
                    For Each nodeCrewMember As xml_node In nodeCrew.Nodes
                        Dim fc As Color = mForeColor

                        If nodeCrewMember.Name = "unassigned" Then
                            fc = Color.DarkOrange
                        End If

                        gcn.ForeColor = fc
                        gcn.Text = nodeCrewMember("amount")


                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, nodeCrewMember("name"), mForeColor, ui_draw.uiF_NORMAL, groupColumnsDescr, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)
                    Next
                End If
            End If
        End If

        ' The remaining sections are drawn in this fixed order. Each continues from the dy left by
        ' the one before.
        Me.Paint_Ship_Ammunition(g, dx, dy, ship)
        Me.Paint_Ship_Engines(g, dx, dy, ship)
        Me.Paint_Ship_Thruster(g, dx, dy, ship)
        Me.Paint_Ship_Shields(g, dx, dy, ship)
        Me.Paint_Ship_Weapons(g, dx, dy, ship)

        'software
        Me.Paint_Ship_Software(g, dx, dy, ship)
        Me.Paint_Ship_Modifications(g, dx, dy, ship)

        Me.Paint_Ship_Storage(g, dx, dy, ship)
    End Sub


    ''' <summary>
    ''' Draws the collapsible "ship_orders" group from mShipInfo's "orders" node. Orders are nested
    ''' up to three levels (order, step and sub-entry), and each level is indented by one more cell
    ''' height. The caption takes its text, optional value and state icon from the orders node
    ''' itself.
    ''' </summary>
    Private Sub Paint_Ship_Orders(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        ' Ships that have a "diplomacyagent" attribute get no orders section at all, and dy is
        ' left unchanged.
        If Not ship("diplomacyagent") Is Nothing Then
            Exit Sub
        End If

        Dim node As xml_node = mShipInfo("orders")

        ' An orders node with no children draws nothing, not even an empty caption.
        If node Is Nothing OrElse node.Nodes.Count = 0 Then
            Exit Sub
        End If

        Dim ct As ui_draw.uiTRACKED_ITEM()
        Dim t As ui_draw.uiTRACKED_ITEM = Nothing

        Dim r As New Rectangle
        ' gc is the one value cell shared by the caption and every row. Each row sets it again,
        ' and when a row has no value Nothing is passed instead of gc.
        Dim gc As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim groupColumns() As ui_draw.uiGROUP_COLUMN = {gc}
        Dim groupCollapsed As Boolean = True

        Dim groupName As String = "ship_orders"

        If Me.mGroups.Contains(groupName) Then groupCollapsed = Me.mGroups(groupName).Collapsed

        Me.SetGroup(groupName, groupCollapsed, True)

        r = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            Dim name As String = node("name")
            ' The "sign" attribute is used directly as the state icon shown on the caption.
            Dim sign As ui_draw.uiSTYLES_STATE_ICON = node("sign")

            ' A caption value is shown only when the node has one. Otherwise the caption has no
            ' value column.
            If Not node("value") Is Nothing Then
                gc.Text = node("value")
                gc.ForeColor = mForeColor
                gc.BackColor = mGroupBackColor
                gc.Font = ui_draw.uiF_BOLD

                groupColumns = {gc}
            Else
                groupColumns = Nothing
            End If

            ct = ui_draw.uiDraw_GroupCaption(True, name, groupColumns, groupCollapsed, g, r, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, False, False, sign, Nothing, Nothing)

            For Each c In ct
                t = c

                Select Case t.Style
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                        t.Tag = Me.mGroups(groupName)
                        Me.mTrackedItems.Add(t)
                End Select
            Next
        End If

        dy += r.Height

        mNextItemIsOdd = True

        If groupCollapsed = False Then
            ' Rows use the normal background. The group background set for the caption value would
            ' otherwise carry over into them.
            gc.BackColor = mBackColor

            For Each nodeorder As xml_node In node.Nodes
                If Not nodeorder("value") Is Nothing Then
                    gc.Text = nodeorder("value")
                    gc.ForeColor = mForeColor
                    gc.Font = ui_draw.uiF_BOLD

                    groupColumns = {gc}
                Else
                    groupColumns = Nothing
                End If

                ' Top-level orders are bold. Their state icon comes from each order's own "sign"
                ' attribute.
                Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, nodeorder("name"), mForeColor, ui_draw.uiF_BOLD, groupColumns, nodeorder("sign"), Nothing, True)


                For Each nodeorderssm As xml_node In nodeorder.Nodes
                    ' A step shows its value in the colour given by "valueColor". Failing that, it
                    ' shows its message in dark orange with periods removed. With neither, the
                    ' value column is left out.
                    If Not nodeorderssm("value") Is Nothing Then
                        gc.Text = nodeorderssm("value")
                        gc.ForeColor = CType(nodeorderssm("valueColor"), Color)
                        gc.Font = ui_draw.uiF_BOLD

                        groupColumns = {gc}
                    ElseIf Not nodeorderssm("message") Is Nothing Then
                        gc.Text = Replace(nodeorderssm("message"), ".", "")
                        gc.ForeColor = Color.DarkOrange
                        gc.Font = ui_draw.uiF_BOLD

                        groupColumns = {gc}
                    Else
                        groupColumns = Nothing
                    End If

                    Dim nItemLabel As String = nodeorderssm("name")
                    Dim nItemFont As Font = ui_draw.uiF_NORMAL

                    ' Steps that have sub-entries are drawn bold, marking them as headings for the
                    ' rows beneath.
                    If nodeorderssm.Nodes.Count > 0 Then
                        nItemFont = ui_draw.uiF_BOLD
                    End If

                    ' A "timeback" attribute is prefixed in parentheses. For example, timeback
                    ' "5m" with name "Dock" gives "(5m) Dock".
                    If Not nodeorderssm("timeback") Is Nothing Then
                        nItemLabel = "(" & nodeorderssm("timeback") & ") " & nodeorderssm("name")
                    End If

                    Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT * 2, dy, nItemLabel, mForeColor, nItemFont, groupColumns, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)

                    If nodeorderssm.Nodes.Count > 0 Then
                        ' Sub-entries follow the same value, message or none rule as steps. They
                        ' are indented one level further and always use the normal font.
                        For Each nodeorderuser As xml_node In nodeorderssm.Nodes
                            If Not nodeorderuser("value") Is Nothing Then
                                gc.Text = nodeorderuser("value")
                                gc.ForeColor = CType(nodeorderuser("valueColor"), Color)
                                gc.Font = ui_draw.uiF_BOLD

                                groupColumns = {gc}
                            ElseIf Not nodeorderuser("message") Is Nothing Then
                                gc.Text = Replace(nodeorderuser("message"), ".", "")
                                gc.ForeColor = Color.DarkOrange
                                gc.Font = ui_draw.uiF_BOLD

                                groupColumns = {gc}
                            Else
                                groupColumns = Nothing
                            End If

                            Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT * 3, dy, nodeorderuser("name"), mForeColor, ui_draw.uiF_NORMAL, groupColumns, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, True)
                        Next
                    End If

                Next
            Next
        End If
    End Sub

End Class
