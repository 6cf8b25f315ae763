' Paints three collapsible sections of a station page onto a Graphics surface: a cargo balance
' table sorted by ware name, a money balance, and a tree of module loadout lines. Each paint
' routine takes dy by reference and adds the height of every row it lays out, visible or not, so a
' caller can stack sections one after another. Rows outside VisibleClipBounds are not drawn but
' still take up height. Collapse state is kept in mGroups through SetGroup, keyed by group id, and
' the interactive parts returned by the uiDraw_ helpers are tagged and appended to mTrackedItems.
' The shared flag mNextItemIsOdd alternates row backgrounds between mBackColor and mEvenBackColor,
' and GetColumnsByValue builds the signed, coloured number cells used by both balance tables.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Text.RegularExpressions
Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template


#Region "Events"


#End Region 'Events

#Region "Paint"

    ''' <summary>
    ''' Draw the ware balance of the station
    ''' </summary>
    Private Sub Paint_ConstructionBalance(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node, groupId As String, groupName As String)

        ' If any argument is missing, nothing is drawn and dy is left unchanged.
        If station Is Nothing Or groupId Is Nothing Or groupName Is Nothing Then Return

        ' Without a cargo log, or with one that has no child nodes, the whole section is skipped,
        ' caption included, and dy does not move.
        Dim _balanceNode As xml_node = station("economylog.cargo")
        If _balanceNode Is Nothing Then Return
        If _balanceNode.Nodes.Count = 0 Then Return

        Dim _rect As Rectangle
        ' The / operator yields a Double that is rounded back to Integer; for example, a cell
        ' width of 100 gives 100*2/3-1 = 65.67, which is stored as 66.
        Dim _columnWidth As Integer = uiSIZE_CELL_WIDTH * 2 / 3 - 1
        Dim _column1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, _columnWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim _column2 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, _columnWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim _column3 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, _columnWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim _column4 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, _columnWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        ' The four header cells start empty and get their translated captions only when the
        ' caption row is actually visible.
        Dim _columns() As uiGROUP_COLUMN = {_column1, _column2, _column3, _column4}

        Dim _groupTypes() As String = Nothing
        Dim _groupCollapsed As Boolean = False
        ' A group seen for the first time starts expanded here, unlike the money and loadout
        ' groups, and SetGroup records the state so it persists.
        If mGroups.Contains(groupId) Then _groupCollapsed = mGroups(groupId).Collapsed
        SetGroup(groupId, _groupCollapsed, True)

        ' The caption runs from dx to 5 pixels short of the visible width and is one group height
        ' tall.
        _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' Reset the stripe parity so the first ware row always uses mBackColor.
        mNextItemIsOdd = True
        ' The caption is drawn, and its tracked items registered, only when it intersects the
        ' clip; the height is added either way.
        If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
            _column1.Text = Languages.GetText("{1001,1600}").Trim
            _column2.Text = Languages.GetText("{1001,7104}").Trim
            _column3.Text = Languages.GetText("{1001,7875}").Trim
            _column4.Text = Languages.GetText("{1001,2442}").Trim

            Dim _items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText(groupName).Trim, _columns, _groupCollapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, _groupTypes, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each _item In _items
                Select Case _item.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser 'Checkbox to collapse/expand the group
                        ' Tagging the collapser with the stored group ties a click on it to this
                        ' section's collapse state.
                        _item.Tag = mGroups(groupId)
                        mTrackedItems.Add(_item)

                    Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' GroupColumn.Text: Show tooltip of column descriptions
                        If _item.Tip.Length = 0 Then Continue For
                        ' Column headers with a tip are turned into plain text items with a fresh
                        ' ToolTip; headers without a tip are not tracked.
                        _item.Style = uiSTYLES_TRACKED_ITEM.Text
                        _item.Tag = Nothing
                        _item.ToolTip = New ToolTip
                        mTrackedItems.Add(_item)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton 'PDA
                        ' The button keeps its original tag, paired with the two strings "balance"
                        ' and "sort_balance".
                        _item.Tag = {_item.Tag, New Object() {"balance", "sort_balance"}}
                        _item.BackColor = mBackColor
                        mTrackedItems.Add(_item)

                End Select
            Next
        End If
        ' The caption height is added even when off-screen, so later sections keep the same
        ' position while scrolling.
        dy += _rect.Height

        ' A collapsed group shows only its caption.
        If _groupCollapsed Then Return

        '  Sort wares list by name
        Dim _itemsSorted As New SortedList(Of String, xml_node)
        For Each _itemNode As xml_node In _balanceNode.Nodes
            ' Keys must be unique, so a translated name already in the list gets trailing spaces
            ' until it is free. The list orders rows by translated name
            ' using the default string comparer, so the order follows the current culture.
            Dim _key As String = Languages.GetText(Wares(_itemNode("ware"))("name"))
            ' For example, if two wares both translate to "Energy", the second is stored as
            ' "Energy " and therefore sorts directly after the first.
            Do While _itemsSorted.ContainsKey(_key)
                _key &= " "
            Loop
            _itemsSorted.Add(_key, _itemNode)
        Next

        ' The values are copied in key order into a Collection so the drawing loop below walks the
        ' wares alphabetically.
        Dim _nodes As New Collection
        For Each _entry As KeyValuePair(Of String, xml_node) In _itemsSorted
            _nodes.Add(_entry.Value)
        Next

        '  Add the ware nodes
        For Each _itemNode As xml_node In _nodes
            ' Ware rows are indented by one cell height relative to the caption and use the
            ' caption's height.
            _rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - uiSIZE_CELL_HEIGHT - 5, uiSIZE_GROUP_HEIGHT)
            '  Any visible?
            If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                Dim _backColor As Color = mBackColor
                ' Rows alternate between mBackColor and mEvenBackColor according to the shared
                ' parity flag.
                If Not mNextItemIsOdd Then _backColor = mEvenBackColor

                Dim _ware As xml_node = Wares(_itemNode("ware"))
                Dim _wareName As String = Languages.GetText(_ware("name"))
                ' The ware name is drawn in the colour that ui_WareTransportColor returns for the
                ' ware's transport type.
                Dim _wareTransportColor As Color = ui_WareTransportColor(_ware("transport"))

                ' Each figure goes through GetColumnsByValue, so it gets an explicit sign and a
                ' red, green or gray colour; only the total column is bold.
                Dim _columnData1 As uiGROUP_COLUMN = GetColumnsByValue(_itemNode("production"), , _columnWidth, _backColor)
                Dim _columnData2 As uiGROUP_COLUMN = GetColumnsByValue(_itemNode("trade"), , _columnWidth, _backColor)
                Dim _columnData3 As uiGROUP_COLUMN = GetColumnsByValue(_itemNode("construction"), , _columnWidth, _backColor)
                Dim _columnData4 As uiGROUP_COLUMN = GetColumnsByValue(_itemNode("total"), , _columnWidth, _backColor, uiF_BOLD)
                _columns = {_columnData1, _columnData2, _columnData3, _columnData4}

                Dim _items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, _wareName, _columns, g, _rect, uiF_NORMAL, _backColor, _wareTransportColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                For Each _item In _items
                    Select Case _item.Style
                        Case uiSTYLES_TRACKED_ITEM.Text
                            ' The name cell is retagged with the ware node and restyled as a Ware
                            ' item, and it gets a ToolTip only when its Tip is non-empty.
                            _item.Tag = Wares(_ware("id")) '                        Show also ware tooltip
                            _item.Style = uiSTYLES_TRACKED_ITEM.Ware
                            If _item.Tip.Length Then _item.ToolTip = New ToolTip
                            mTrackedItems.Add(_item)
                    End Select
                Next

            End If
            ' Height and parity advance for every row, drawn or not, so stripe colours stay
            ' attached to the same wares when the view scrolls.
            dy += _rect.Height
            mNextItemIsOdd = Not mNextItemIsOdd
        Next
    End Sub

    ''' <summary>
    ''' Draw the money balance of the station
    ''' </summary>
    Private Sub Paint_ConstructionMoney(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node, groupId As String, groupName As String)
        ' As with the cargo table, any missing argument leaves the section undrawn and dy
        ' unchanged.
        If station Is Nothing Or groupId Is Nothing Or groupName Is Nothing Then Return

        ' Unlike the cargo log, this node needs no children; the values are read by name below.
        Dim _balanceNode As xml_node = station("economylog.money")
        If _balanceNode Is Nothing Then Return

        ' The money table has a single value column, two cells plus 3 pixels wide.
        Dim _columnWidth As Integer = uiSIZE_CELL_WIDTH * 2 + 3
        Dim _columns() As uiGROUP_COLUMN = Nothing
        Dim _groupTypes() As String = Nothing
        Dim _text As String = Nothing
        Dim _font As Font = Nothing
        Dim _format As StringFormat = Nothing

        ' The money group starts collapsed the first time it is seen.
        Dim _groupCollapsed As Boolean = True
        If mGroups.Contains(groupId) Then _groupCollapsed = mGroups(groupId).Collapsed
        SetGroup(groupId, _groupCollapsed, True)

        Dim _rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        mNextItemIsOdd = True

        If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
            If _groupCollapsed Then
                '  Draw the total amount
                _columns = {GetColumnsByValue(Fix(_balanceNode("total") / 100), , _columnWidth, mGroupBackColor, uiF_BOLD, , "{1001,101}")}

            Else '                                                              Only the rough descriptions
                ' When expanded, the caption column holds a descriptive heading, and the figures
                ' move to the rows below.
                _columns = {New uiGROUP_COLUMN(Languages.GetText("{1001,6501}, {1001,101}"),
                                                uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, _columnWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)}
            End If

            Dim _items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText(groupName).Trim, _columns, _groupCollapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, _groupTypes, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            For Each _item In _items
                Select Case _item.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser 'Checkbox to collapse/expand the group
                        _item.Tag = mGroups(groupId)
                        mTrackedItems.Add(_item)

                    Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' GroupColumn.Text: Show tooltip of column descriptions
                        If _item.Tip.Length = 0 Then Continue For
                        _item.Style = uiSTYLES_TRACKED_ITEM.Text
                        _item.Tag = Nothing
                        _item.ToolTip = New ToolTip
                        mTrackedItems.Add(_item)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton 'PDA
                        _item.Tag = {_item.Tag, New Object() {"balance", "sort_balance"}}
                        _item.BackColor = mBackColor
                        mTrackedItems.Add(_item)

                End Select
            Next
        End If
        dy += _rect.Height

        If Not _groupCollapsed Then
            ' Three fixed rows follow: trade, transfer and total. The total row uses a bold label
            ' aligned to the right.
            For _index As Integer = 1 To 3
                _rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - uiSIZE_CELL_HEIGHT - 5, uiSIZE_GROUP_HEIGHT)
                '  Any visible?
                If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                    Dim _backColor As Color = mBackColor
                    If Not mNextItemIsOdd Then _backColor = mEvenBackColor

                    Select Case _index
                        Case 1
                            ' Like the collapsed caption, each amount is divided by 100 and
                            ' truncated toward zero.
                            _columns = {GetColumnsByValue(Fix(_balanceNode("trade") / 100), , _columnWidth, _backColor)}
                            _text = Languages.GetText("{1001,7104}")
                            _font = uiF_NORMAL
                            _format = uiSF_LEFT

                        Case 2
                            _columns = {GetColumnsByValue(Fix(_balanceNode("transfer") / 100), , _columnWidth, _backColor)}
                            _text = Languages.GetText("{1001,7875}, {1001,2000}")
                            _font = uiF_NORMAL
                            _format = uiSF_LEFT

                        Case 3
                            _columns = {GetColumnsByValue(Fix(_balanceNode("total") / 100), , _columnWidth, _backColor, uiF_BOLD)}
                            _text = Languages.GetText("{1001,2442}")
                            _font = uiF_BOLD
                            _format = uiSF_RIGHT

                    End Select

                    ' The label text, font and alignment chosen in the Select are passed in with
                    ' the single value column.
                    Dim _items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, _text, _columns, g, _rect, _font, _backColor, mForeColor, False, False, False, False, Nothing, _format, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each _item In _items
                        Select Case _item.Style
                            Case uiSTYLES_TRACKED_ITEM.Text
                                ' Only text items with a tip are registered; these rows set no
                                ' tag.
                                If _item.Tip.Length > 0 Then
                                    _item.ToolTip = New ToolTip
                                    mTrackedItems.Add(_item)
                                End If

                        End Select
                    Next
                End If
                ' As in the cargo table, height and parity advance even for rows that are not
                ' drawn.
                dy += _rect.Height
                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If
    End Sub

    ''' <summary>
    ''' Get the columns with the new value
    ''' </summary>
    Private Function GetColumnsByValue(value As Double, Optional formatStyle As String = "### ### ### ### ##0", Optional width As Integer = -1, Optional backColor As Color = Nothing, Optional font As Font = Nothing, Optional fontFormat As StringFormat = Nothing, Optional addText As String = Nothing) As uiGROUP_COLUMN
        ' A width of -1 and an unset colour (Nothing, which equals Color.Empty) fall back to the
        ' normal cell width and mBackColor.
        If width = -1 Then width = uiSIZE_CELL_WIDTH
        If backColor = Color.Empty Then backColor = mBackColor
        If font Is Nothing Then font = uiF_NORMAL
        If fontFormat Is Nothing Then fontFormat = uiSF_RIGHT

        ' The constructor's colour, font and format are overwritten on the next lines by the
        ' resolved arguments.
        Dim _column As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        _column.BackColor = backColor
        _column.Font = font
        _column.Format = fontFormat

        ' The sign is written by hand and the absolute value is formatted, because the pattern has
        ' no sign. For example, -1234567 gives "-1 234 567" in dark red after Trim removes the
        ' padding.
        If value < 0 Then
            _column.Text = "-" + Format(Math.Abs(value), formatStyle).Trim
            _column.ForeColor = Color.DarkRed
        ElseIf value > 0 Then
            ' The pattern has no decimal places, so fractions are rounded: 0.3 is still greater
            ' than zero and shows as "+0" in green.
            _column.Text = "+" + Format(value, formatStyle).Trim
            _column.ForeColor = Color.Green
        Else
            _column.Text = "0"
            _column.ForeColor = Color.Gray
        End If

        ' Optional suffix text is translated and appended after one space, for example the unit
        ' shown after the collapsed money total.
        If addText IsNot Nothing Then
            _column.Text += " " + Languages.GetText(addText)
        End If

        Return _column
    End Function

    ''' <summary>
    ''' Draw module loadout
    ''' </summary>
    Private Sub Paint_Loadout(g As Graphics, dx As Integer, ByRef dy As Integer, connection As xml_node)
        ' Without a connection node, nothing is drawn and dy is unchanged.
        If connection Is Nothing Then Return

        '                                                                       Ammunition categories
        Dim _tagName As String = GetStationAmmunitionTags(mComponentStation, Nothing)
        Dim _loadoutInfo As xml_node = GetBuildmoduleLoadoutInfo(connection, Nothing, _tagName)
        If _loadoutInfo Is Nothing Then Return

        Dim _militaryInfo As xml_node = _loadoutInfo("militaryinfo")
        ' The section is skipped entirely when there is no military info or it has no children.
        If _militaryInfo Is Nothing OrElse _militaryInfo.Nodes.Count = 0 Then Return

        Dim _rect As Rectangle
        Dim _items() As uiTRACKED_ITEM = Nothing
        Dim _item As uiTRACKED_ITEM = Nothing
        ' This single column object is reused for every row, so each row must set its Text, Font
        ' and BackColor before drawing.
        Dim _column1 As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim _columns() As uiGROUP_COLUMN = {_column1}
        Dim _groupCollapsed As Boolean, _groupId As String

        '  Draw title
        _groupCollapsed = True
        _groupId = "module_loadout"
        If mGroups.Contains(_groupId) Then _groupCollapsed = mGroups(_groupId).Collapsed
        SetGroup(_groupId, _groupCollapsed, True)

        _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
            Dim _stateIcon As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            ' The optional "sign" value chooses the state icon shown in the caption; otherwise no
            ' icon is drawn.
            If _militaryInfo("sign") IsNot Nothing Then _stateIcon = _militaryInfo("sign")
            _column1.Text = Languages.GetText("{1001,1311}")
            _column1.BackColor = mGroupBackColor

            _items = uiDraw_GroupCaption(True, Languages.GetText("{1001,9413}"), _columns, _groupCollapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, _stateIcon, Nothing, Nothing)
            For Each _item In _items
                Select Case _item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser '                 Checkbox to collapse/expand the group
                        _item.Tag = mGroups(_groupId)
                        mTrackedItems.Add(_item)

                    Case uiSTYLES_TRACKED_ITEM.StateImage
                        ' The state image gets a tooltip callback built from the loadout's
                        ' exclamations, and it is tracked only if that produced a ToolTip.
                        SetStateTooltipCallback(_item, connection, _loadoutInfo("exclamations"))
                        _item.Style = uiSTYLES_TRACKED_ITEM.StateImage
                        If _item.ToolTip IsNot Nothing Then
                            _item.ToolTip.Active = True
                            mTrackedItems.Add(_item)
                        End If
                End Select
            Next
        End If
        dy += _rect.Height

        ' Stripe parity is reset before the loadout lines are laid out.
        mNextItemIsOdd = True
        If Not _groupCollapsed Then
            For Each _lineNode As xml_node In _militaryInfo.Nodes
                ' The "statistics" child is not a loadout line and is never drawn.
                If _lineNode.Name = "statistics" Then Continue For

                _groupCollapsed = True
                ' Each line gets its own group id derived from its node name, so every line
                ' remembers its own collapsed state.
                _groupId = "module_military_" + _lineNode.Name
                If mGroups.Contains(_groupId) Then _groupCollapsed = mGroups(_groupId).Collapsed
                SetGroup(_groupId, _groupCollapsed, True)

                ' Lines are indented by one group height under the loadout caption.
                _rect = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_GROUP_HEIGHT, uiSIZE_GROUP_HEIGHT)
                If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                    Dim _groupTitle As String = _lineNode("name")
                    ' An optional mode is appended in parentheses after the line name.
                    If _lineNode("mode") IsNot Nothing Then _groupTitle &= " (" & _lineNode("mode") & ")"
                    ' The value cell shows the two counts separated by a slash, for example "3 /
                    ' 4".
                    _column1.Text = _lineNode("properly").ToString + " / " + _lineNode("amount").ToString
                    _column1.Font = uiF_BOLD
                    _column1.BackColor = mGroupBackColor
                    Dim _stateIcon As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
                    If _lineNode("sign") IsNot Nothing Then _stateIcon = _lineNode("sign")

                    ' A line without children is drawn as a plain bold row with no collapser and
                    ' no state icon; a line with children is drawn as a collapsible caption that
                    ' shows its sign icon.
                    If _lineNode.Nodes.Count = 0 Then
                        _items = uiDraw_GroupItem(True, _groupTitle, _columns, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                    Else
                        _items = uiDraw_GroupCaption(True, _groupTitle, _columns, _groupCollapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, False, False, _stateIcon, Nothing, Nothing)
                    End If

                    For Each _item In _items
                        Select Case _item.Style
                            Case uiSTYLES_TRACKED_ITEM.GroupCollapser '         Checkbox to collapse/expand the group
                                _item.Tag = mGroups(_groupId)
                                mTrackedItems.Add(_item)

                            Case uiSTYLES_TRACKED_ITEM.StateImage
                                ' The state image tooltip uses this line's own exclamations, not
                                ' those of the whole loadout.
                                SetStateTooltipCallback(_item, connection, _lineNode("exclamations"))
                                _item.Style = uiSTYLES_TRACKED_ITEM.StateImage
                                _item.ToolTip.Active = True
                                mTrackedItems.Add(_item)
                        End Select
                    Next
                End If
                dy += _rect.Height

                ' Parity is forced to False here, so the first entry under each line uses
                ' mEvenBackColor.
                mNextItemIsOdd = False
                If Not _groupCollapsed And _lineNode.Nodes.Count > 0 Then
                    For Each _itemNode As xml_node In _lineNode.Nodes
                        ' Entries sit two group heights in, one level deeper than their line.
                        _rect = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT * 2, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_GROUP_HEIGHT * 2, uiSIZE_GROUP_HEIGHT)
                        If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                            Dim _backColor As Color = mBackColor
                            If Not mNextItemIsOdd Then _backColor = mEvenBackColor

                            Dim _groupTitle As String = _itemNode("name")

                            ' Each entry rewrites the shared column with its own counts, a normal
                            ' font and the stripe colour.
                            _column1.Text = _itemNode("properly").ToString + " / " + _itemNode("amount").ToString
                            _column1.Font = uiF_NORMAL
                            _column1.BackColor = _backColor

                            Dim _stateIcon As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
                            ' An entry's optional sign sets the state icon drawn in its row.
                            If _itemNode("sign") IsNot Nothing Then _stateIcon = _itemNode("sign")

                            _items = uiDraw_GroupItem(True, _groupTitle, _columns, g, _rect, uiF_NORMAL, _backColor, mForeColor, False, False, False, False, Nothing, Nothing, _stateIcon, Nothing, Nothing, True)

                            For Each _item In _items
                                Select Case _item.Style
                                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser '         Checkbox to collapse/expand the group
                                        ' A collapser returned here is tied to the enclosing
                                        ' line's group id.
                                        _item.Tag = mGroups(_groupId)
                                        mTrackedItems.Add(_item)

                                    Case uiSTYLES_TRACKED_ITEM.StateImage
                                        ' Entry tooltips use the entry's own exclamations node.
                                        SetStateTooltipCallback(_item, connection, _itemNode("exclamations"))
                                        _item.Style = uiSTYLES_TRACKED_ITEM.StateImage
                                        _item.ToolTip.Active = True
                                        mTrackedItems.Add(_item)
                                End Select
                            Next
                        End If
                        ' Each entry advances dy and flips parity whether or not it was drawn,
                        ' keeping the layout stable when scrolling.
                        dy += _rect.Height
                        mNextItemIsOdd = Not mNextItemIsOdd
                    Next
                End If
            Next
        End If
    End Sub

#End Region 'Paint

End Class
