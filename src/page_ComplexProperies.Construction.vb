Imports System.Drawing.Drawing2D

Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template


#Region "Locale Members"

#End Region

#Region "Locale Events"


#End Region

#Region "Locale Functions"

    ''' <summary>
    ''' Draws one caption and then one row per cargo ware in station's "economylog.cargo", with
    ''' production, trade, construction and total columns. It does nothing when any argument is
    ''' Nothing or the cargo log is missing or empty.
    ''' </summary>
    Private Sub Paint_ConstructionBalance(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, _
                                          ByVal station As xml_node, _
                                          ByVal groupId As String, _
                                          ByVal groupName As String)
        If station Is Nothing Or groupId Is Nothing Or groupName Is Nothing Then Exit Sub
        Dim tWares As xml_node = station("economylog.cargo")
        If tWares Is Nothing OrElse tWares.Nodes.Count = 0 Then Exit Sub
        Dim tBounds As Rectangle
        ' The four value columns share one width of two thirds of a cell minus one pixel. For
        ' example, a cell width of 120 gives CInt(80 - 1) = 79.
        Dim tWidth As Integer = CInt(uiSIZE_CELL_WIDTH * 2 / 3 - 1)
        Dim tHeaderProduction As New uiGROUP_COLUMN(String.Empty, uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, tWidth)
        Dim tHeaderTrade As New uiGROUP_COLUMN(String.Empty, uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, tWidth)
        Dim tHeaderConst As New uiGROUP_COLUMN(String.Empty, uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, tWidth)
        Dim tHeaderTotal As New uiGROUP_COLUMN(String.Empty, uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, tWidth)
        Dim tHeader As uiGROUP_COLUMN() = {tHeaderProduction, tHeaderTrade, tHeaderConst, tHeaderTotal}
        Dim tColumns As String() = Nothing
        ' A group seen for the first time starts expanded here, unlike the money and loadout
        ' groups, which start collapsed.
        Dim tIsCollapsed As Boolean = False
        If mGroups.Contains(groupId) Then tIsCollapsed = mGroups(groupId).Collapsed
        SetGroup(groupId, tIsCollapsed)

        '................................................
        ' draw group caption
        tBounds = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' Striping restarts with each section, so the first ware row always gets mBackColor.
        mNextItemIsOdd = True
        ' Drawing and tracking are skipped when the caption lies outside the visible clip, but dy
        ' is still advanced below, so the positions of later rows stay the same whether or not
        ' earlier ones were painted.
        If Not RectangleF.Intersect(g.VisibleClipBounds, tBounds).IsEmpty Then

            tHeaderProduction.Text = Languages.GetText("{1001,1600}").Trim
            tHeaderTrade.Text = Languages.GetText("{1001,7104}").Trim '"Trade"
            tHeaderConst.Text = Languages.GetText("{1001,7875}").Trim '"Construction"
            tHeaderTotal.Text = Languages.GetText("{1001,2442}").Trim 'Total

            Dim tGroupItems = uiDraw_GroupCaption(True, Languages.GetText(groupName).Trim, tHeader, tIsCollapsed, g, tBounds, uiF_BOLD, mGroupBackColor, mForeColor, False, True, tColumns, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each tItem In tGroupItems
                Select Case tItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' The collapser carries the group object so that a click can toggle the
                        ' same entry that was read from mGroups above.
                        tItem.Tag = mGroups(groupId)
                        mTrackedItems.Add(tItem, Nothing, Nothing, Nothing)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        ' Only header pieces that have a tip are tracked, and they are turned into
                        ' plain text items with no tag, so they show a tooltip and nothing else.
                        If tItem.Tip.Length = 0 Then Continue For
                        tItem.Style = uiSTYLES_TRACKED_ITEM.Text
                        tItem.Tag = Nothing
                        tItem.ToolTip = New ToolTip
                        mTrackedItems.Add(tItem, Nothing, Nothing, Nothing)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        ' The sort button's tag becomes a pair made of its own tag and the sort
                        ' column names, and it is drawn on the page back colour instead of the
                        ' group colour.
                        Dim tSortColumns As Object() = {"balance", "sort_balance"}
                        tItem.Tag = {tItem.Tag, tSortColumns}
                        tItem.BackColor = mBackColor
                        mTrackedItems.Add(tItem, Nothing, Nothing, Nothing)
                End Select
            Next
        End If
        dy += tBounds.Height

        ' A collapsed group contributes only its caption height to dy.
        If tIsCollapsed Then Exit Sub

        '................................................
        ' get cargo wares sorted by name
        Dim tWareList As New SortedList(Of String, xml_node)
        For Each tWare As xml_node In tWares.Nodes
            ' Wares are keyed by their localized name, so the rows come out in alphabetical order
            ' for the current language. A name already in the list gets trailing spaces until it
            ' is free.
            Dim tKey As String = Languages.GetText(Wares(tWare("ware"))("name"))
            Do While tWareList.ContainsKey(tKey)
                tKey &= " "
            Loop
            tWareList.Add(tKey, tWare)
        Next

        ' The values are copied out in key order, so the loop below only needs the nodes.
        Dim tSortedList As New Collection
        For Each tPair As KeyValuePair(Of String, xml_node) In tWareList
            tSortedList.Add(tPair.Value)
        Next

        '................................................
        ' create a group item for each ware
        For Each tNode As xml_node In tSortedList
            ' Rows are indented by one cell height relative to the caption.
            tBounds = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - uiSIZE_CELL_HEIGHT - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, tBounds).IsEmpty Then

                Dim tColBackColor = mBackColor
                If Not mNextItemIsOdd Then tColBackColor = mEvenBackColor

                Dim tWareLink As xml_node = Wares(tNode("ware"))
                Dim tWareName = Languages.GetText(tWareLink("name"))
                ' The ware name is coloured by its transport type, while the value cells keep the
                ' sign colours set by GetColumnsByValue.
                Dim tWareColor = ui_WareTransportColor(tWareLink("transport"))
                ' The column order must match the caption headers set above: production, trade,
                ' construction, then a bold total.
                tHeader = { _
                    GetColumnsByValue(tNode("production"), , tWidth, tColBackColor), _
                    GetColumnsByValue(tNode("trade"), , tWidth, tColBackColor), _
                    GetColumnsByValue(tNode("construction"), , tWidth, tColBackColor), _
                    GetColumnsByValue(tNode("total"), , tWidth, tColBackColor, uiF_BOLD)}

                Dim tGroupItems = uiDraw_GroupItem(True, tWareName, tHeader, g, tBounds, uiF_NORMAL, tColBackColor, tWareColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                For Each tItem In tGroupItems
                    Select Case tItem.Style
                        Case uiSTYLES_TRACKED_ITEM.Text
                            ' Text items are retagged with the ware node looked up by id and given
                            ' the Ware style, which makes the ware name an interactive ware item.
                            ' A tooltip is attached only when a tip exists.
                            tItem.Tag = Wares(tWareLink("id"))
                            tItem.Style = uiSTYLES_TRACKED_ITEM.Ware
                            If tItem.Tip.Length <> 0 Then tItem.ToolTip = New ToolTip
                            mTrackedItems.Add(tItem, Nothing, Nothing, Nothing)
                    End Select
                Next
            End If
            dy += tBounds.Height
            ' The stripe flag toggles even for rows outside the clip, so each row keeps the same
            ' colour while the page scrolls.
            mNextItemIsOdd = Not mNextItemIsOdd
        Next


    End Sub
    ''' <summary>
    ''' draw the current money balance
    ''' </summary>
    Private Sub Paint_ConstructionMoney(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, _
                                        ByVal station As xml_node, _
                                        ByVal groupId As String, _
                                        ByVal groupName As String)
        ' Reads station's "economylog.money" node and exits early when any argument or that node
        ' is missing.
        If station Is Nothing Or groupId Is Nothing Or groupName Is Nothing Then Exit Sub
        Dim tLog As xml_node = station("economylog.money")
        If tLog Is Nothing Then Exit Sub
        Dim tHeader As uiGROUP_COLUMN() = Nothing
        Dim tText As String = Nothing
        Dim tBounds As Rectangle
        ' The money column spans two cells plus three pixels, which leaves room for the larger
        ' figures.
        Dim tWidth As Integer = uiSIZE_CELL_WIDTH * 2 + 3
        Dim tFont As Font = Nothing
        Dim tFontFormat As StringFormat = Nothing
        ' A money group seen for the first time starts collapsed.
        Dim tCollapsed As Boolean = True
        If mGroups.Contains(groupId) Then tCollapsed = mGroups(groupId).Collapsed
        SetGroup(groupId, tCollapsed)

        '................................................
        ' draw group caption
        tBounds = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        mNextItemIsOdd = True
        If Not RectangleF.Intersect(g.VisibleClipBounds, tBounds).IsEmpty Then

            If tCollapsed Then
                ' When collapsed, the caption itself shows the total, with the last two digits
                ' dropped. Fix truncates toward zero, so 12399 shows as +123 and -12399 as -123,
                ' followed by the localized suffix text.
                tHeader = {GetColumnsByValue(Fix(tLog("total") / 100), , tWidth, mGroupBackColor, uiF_BOLD, , "{1001,101}")}

            Else
                ' When expanded, the caption shows only a localized column heading, because the
                ' total appears as the last row instead.
                tHeader = {New uiGROUP_COLUMN(Languages.GetText("{1001,6501}, {1001,101}"), uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, tWidth)}
            End If
            Dim tGroupItems = uiDraw_GroupCaption(True, Languages.GetText(groupName).Trim, tHeader, tCollapsed, g, tBounds, uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            For Each tItem In tGroupItems
                Select Case tItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tItem.Tag = mGroups(groupId)
                        mTrackedItems.Add(tItem, Nothing, Nothing, Nothing)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If tItem.Tip.Length = 0 Then Continue For
                        tItem.Style = uiSTYLES_TRACKED_ITEM.Text
                        tItem.Tag = Nothing
                        tItem.ToolTip = New ToolTip
                        mTrackedItems.Add(tItem, Nothing, Nothing, Nothing)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Dim tSortColumns As Object() = {"balance", "sort_balance"}
                        tItem.Tag = {tItem.Tag, tSortColumns}
                        tItem.BackColor = mBackColor
                        mTrackedItems.Add(tItem, Nothing, Nothing, Nothing)
                End Select
            Next
        End If
        dy += tBounds.Height

        '................................................
        ' draw group item for each income property
        If Not tCollapsed Then
            ' Three fixed rows are drawn in order: trade, transfer and total. Each takes its value
            ' from the same-named attribute of the money log, divided by 100 and truncated like
            ' the caption total.
            For i = 1 To 3
                tBounds = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - uiSIZE_CELL_HEIGHT - 5, uiSIZE_GROUP_HEIGHT)
                If Not RectangleF.Intersect(g.VisibleClipBounds, tBounds).IsEmpty Then
                    Dim tColBackColor = mBackColor
                    If Not mNextItemIsOdd Then tColBackColor = mEvenBackColor
                    Select Case i
                        Case 1
                            tHeader = {GetColumnsByValue(Fix(tLog("trade") / 100), , tWidth, tColBackColor)}
                            tText = Languages.GetText("{1001,7104}") '"Trade"
                            tFont = uiF_NORMAL
                            tFontFormat = uiSF_LEFT
                        Case 2
                            tHeader = {GetColumnsByValue(Fix(tLog("transfer") / 100), , tWidth, tColBackColor)}
                            tText = Languages.GetText("{1001,7875}, {1001,2000}") '"Transfer"
                            tFont = uiF_NORMAL
                            tFontFormat = uiSF_LEFT
                        Case 3
                            ' The total row uses a bold value and a bold, right-aligned label,
                            ' which sets it apart from the two left-aligned rows above it.
                            tHeader = {GetColumnsByValue(Fix(tLog("total") / 100), , tWidth, tColBackColor, uiF_BOLD)}
                            tText = Languages.GetText("{1001,2442}") 'Total
                            tFont = uiF_BOLD
                            tFontFormat = uiSF_RIGHT
                    End Select

                    Dim tGroupItems = uiDraw_GroupItem(True, tText, tHeader, g, tBounds, tFont, tColBackColor, mForeColor, False, False, False, False, Nothing, tFontFormat, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                    For Each tItem In tGroupItems
                        Select Case tItem.Style
                            Case uiSTYLES_TRACKED_ITEM.Text
                                If tItem.Tip.Length = 0 Then Continue For
                                ' Only rows that have a tip are tracked, and each of them gets a
                                ' fresh ToolTip.
                                tItem.ToolTip = New ToolTip
                                mTrackedItems.Add(tItem, Nothing, Nothing, Nothing)
                        End Select
                    Next
                End If
                dy += tBounds.Height
                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If

    End Sub
    ''' <summary>
    ''' Builds one signed number cell. Negative values get a leading minus and dark red text,
    ''' positive values a leading plus and green text, and zero is shown as a gray "0".
    ''' </summary>
    Private Function GetColumnsByValue(ByVal value As Double, _
                                       Optional ByVal formatStyle As String = "### ### ### ### ##0", _
                                       Optional ByVal width As Integer = -1, _
                                       Optional ByVal backColor As Color = Nothing, _
                                       Optional ByVal textFont As Font = Nothing, _
                                       Optional ByVal fontFormat As StringFormat = Nothing, _
                                       Optional ByVal addText As String = Nothing) As uiGROUP_COLUMN
        ' A width of -1 means one standard cell. A backColor left as Nothing equals Color.Empty
        ' and falls back to the page colour.
        If width = -1 Then width = uiSIZE_CELL_WIDTH
        If backColor = Nothing Then backColor = mBackColor
        If textFont Is Nothing Then textFont = uiF_NORMAL
        If fontFormat Is Nothing Then fontFormat = uiSF_RIGHT

        ' The constructor's font, format and back colour are placeholders that are overwritten by
        ' the resolved arguments just below.
        Dim retval As New uiGROUP_COLUMN(String.Empty, uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, width)
        retval.BackColor = backColor
        retval.Font = textFont
        retval.Format = fontFormat

        If value < 0 Then
            ' The absolute value is formatted and the sign is added by hand. The spaces in the
            ' format string are literal group separators, and Trim removes any left before the
            ' first digit. For example, -1235 becomes "-1 235".
            retval.Text = "-" & Format(Math.Abs(value), formatStyle).Trim
            retval.ForeColor = Color.DarkRed
        ElseIf value > 0 Then
            retval.Text = "+" & Format(value, formatStyle).Trim
            retval.ForeColor = Color.Green
        Else
            retval.Text = "0"
            retval.ForeColor = Color.Gray
        End If
        ' Optional localized text is appended after a single space, for example a suffix after the
        ' collapsed money total.
        If addText IsNot Nothing Then retval.Text &= " " & Languages.GetText(addText)

        Return retval
    End Function

    ''' <summary>
    ''' Draws the military readiness of the loadout on connection: an outer caption with an overall
    ''' state icon, then one caption or row per category, and, for expanded categories, one row per
    ''' entry. All rows reuse a single header column.
    ''' </summary>
    Private Sub Paint_Loadout(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal connection As xml_node)
        If connection Is Nothing Then Exit Sub
        ' The ammunition tags come from mComponentStation, not from connection, so that field must
        ' hold the station before this runs.
        Dim tAmmunition = GetStationAmmunitionTags(mComponentStation, Nothing)
        Dim tLoadin = GetBuildmoduleLoadoutInfo(connection, Nothing, tAmmunition)
        If tLoadin Is Nothing Then Exit Sub
        Dim tMilit As xml_node = tLoadin("militaryinfo")
        ' Nothing is drawn when the loadout info has no "militaryinfo" node or that node has no
        ' children.
        If tMilit Is Nothing OrElse tMilit.Nodes.Count = 0 Then Exit Sub
        ' collapse data
        Dim tBounds As Rectangle = Nothing
        Dim tColumns As uiTRACKED_ITEM() = Nothing
        Dim tFirstLevel As uiTRACKED_ITEM = Nothing
        ' This one column object is shared by every caption and row below. Its Text, Font and
        ' BackColor must be reset before each draw, or a row would show the previous row's values.
        Dim tGroupColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
        Dim tHeader As uiGROUP_COLUMN() = {tGroupColumn}
        ' to name group id
        Dim tIsCollapsed As Boolean = True
        Dim tGroupId As String = "module_loadout"
        If mGroups.Contains(tGroupId) Then tIsCollapsed = mGroups(tGroupId).Collapsed
        SetGroup(tGroupId, tIsCollapsed)
        ' draw outer group caption
        tBounds = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, tBounds).IsEmpty Then
            Dim tSignState = uiSTYLES_STATE_ICON.NONE
            ' An optional "sign" attribute selects the caption's state icon and converts to the
            ' icon enum. Without it, no icon is shown.
            If tMilit("sign") IsNot Nothing Then tSignState = tMilit("sign")
            tGroupColumn.Text = Languages.GetText("{1001,1311}")
            tGroupColumn.BackColor = mGroupBackColor
            tColumns = uiDraw_GroupCaption(True, Languages.GetText("{1001,9413}"), tHeader, tIsCollapsed, g, tBounds, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, tSignState, Nothing, Nothing)
            For Each tFirstLevel In tColumns
                Select Case tFirstLevel.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tFirstLevel.Tag = mGroups(tGroupId)
                        mTrackedItems.Add(tFirstLevel, Nothing, Nothing, Nothing)
                    Case uiSTYLES_TRACKED_ITEM.StateImage
                        ' The state icon's tooltip is fed the loadout's top-level "exclamations".
                        ' The item is tracked only if a ToolTip was attached.
                        SetStateTooltipCallback(tFirstLevel, connection, tLoadin("exclamations"))
                        tFirstLevel.Style = uiSTYLES_TRACKED_ITEM.StateImage
                        If tFirstLevel.ToolTip Is Nothing Then Continue For
                        tFirstLevel.ToolTip.Active = True
                        mTrackedItems.Add(tFirstLevel, Nothing, Nothing, Nothing)
                End Select
            Next
        End If
        dy += tBounds.Height
        ' Striping is reset after the outer caption, although the category loop below sets the
        ' flag again before drawing its rows.
        mNextItemIsOdd = True
        If tIsCollapsed Then Exit Sub
        For Each tNode As xml_node In tMilit.Nodes
            ' the statistics are part of the left column, so skip them here
            If tNode.Name = "statistics" Then Continue For
            tIsCollapsed = True
            ' Each category gets its own group id built from its node name, so categories collapse
            ' independently and keep that state across repaints.
            tGroupId = "module_military_" & tNode.Name
            If mGroups.Contains(tGroupId) Then tIsCollapsed = mGroups(tGroupId).Collapsed
            SetGroup(tGroupId, tIsCollapsed)
            ' draw second outer group caption
            tBounds = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_GROUP_HEIGHT, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, tBounds).IsEmpty Then
                Dim tText = CStr(tNode("name"))
                ' An optional mode is appended in parentheses after the category name.
                If tNode("mode") IsNot Nothing Then tText &= " (" & tNode("mode") & ")"
                ' The value column shows properly over amount, for example "3 / 4".
                tGroupColumn.Text = tNode("properly").ToString & " / " & tNode("amount").ToString
                tGroupColumn.Font = uiF_BOLD
                tGroupColumn.BackColor = mGroupBackColor
                Dim tSignState = uiSTYLES_STATE_ICON.NONE
                If tNode("sign") IsNot Nothing Then tSignState = tNode("sign")
                ' A category with no child entries is drawn as a flat row without a collapser or
                ' state icon. Only categories that have entries get a collapsible caption with
                ' their sign icon.
                If tNode.Nodes.Count = 0 Then
                    tColumns = uiDraw_GroupItem(True, tText, tHeader, g, tBounds, uiF_BOLD, mGroupBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                Else
                    tColumns = uiDraw_GroupCaption(True, tText, tHeader, tIsCollapsed, g, tBounds, uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, False, False, tSignState, Nothing, Nothing)
                End If
                ' test for group open
                For Each tFirstLevel In tColumns
                    Select Case tFirstLevel.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            tFirstLevel.Tag = mGroups(tGroupId)
                            mTrackedItems.Add(tFirstLevel, Nothing, Nothing, Nothing)
                        Case uiSTYLES_TRACKED_ITEM.StateImage
                            ' Each state icon receives the "exclamations" of its own node, so its
                            ' tooltip describes that category rather than the whole loadout.
                            SetStateTooltipCallback(tFirstLevel, connection, tNode("exclamations"))
                            tFirstLevel.Style = uiSTYLES_TRACKED_ITEM.StateImage
                            tFirstLevel.ToolTip.Active = True
                            mTrackedItems.Add(tFirstLevel, Nothing, Nothing, Nothing)
                    End Select
                Next
            End If
            dy += tBounds.Height
            ' Setting the flag to False means the first entry of every category uses
            ' mEvenBackColor, and the colours alternate from there.
            mNextItemIsOdd = False
            ' Entries are drawn only for expanded categories that have children. A leaf category
            ' stays collapsed by default but has nothing to expand.
            If Not tIsCollapsed And tNode.Nodes.Count > 0 Then
                For Each tSubNode As xml_node In tNode.Nodes
                    ' draw inner group item
                    tBounds = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT * 2, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_GROUP_HEIGHT * 2, uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, tBounds).IsEmpty Then
                        Dim tBackColor = mBackColor
                        If Not mNextItemIsOdd Then tBackColor = mEvenBackColor
                        Dim tText = CStr(tSubNode("name"))
                        ' Entries use the normal font and the row's stripe colour in the shared
                        ' column, unlike the bold group colour used on category captions.
                        tGroupColumn.Text = tSubNode("properly").ToString & " / " & tSubNode("amount").ToString
                        tGroupColumn.Font = uiF_NORMAL
                        tGroupColumn.BackColor = tBackColor
                        Dim tSignState = uiSTYLES_STATE_ICON.NONE
                        If tSubNode("sign") IsNot Nothing Then tSignState = tSubNode("sign")
                        ' Entries pass their own sign to the row as a state icon, whereas category
                        ' rows without children pass NONE.
                        tColumns = uiDraw_GroupItem(True, tText, tHeader, g, tBounds, uiF_NORMAL, tBackColor, mForeColor, False, False, False, False, Nothing, Nothing, tSignState, Nothing, Nothing, True)
                        For Each tFirstLevel In tColumns
                            Select Case tFirstLevel.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                                    tFirstLevel.Tag = mGroups(tGroupId)
                                    mTrackedItems.Add(tFirstLevel, Nothing, Nothing, Nothing)
                                Case uiSTYLES_TRACKED_ITEM.StateImage
                                    ' An entry's state icon tooltip is built from that entry's own
                                    ' "exclamations".
                                    SetStateTooltipCallback(tFirstLevel, connection, tSubNode("exclamations"))
                                    tFirstLevel.Style = uiSTYLES_TRACKED_ITEM.StateImage
                                    tFirstLevel.ToolTip.Active = True
                                    mTrackedItems.Add(tFirstLevel, Nothing, Nothing, Nothing)
                            End Select
                        Next
                    End If
                    dy += tBounds.Height
                    ' Each entry toggles the stripe flag, so for example the first, second and
                    ' third entries of a category get the even, odd and even colours.
                    mNextItemIsOdd = Not mNextItemIsOdd
                Next
            End If
        Next


    End Sub

#End Region

End Class
