' Draws the station sections of the map page's info panel: ware balance, trade wares, storages,
' offers and build storage. Each section method gets its data from module_Station, reads its
' group's state from mGroupsState (True when no entry exists), registers it through SetGroup,
' draws the header with Paint_Group, and draws indented rows only when the state is False. The
' vertical cursor dy is passed ByRef and moves down row by row, so sections stack in the order
' they are called. Rows outside g.VisibleClipBounds are not drawn but still take their height, so
' everything below stays in place while scrolling.
Imports System.Drawing


Partial Public Class page_Map
    Inherits ui_Page_Template


    ''' <summary>
    ''' Draws one group of balance nodes. Each row shows the ware on the left and its net amount
    ''' right-aligned in the same cell. Rows that Paint_Filter_Ware reports are collected in
    ''' mTrackedItems.
    ''' </summary>
    Private Sub Paint_Station_Balance(g As Graphics, dx As Integer, ByRef dy As Integer,
                                      balance As Collection, groupId As String, groupName As String)
        ' Both the group id and the group name must be present, because they key the group state
        ' and label the header.
        If balance Is Nothing OrElse balance.Count = 0 OrElse (groupId Is Nothing Or groupName Is Nothing) Then Exit Sub
        Dim rectDraw As New Rectangle
        Dim standardColor As Color = Color.WhiteSmoke
        Dim trackedItem As ui_draw.uiTRACKED_ITEM = Nothing
        ' Sorts the balance by name before drawing, so the rows always appear in name order.
        module_Station.SortBalance(balance, ui_draw.uiSortMethods.Name)
        Dim state As Boolean = True
        ' A group that has not been stored yet starts as True, which hides its rows.
        If mGroupsState.Contains(groupId) Then state = mGroupsState.Item(groupId).state
        SetGroup(groupId, state, False)
        ' Appends the row count in escaped parentheses, so a group called Input with three nodes
        ' gets the label Input \(3\).
        groupName &= " \(" & balance.Count.ToString & "\)"
        Paint_Group(g, dx, dy, groupId, groupName, state)
        If state = False Then
            dx += 14
            ' The row width runs from the indented dx to the right edge of the info panel, less
            ' the scroll bar, so text never sits under the scroll bar.
            Dim dxWidth As Integer = mStationInfoWidth - Me.Scroll.Width - dx
            For Each node As xml_node In balance
                rectDraw = ui_draw.uiGetRectangle(dx, dy, dxWidth, ui_draw.uiSIZE_CELL_HEIGHT)
                ' Off-screen rows skip the drawing work, but dy still advances after the check so
                ' the layout below does not move.
                If Not RectangleF.Intersect(g.VisibleClipBounds, rectDraw).IsEmpty Then
                    Dim wareName As String = Languages.GetText(node("name"))
                    Dim wareChange As Integer = node("amount")
                    Dim wareChangeStr As String
                    Dim wareChangeColor As Color = standardColor
                    ' Positive nets are green with a plus sign, negative nets are orange-red, and
                    ' zero is plain. The format groups digits with spaces, so 1234 becomes 1 234
                    ' after Trim.
                    If wareChange > 0 Then
                        wareChangeColor = Color.LimeGreen
                        wareChangeStr = "+" & Format(wareChange, "### ### ### ###").Trim
                        ' The numeric credit is tested as a Boolean, so any nonzero value shows
                        ' the breakdown. With an amount of 500, a debit of 700 and a credit of
                        ' -200, the text is +500 ( +700 | -200).
                        If node("credit") Then
                            wareChangeStr &= " ( +" & Format(node("debit"), "### ### ### ###").Trim & " | -" & Format(-node("credit"), "### ### ### ###").Trim & ")"
                        End If
                    ElseIf wareChange < 0 Then
                        wareChangeColor = Color.OrangeRed
                        wareChangeStr = "-" & Format(-wareChange, "### ### ### ###").Trim
                        ' For a negative net, the breakdown appears only when a debit offsets it.
                        If node("debit") Then
                            wareChangeStr &= " ( +" & Format(node("debit"), "### ### ### ###").Trim & " | -" & Format(-node("credit"), "### ### ### ###").Trim & ")"
                        End If
                    Else
                        wareChangeStr = "0"
                        ' For a zero net, the breakdown appears when either side moved.
                        If node("debit") Or node("credit") Then
                            wareChangeStr &= " ( +" & Format(node("debit"), "### ### ### ###").Trim & " | -" & Format(-node("credit"), "### ### ### ###").Trim & ")"
                        End If
                    End If
                    ' The measured width plus 2 pixels sets the right-aligned amount cell. The
                    ' name gets whatever width remains.
                    Dim wareChangeWidth As Single = g.MeasureString(wareChangeStr, ui_draw.uiF_NORMAL).Width + 2
                    rectDraw = ui_draw.uiGetRectangle(dxWidth - wareChangeWidth + dx, dy, wareChangeWidth, ui_draw.uiSIZE_CELL_HEIGHT)
                    ui_draw.uiDRAW_Text(wareChangeStr, g, rectDraw, wareChangeColor, mBackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT)
                    rectDraw.X = dx
                    ' Leaves a 14-pixel gap between the name area and the amount.
                    rectDraw.Width = dxWidth - wareChangeWidth - 14
                    trackedItem = Paint_Filter_Ware(g, rectDraw, node, False)
                    If trackedItem IsNot Nothing Then mTrackedItems.Add(trackedItem)
                End If
                dy += ui_draw.uiSIZE_CELL_HEIGHT
            Next
            Paint_Separator(g, dx, dy)
        End If
    End Sub

    ''' <summary>
    ''' Lists the station's trade wares. Each row shows whether the ware is bought, sold or both.
    ''' </summary>
    Private Sub Paint_Station_Tradewares(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        Dim balance As Collection = module_Station.Analyzer_Station_Tradewares(station)
        If balance Is Nothing OrElse balance.Count = 0 Then Exit Sub
        Dim rectDraw As New Rectangle
        Dim state As Boolean = True
        Dim groupId As String = "station_tradewares"
        If mGroupsState.Contains(groupId) Then state = mGroupsState.Item(groupId).state
        Dim groupName As String = "{1001,7104} \(" & balance.Count.ToString & "\)"
        SetGroup(groupId, state, False)
        Paint_Group(g, dx, dy, groupId, groupName, state)
        If state = False Then
            dx += 14
            For Each node As xml_node In balance
                ' The visibility probe is a 100-pixel-wide box inset 2 pixels top and bottom
                ' within the row. Only its vertical position matters for culling.
                rectDraw = ui_draw.uiGetRectangle(dx, dy + 2, 100, ui_draw.uiSIZE_CELL_HEIGHT - 4)
                If Not RectangleF.Intersect(g.VisibleClipBounds, rectDraw).IsEmpty Then
                    Dim wareMethod As String = ""
                    ' Joins the buy and sell label tokens with " / " when both flags are set. The
                    ' joined text is resolved by Languages.GetText only at drawing time.
                    If node("buy") Then wareMethod = "{1001,2954}"
                    If node("sell") Then
                        If wareMethod.Length Then wareMethod &= " / "
                        wareMethod &= "{1001,2955}"
                    End If
                    Paint_String(g, dx, dy, Languages.GetText(node("name")), Color.WhiteSmoke, ui_draw.uiF_NORMAL,
                                 Languages.GetText(wareMethod), Color.WhiteSmoke, ui_draw.uiF_NORMAL)
                Else
                    ' Off-screen rows advance dy themselves by one cell height, keeping the same
                    ' spacing as a drawn row.
                    dy += ui_draw.uiSIZE_CELL_HEIGHT
                End If
            Next
            Paint_Separator(g, dx, dy)
        End If
    End Sub

    ''' <summary>
    ''' Shows each storage's filling and then regroups the wares of all storages into four lists.
    ''' Each list is drawn under its own heading.
    ''' </summary>
    Private Sub Paint_Station_Storages(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        Dim storages As xml_node = module_Station.Analyzer_Station_Storages(station, False)
        If storages Is Nothing OrElse storages.Nodes.Count = 0 Then Exit Sub
        Dim standardColor As Color = Color.WhiteSmoke
        Dim state As Boolean = True
        Dim groupId As String = "station_storages"
        If mGroupsState.Contains(groupId) Then state = mGroupsState.Item(groupId).state
        SetGroup(groupId, state, False)
        Dim groupName As String = "{1001,1400} \(" & storages.Nodes.Count.ToString & "\)"
        Paint_Group(g, dx, dy, groupId, groupName, state)
        If state = False Then
            dx += 14
            Dim waresProduced As New SortedList(Of String, xml_node)
            Dim waresUtilized As New SortedList(Of String, xml_node)
            Dim waresConsumed As New SortedList(Of String, xml_node)
            Dim waresSupplied As New SortedList(Of String, xml_node)
            Dim wareCount As Integer = 0
            For Each storageNode As xml_node In storages.Nodes
                Dim groupStorage As String = Languages.GetText("{1001,1402}") & " (" & Languages.GetText(storageNode("name")) & ")"
                ' The filling text and ratio come from the same node. A filling of 2500 in a
                ' capacity of 10000 reads 2 500 / 10 000 and passes 0.25 to Paint_String.
                Dim groupFilling As String = Format(storageNode("filling"), "### ### ### ##0").Trim & " / " & Format(storageNode("capacity"), "### ### ### ##0").Trim & Languages.GetText(" {1001,110}")
                Dim groupState As Double = storageNode("filling") / storageNode("capacity")
                Paint_String(g, dx, dy, groupStorage, standardColor, ui_draw.uiF_NORMAL, groupFilling, standardColor, ui_draw.uiF_NORMAL, groupState)
                ' The result depends only on the station, so every storage gets the same value.
                Dim noProduction As Boolean = Not module_Station.StationHasProductions(station, True)
                For Each waresNode As xml_node In storageNode.Nodes
                    Dim wareName As String = Languages.GetText(waresNode("name"))
                    wareCount += 1
                    ' wareCount is not reset between storages, so numbering continues across all
                    ' of them.
                    Dim wareKey As String = wareName & " #" & wareCount.ToString
                    ' On a producing station, a ware with production and no consumption or
                    ' additions counts as produced. A ware with production plus either of those
                    ' counts as utilized. A ware without production counts as consumed. On a
                    ' station without productions, only the added value decides between supplied
                    ' and consumed.
                    If Not noProduction Then
                        If waresNode("production") > 0 Then
                            If waresNode("consumption") = 0 And waresNode("added") = 0 Then
                                ' The keys are localized names followed by a running number, so
                                ' two wares with the same display name across storages keep
                                ' distinct keys. The lists come out sorted alphabetically by that
                                ' name.
                                waresProduced.Add(wareKey, waresNode)
                            Else
                                waresUtilized.Add(wareKey, waresNode)
                            End If
                        Else
                            waresConsumed.Add(wareKey, waresNode)
                        End If
                    Else
                        If waresNode("added") = 0 Then
                            waresSupplied.Add(wareKey, waresNode)
                        Else
                            waresConsumed.Add(wareKey, waresNode)
                        End If
                    End If
                Next
            Next
            ' Separates the per-storage lines from the regrouped ware lists.
            Paint_Separator(g, dx, dy)
            ' The four lists are always drawn in this fixed order, and groupName is reused for
            ' each heading.
            For groupIndex As Integer = 1 To 4
                Dim compartment As SortedList(Of String, xml_node) = Nothing
                groupName = ""
                Select Case groupIndex
                    Case 1
                        compartment = waresProduced
                        groupName = Languages.GetText("{1001,46}:")
                    Case 2
                        compartment = waresUtilized
                        groupName = Languages.GetText("{1001,6100}:")
                    Case 3
                        compartment = waresConsumed
                        groupName = Languages.GetText("{1001,41}:")
                    Case 4
                        compartment = waresSupplied
                        groupName = Languages.GetText("{1001,1400}:")
                End Select
                ' A nonzero count converts to True, so empty lists draw neither a heading nor
                ' rows.
                If compartment.Count Then
                    Paint_String(g, dx, dy, groupName, standardColor, ui_draw.uiF_BOLD, Nothing, standardColor, ui_draw.uiF_NORMAL)
                    For Each wareEntry In compartment
                        Dim wareNode As xml_node = wareEntry.Value
                        Dim wareName As String = Languages.GetText(wareNode("name"))
                        Dim wareAmount As String = Format(wareNode("exist"), "### ### ### ##0").Trim
                        Dim wareState As Double = 0
                        ' Without a limit, only the stock is shown and the ratio stays 0. With a
                        ' limit, the stock is shown as exist / limit.
                        If Not wareNode("limit") = 0 Then
                            wareAmount &= " / " & Format(wareNode("limit"), "### ### ### ##0").Trim
                            wareState = wareNode("exist") / wareNode("limit")
                        End If
                        ' Clamps the ratio to 1, so a stock of 150 against a limit of 100 passes 1
                        ' rather than 1.5.
                        If wareState > 1 Then wareState = 1
                        Paint_String(g, dx, dy, wareName, standardColor, ui_draw.uiF_NORMAL, wareAmount, standardColor, ui_draw.uiF_NORMAL, wareState)
                    Next
                End If
            Next
            Paint_Separator(g, dx, dy)
        End If
    End Sub

    ''' <summary>
    ''' Draws the station's offers as one group with a nested sub-group for each child of the offer
    ''' collection. Each sub-group lists its entries with amount, price and discount.
    ''' </summary>
    Private Sub Paint_Station_Offers(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        Dim offersNode As Collection = module_Station.Analyzer_Station_Offers(station)
        If offersNode Is Nothing OrElse offersNode.Count = 0 Then Exit Sub
        Dim rectDraw As New Rectangle
        Dim standardColor As Color = Color.WhiteSmoke
        Dim offersAmount As Integer = 0
        ' The header total adds the buy and sell entry counts. A missing key adds nothing.
        If offersNode.Contains("buy") Then offersAmount += offersNode("buy").Nodes.Count
        If offersNode.Contains("sell") Then offersAmount += offersNode("sell").Nodes.Count
        Dim state As Boolean = True
        Dim groupId As String = "station_offers"
        If mGroupsState.Contains(groupId) Then state = mGroupsState.Item(groupId).state
        SetGroup(groupId, state, False)
        Dim groupName As String = "{1001,1113} \(" & offersAmount.ToString & "\)"
        Paint_Group(g, dx, dy, groupId, groupName, state)
        If state = False Then
            dx += 14
            ' Each child's Name is used both to build the sub-group id and as the key back into
            ' offersNode.
            For Each subnode As xml_node In offersNode
                groupId = "station_offers_" & subnode.Name
                ' The state resets to True for each sub-group before its stored value is read, so
                ' one sub-group's state never leaks into the next.
                state = True
                If mGroupsState.Contains(groupId) Then state = mGroupsState.Item(groupId).state
                rectDraw = ui_draw.uiGetRectangle(dx, dy + 2, 100, ui_draw.uiSIZE_CELL_HEIGHT - 4)
                If Not RectangleF.Intersect(g.VisibleClipBounds, rectDraw).IsEmpty Then
                    Select Case subnode.Name
                        Case "buy"
                            groupName = "{1001,2954} \(" & offersNode(subnode.Name).Nodes.Count.ToString & "\):"
                        Case "sell"
                            groupName = "{1001,2955} \(" & offersNode(subnode.Name).Nodes.Count.ToString & "\):"
                    End Select
                    SetGroup(groupId, state, False)
                    Paint_Group(g, dx, dy, groupId, groupName, state)
                Else
                    ' An off-screen sub-group header still takes one row of height.
                    dy += ui_draw.uiSIZE_CELL_HEIGHT
                End If
                ' Entries are drawn or skipped according to the sub-group's state, whether or not
                ' its header was visible.
                If state = False Then
                    For Each offerEntry As xml_node In offersNode(subnode.Name).Nodes
                        rectDraw = ui_draw.uiGetRectangle(dx + 14, dy + 2, 100, ui_draw.uiSIZE_CELL_HEIGHT - 4)
                        If Not RectangleF.Intersect(g.VisibleClipBounds, rectDraw).IsEmpty Then
                            ' Entries with a zero amount take no space at all. The off-screen
                            ' branch checks the same condition, so dy stays in step.
                            If Not offerEntry("amount") = 0 Then
                                Dim wareAmount As String = Format(offerEntry("amount"), "### ### ### ###").Trim
                                ' The price keeps two decimals, so 1234.5 becomes 1 234.50,
                                ' followed by the currency text.
                                Dim warePrice As String = Format(offerEntry("price"), "### ### ##0.#0").Trim & " " & Languages.GetText("{1001,101}").Trim
                                ' The percent format multiplies by 100, so a discount of 0.15
                                ' shows as +15%. Negative values carry their own minus sign.
                                Dim wareDiscount As Single = offerEntry("discount")
                                Dim wareDiscountStr As String = Format(wareDiscount, "##0%")
                                standardColor = Color.WhiteSmoke
                                ' For sell offers, a positive discount is gold and a negative one
                                ' is green. Buy offers use the opposite colours.
                                If subnode.Name = "sell" Then
                                    If wareDiscount > 0 Then
                                        wareDiscountStr = "+" & wareDiscountStr
                                        standardColor = Color.Gold
                                    ElseIf wareDiscount < 0 Then
                                        standardColor = Color.LimeGreen
                                    End If
                                Else
                                    If wareDiscount > 0 Then
                                        wareDiscountStr = "+" & wareDiscountStr
                                        standardColor = Color.LimeGreen
                                    ElseIf wareDiscount < 0 Then
                                        standardColor = Color.Gold
                                    End If
                                End If
                                ' The row's right side reads amount x price (discount), in the
                                ' colour chosen above.
                                wareAmount &= " x " & warePrice & " (" & wareDiscountStr & ")"
                                Paint_String(g, dx + 14, dy, Languages.GetText(offerEntry("name")), Color.WhiteSmoke, ui_draw.uiF_NORMAL, wareAmount, standardColor, ui_draw.uiF_NORMAL)
                            End If
                        ElseIf Not offerEntry("amount") = 0 Then
                            dy += ui_draw.uiSIZE_CELL_HEIGHT
                        End If
                    Next
                    Paint_Separator(g, dx, dy)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws a 2-pixel SteelBlue line spanning the panel with a 5-pixel margin on each side. It
    ''' advances dy by 2 whether or not the line is visible, then disposes the brush.
    ''' </summary>
    Private Sub Paint_Separator(g As Graphics, dx As Integer, ByRef dy As Integer)
        Dim brushLine As New SolidBrush(Color.SteelBlue)
        Dim rectDraw As Rectangle = ui_draw.uiGetRectangle(5, dy, mStationInfoWidth - 10, 2)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rectDraw).IsEmpty Then
            g.FillRectangle(brushLine, rectDraw)
        End If
        dy += 2
        brushLine.Dispose()
    End Sub

    ''' <summary>
    ''' Shows how full the station's build storage is, then lists its wares by name with their
    ''' amounts.
    ''' </summary>
    Private Sub Paint_Station_Buildstorage(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        Dim buildStorage As xml_node = module_Station.Analyzer_Station_Buildstorage(station, mGalaxyComplex)
        If buildStorage Is Nothing OrElse buildStorage.Nodes.Count = 0 Then Exit Sub
        Dim standardColor As Color = Color.WhiteSmoke
        Dim state As Boolean = True
        Dim groupId As String = "station_buildstorage"
        If mGroupsState.Contains(groupId) Then state = mGroupsState.Item(groupId).state
        SetGroup(groupId, state, False)
        Dim groupName As String = "{20104,80101}"
        Paint_Group(g, dx, dy, groupId, groupName, state)
        If state = False Then
            dx += 14
            Dim buildWares As New SortedList(Of String, xml_node)
            Dim buildWarebalance As Collection = buildStorage.Nodes
            ' Sorts the storage's node collection by name, and that same collection is used for
            ' both the load sum and the rows.
            module_Station.SortBalance(buildWarebalance, ui_draw.uiSortMethods.Name)
            Dim buildLoad As Integer = 0
            ' The load is the volume of each ware times its amount. For example, 10 units of
            ' volume 5 plus 4 units of volume 20 give 130.
            For Each buildNode As xml_node In buildWarebalance
                Dim wareNode As xml_node = module_ware.Wares(buildNode("id"))
                buildLoad += wareNode("volume") * buildNode("amount")
            Next
            ' The heading comes from the storage's transport type, and the fill ratio is the load
            ' divided by the storage capacity.
            Dim containerHead As String = Languages.GetText(ui_draw.ui_WareTransportName(buildStorage("transport")))
            Dim containerText As String = Format(buildLoad, "### ### ### ##0").Trim & " / " & Format(buildStorage("capacity"), "### ### ### ##0").Trim & Languages.GetText(" {1001,110}")
            Dim containerState As Double = buildLoad / buildStorage("capacity")
            Paint_String(g, dx, dy, containerHead, standardColor, ui_draw.uiF_NORMAL, containerText, standardColor, ui_draw.uiF_NORMAL, containerState)
            Paint_Separator(g, dx, dy)
            ' Draws a bold heading with no right-hand text before the ware rows.
            Paint_String(g, dx, dy, Languages.GetText("{1001,46}:"), Color.WhiteSmoke, ui_draw.uiF_BOLD, Nothing, Nothing, Nothing)
            For Each buildWare As xml_node In buildWarebalance
                Dim wareName As String = Languages.GetText(buildWare("name"))
                Dim wareAmount As String = Format(buildWare("amount"), "### ### ### ##0").Trim
                ' Ware rows pass a ratio of 0, so each row shows only the amount.
                Dim wareState As Double = 0
                Paint_String(g, dx, dy, wareName, standardColor, ui_draw.uiF_NORMAL, wareAmount, standardColor, ui_draw.uiF_NORMAL, wareState)
            Next
            Paint_Separator(g, dx, dy)
        End If
    End Sub

End Class
