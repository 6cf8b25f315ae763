Imports System.Drawing.Drawing2D

Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

#Region "Module Military"

    ''' <summary>
    ''' Draws the collapsible weapons and shields group for one module connection at (dx, dy)
    ''' and advances dy, which is passed ByRef, past everything laid out, so the caller can
    ''' place the next group below it. Each slot gets a header row, then up to two rows: turrets
    ''' first, then shields. Each row has a count column, a drop list and increase/decrease
    ''' buttons, and all of them are added to mTrackedItems for later hit-testing.
    ''' </summary>
    Private Sub Paint_Module_Military(g As Graphics, dx As Integer, ByRef dy As Integer, connection As xml_node)
        If connection Is Nothing Then Exit Sub

        ' Any missing link in the chain connection, macro, military component returns before
        ' drawing, leaving dy unchanged, so the group vanishes rather than showing an empty
        ' caption. A component with no child nodes is treated the same way.
        Dim macro As xml_node = main.GetMacro(connection("macro"))
        If macro Is Nothing Then Exit Sub

        Dim RefComp As xml_node = main.GetComponentMilitary(macro("component.ref"))
        If RefComp Is Nothing Then Exit Sub
        If RefComp.Nodes.Count = 0 Then Exit Sub

        Dim root As xml_node = RefComp.Clone(True, True)
        If root Is Nothing Then Exit Sub

        Dim r As Rectangle = New Rectangle()

        Dim item As uiTRACKED_ITEM = Nothing
        ' One column object is shared by every slot row. Its Text is overwritten before each
        ' row is drawn, so it only holds the value of the row being painted.
        Dim column As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns_value As uiGROUP_COLUMN() = New uiGROUP_COLUMN() {column}

        Dim buttons_value As String() = New String() {"button_increase", "button_decrease"}

        Dim collapsed As Boolean = True
        Dim key As String = "module_military"

        ' Keeps the user's collapsed state across repaints. A group seen for the first time
        ' starts collapsed.
        If mGroups.Contains(key) Then
            collapsed = mGroups(key).Collapsed
        End If

        ' Runs before the caption is drawn, and the caption below tags its collapser with
        ' mGroups(key).
        Me.SetGroup(key, collapsed, True)

        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5.0F, uiSIZE_GROUP_HEIGHT)
        ' Only rows that intersect the visible clip are drawn and tracked, so off-screen rows
        ' produce no clickable items.
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            Dim arr As uiTRACKED_ITEM() = uiDraw_GroupCaption(True, Languages.GetText("{1001,7901}"), Nothing, collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each item In arr
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        item.Tag = mGroups(key)
                        mTrackedItems.Add(item)
                End Select
            Next
        End If

        ' dy advances whether or not the caption was visible, which keeps every later row at
        ' the same y when the view is scrolled.
        dy += r.Height

        Me.mNextItemIsOdd = True

        If Not collapsed Then
            Dim sl As SortedList(Of String, xml_node) = New SortedList(Of String, xml_node)
            Dim c_count As Collection = New Collection()
            ' SortingMilitary fills sl with slot nodes in key order and fills c_count with one
            ' entry per slot type, each holding an "index" counter. The cloned component is
            ' the source it works from.
            Me.SortingMilitary(connection, root, sl, c_count)
            For Each kv As KeyValuePair(Of String, xml_node) In sl
                Dim tNode As xml_node = kv.Value

                ' The statistics entry is a summary, not a slot, so it gets no rows.
                If tNode.Name = "statistics" Then
                    Continue For
                End If

                r = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5.0F - uiSIZE_GROUP_HEIGHT, uiSIZE_GROUP_HEIGHT)
                c_count(tNode("type"))("index") += 1
                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                    ' Numbers slots per type. The first "index" bump for a type gives 1, the
                    ' next gives 2, and so on. The caption replaces %s with prefix plus index,
                    ' so prefix "M" and index 3 gives "M3".
                    Dim caption As String = Replace(Languages.GetText("{1001,8398}"), "%s", tNode("prefix") & c_count(tNode("type"))("index").ToString())
                    Call uiDraw_GroupItem(True, caption, Nothing, g, r, uiF_BOLD, mEvenBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                End If
                dy += r.Height

                Dim limitKey As String = Nothing, fillKey As String = Nothing
                Dim limitMax As String = Nothing, limitMaxName As String = Nothing, limitMaxSelection As String = Nothing
                ' Pass 1 builds the turret row and pass 2 the shield row. Continue For skips a
                ' kind whose max is absent or zero, so a shield-only slot draws a single row.
                For i As Integer = 1 To 2
                    Select Case i
                        Case 1
                            If tNode("turrets_max") Is Nothing OrElse tNode("turrets_max") = 0 Then Continue For
                            limitKey = "turret." & tNode("type")
                            fillKey = "turrets_amount"
                            Dim TFill As Integer = 0
                            ' A missing amount counts as 0. For example, no amount and a max
                            ' of 4 shows "0 / 4", while 3 of 4 shows "3 / 4".
                            If tNode("turrets_amount") IsNot Nothing Then TFill = CInt(tNode("turrets_amount"))
                            limitMax = "turrets_max"
                            column.Text = TFill.ToString() + " / " & tNode("turrets_max")
                            Dim comp As xml_node = main.GetMacro(tNode("turrets_macro"))
                            limitMaxSelection = tNode("turrets_macro")
                            ' Starts from the generic text and uses the macro's identification
                            ' name only when the macro resolves.
                            limitMaxName = Languages.GetText("{1001,7906}")
                            If comp IsNot Nothing Then
                                limitMaxName = Languages.GetText(comp("properties.identification.name"))
                            End If

                        Case 2
                            If tNode("shields_max") Is Nothing OrElse tNode("shields_max") = 0 Then Continue For
                            limitKey = "shield." & tNode("type")
                            fillKey = "shields_amount"
                            Dim TFill As Integer = 0
                            If tNode("shields_amount") IsNot Nothing Then TFill = CInt(tNode("shields_amount"))
                            limitMax = "shields_max"
                            column.Text = TFill.ToString() + " / " & tNode("shields_max")
                            Dim shield As xml_node = main.GetMacro(tNode("shields_macro"))
                            limitMaxSelection = tNode("shields_macro")
                            limitMaxName = Languages.GetText("{1001,7906}")
                            If shield IsNot Nothing Then
                                limitMaxName = Languages.GetText(shield("properties.identification.name"))
                            End If
                    End Select

                    r = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT * 2, dy, g.VisibleClipBounds.Width - dx - 5.0F - uiSIZE_GROUP_HEIGHT * 2, uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                        ' The Text part of the drawn row is replaced by a drop list in the
                        ' same rectangle. Columns are tracked only when they carry a tip.
                        ' Buttons are tracked with the data needed to change the slot.
                        For Each item In uiDraw_GroupItem(True, limitKey, columns_value, g, r, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, buttons_value, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            Select Case item.Style
                                Case uiSTYLES_TRACKED_ITEM.Text
                                    Dim l As uiTRACKED_ITEM = uiDRAW_DropList(limitMaxName, g, item.DrawRect, mForeColor, mBackColor, False, True, Nothing)
                                    If l.Tip.Length <> 0 Then l.ToolTip = New ToolTip()
                                    ' Packs the drop list's context in a fixed order: shown
                                    ' name, connection, slot node, limit key.
                                    l.Tag = {limitMaxName, connection, tNode, limitKey}
                                    mTrackedItems.Add(l)

                                Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                    If item.Tip.Length <> 0 Then
                                        item.ToolTip = New ToolTip()
                                        mTrackedItems.Add(item)
                                    End If

                                Case uiSTYLES_TRACKED_ITEM.SVGButton
                                    ' Packs the button payload in a fixed order: limit key,
                                    ' fill key, slot node, connection, max key, current macro.
                                    Dim valueAdd As Object() = {limitKey, fillKey, tNode, connection, limitMax, limitMaxSelection}
                                    ' Tips and a new ToolTip are only assigned while
                                    ' mHoldButton is False. Otherwise the item keeps the tip
                                    ' it was drawn with.
                                    If Not mHoldButton Then
                                        If item.Tag = "button_decrease" Then item.Tip = Languages.GetText("{1001,6702}").Trim()
                                        If item.Tag = "button_increase" Then item.Tip = Languages.GetText("{1001,3106}").Trim()
                                        item.ToolTip = New ToolTip()
                                    End If
                                    ' Wraps the original button name with the payload. Index 0
                                    ' still says which button it is, and index 1 holds
                                    ' valueAdd.
                                    item.Tag = {item.Tag, valueAdd}
                                    item.BackColor = mBackColor
                                    mTrackedItems.Add(item)

                            End Select
                        Next
                    End If

                    ' Advances for every drawn pass, visible or not, and flips the odd/even
                    ' flag so the row shading alternates.
                    dy += r.Height
                    Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
                Next
            Next
        End If


    End Sub

    ''' <summary>
    ''' Draws the station's defence group list from its loadout statistics at (dx, dy) and
    ''' advances dy ByRef. Each statistics entry gets one row with a caption, a drop list and an
    ''' apply button. The drop lists of all rows line up at a common x.
    ''' </summary>
    Private Sub Paint_Station_Military(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        If station Is Nothing Then Exit Sub

        ' Nothing is drawn and dy is unchanged when the loadout info, its statistics node or
        ' any statistics entry is missing.
        Dim l As xml_node = module_Station.GetStationLoadoutInfo(station)
        If l Is Nothing OrElse l("statistics") Is Nothing Then Exit Sub
        Dim s As xml_node = l("statistics")
        If s.Nodes.Count = 0 Then Exit Sub

        Dim r As Rectangle = New Rectangle()

        Dim item As uiTRACKED_ITEM = Nothing
        Dim column As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns_value As uiGROUP_COLUMN() = New uiGROUP_COLUMN() {column}

        Dim buttons_value As String() = New String() {"button_apply"}

        Dim collapsed As Boolean = True
        Dim key As String = "station_military"

        If mGroups.Contains(key) Then
            collapsed = mGroups(key).Collapsed
        End If

        Me.SetGroup(key, collapsed, True)

        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5.0F, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            ' Unlike the module group, this caption is keyed "station_military", so the two
            ' groups collapse independently.
            Dim arr As uiTRACKED_ITEM() = uiDraw_GroupCaption(True, Languages.GetText("{1004,56}: {1001,7901}"), Nothing, collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each item In arr
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        item.Tag = mGroups(key)
                        mTrackedItems.Add(item)
                End Select
            Next
        End If

        dy += r.Height

        Me.mNextItemIsOdd = True

        If Not collapsed Then
            ' Measures every "name (amount / max):" caption before drawing and keeps the
            ' widest plus one cell height. For example, widths 120 and 150 with a cell height
            ' of 20 give maxWidth 170, so every drop list starts 170 pixels into its row.
            Dim maxWidth As Integer = 0
            For Each node As xml_node In s.Nodes
                Dim name As String = " (" + node("amount").ToString + " / " + node("max").ToString + "):"
                Dim cWidth As SizeF = g.MeasureString(node("name") & name, uiF_NORMAL)
                Dim cWidthI As Integer = CInt(cWidth.Width + uiSIZE_CELL_HEIGHT)
                If cWidthI > maxWidth Then maxWidth = cWidthI
            Next

            For Each node As xml_node In s.Nodes
                r = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5.0F - uiSIZE_GROUP_HEIGHT, uiSIZE_GROUP_HEIGHT)
                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                    Dim backC As Color = mBackColor
                    ' Row shading comes from mNextItemIsOdd. It was reset to True above, so
                    ' the first row uses mBackColor and the second uses mEvenBackColor.
                    If Not Me.mNextItemIsOdd Then backC = mEvenBackColor

                    Dim name As String = " (" + node("amount").ToString + " / " + node("max").ToString + "):"
                    Dim caption As String = node("name") & name
                    Dim selection As String = Languages.GetText("{1001,7906}")
                    Dim macroName As String = Nothing

                    Dim defaultMacro As xml_node = Nothing
                    Dim nodeKey As String = CStr(node("id"))
                    ' A stored default for this id replaces the generic selection text and
                    ' supplies the macro the apply button will carry.
                    If Me.mDefaultMilitarySettings IsNot Nothing AndAlso mDefaultMilitarySettings.Contains(nodeKey) Then
                        defaultMacro = mDefaultMilitarySettings(nodeKey)
                        selection = Languages.GetText(defaultMacro("name"))
                        macroName = CStr(defaultMacro("macro"))
                    End If

                    For Each item In uiDraw_GroupItem(True, caption, Nothing, g, r, uiF_NORMAL, backC, mForeColor, False, False, False, False, buttons_value, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        Select Case item.Style
                            Case uiSTYLES_TRACKED_ITEM.Text
                                ' Shifts the drop list right by maxWidth and narrows it by the
                                ' same amount, leaving the caption visible to its left.
                                Dim drawRect As Rectangle = uiGetRectangle(item.DrawRect.X + maxWidth, item.DrawRect.Y, item.DrawRect.Width - maxWidth, item.DrawRect.Height)
                                Dim dropItem As uiTRACKED_ITEM = uiDRAW_DropList(selection, g, drawRect, mForeColor, backC, False, True, Nothing)
                                If dropItem.Tip.Length <> 0 Then dropItem.ToolTip = New ToolTip()
                                dropItem.Tag = {selection, station, station, nodeKey}
                                mTrackedItems.Add(dropItem)

                            Case uiSTYLES_TRACKED_ITEM.SVGButton
                                ' The apply payload is id, station, chosen macro (Nothing when
                                ' no default exists for the id), and id again.
                                Dim valueAdd As Object() = {nodeKey, station, macroName, nodeKey}
                                item.Tag = {item.Tag, valueAdd}
                                item.BackColor = backC
                                item.Tip = Languages.GetText("{1004,56}").Trim()
                                item.ToolTip = New ToolTip()
                                mTrackedItems.Add(item)

                        End Select
                    Next
                End If

                ' Advances by the fixed row height for every entry, including off-screen ones,
                ' so scrolling does not shift later rows.
                dy += uiSIZE_GROUP_HEIGHT
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If
    End Sub

#End Region


End Class
