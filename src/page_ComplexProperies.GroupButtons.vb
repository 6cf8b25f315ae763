Imports System.Math

Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

#Region "Variables"
    '-------------------------------------------------------------
    ' MODULE VARIABLES
    '-------------------------------------------------------------
#Region "List sorting settings"
#End Region
#End Region

#Region "Events"
    ''' <summary>
    ''' Refreshes the ship summary and the filter box from mItem, then repaints.
    ''' </summary>
    Public Sub Update()
        If mItem Is Nothing Then Exit Sub

        If mItem.Item("class").Contains("ship_") Then
            mShipInfo = GetShipInfo(mItem, mUniverse, mForeColor, True, Nothing, False)
        End If

        ' Events are switched off while FilterUpdater writes the name into the filter box, because
        ' Filtering returns early when mEventEnabled is False; otherwise setting Filter.Text could
        ' write the displayed text back into the item's name.
        mEventEnabled = False

        FilterUpdater()

        mEventEnabled = True
        Painting()
    End Sub

#End Region

#Region "Painting"
    Private Sub Paint_Ship_Storage(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        ' Expects mShipInfo to have been built by Update; the group is skipped when there is no
        ' storage node or its volume is 0.
        Dim info As xml_node = mShipInfo.Item("storage")
        If info Is Nothing Then Exit Sub
        If info.Item("volume") = 0 Then Exit Sub

        Dim trackedItem As uiTRACKED_ITEM = Nothing
        Dim rect As Rectangle = Nothing

        Dim numerColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = {numerColumn}

        Dim numerCargoColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columnsCargo() As uiGROUP_COLUMN = {numerCargoColumn}

        Dim drawContent As Boolean = True
        Const groupId As String = "ship_storage"
        ' The group's expanded state is read from mGroups on each paint and registered again
        ' through SetGroup. Content is drawn only when that stored Collapsed value is False.
        If mGroups.Contains(groupId) Then drawContent = mGroups(groupId).Collapsed
        SetGroup(groupId, drawContent, True)


        rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' The caption is drawn, and its collapse toggle registered for clicks, only when it
        ' overlaps the visible area, but dy still advances so the rows below keep their positions.
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,1400}"), Nothing, drawContent, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For j As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(j)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = mGroups(groupId)
                        mTrackedItems.Add(trackedItem)
                End Select
            Next
        End If
        dy += rect.Height
        ' Restarts the odd/even row shading so the first row under the caption always gets
        ' mBackColor.
        mNextItemIsOdd = True
        If Not drawContent Then
            ' Shows filled/volume with digits grouped by spaces and then trimmed; for example, a
            ' filled value of 12345 and a volume of 20000 give "12 345/20 000" plus the localized
            ' suffix.
            Dim itemText As String = Format(Val(info.Item("filled")), "### ### ### ### ##0").Trim & "/" & Format(info.Item("volume"), "### ### ### ### ##0").Trim & Languages.GetText(" {1001,110}")
            Dim itemName As String = info.Item("name")
            numerColumn.Text = itemText
            Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, itemName, ui_WareTransportColor(info.Item("cargo")), uiF_BOLD, columns)
            ' Each child node of the storage info is one stored ware, drawn one indent deeper than
            ' the total, with its amount in the right-hand column.
            If info.Nodes.Count > 0 Then
                For Each itemStorage As xml_node In info.Nodes
                    numerCargoColumn.Text = Format(itemStorage.Item("amount"), "### ### ### ### ##0").Trim
                    Paint_Group_Item(g, dx + (uiSIZE_CELL_HEIGHT * 2), dy, itemStorage.Item("name"), ui_WareTransportColor(info.Item("cargo")), uiF_NORMAL, columnsCargo)
                Next
            End If
        End If


    End Sub

    ''' <summary>
    ''' Uses the same collapsible-group pattern as Paint_Ship_Storage and writes six rows, one per
    ''' direction key of the "firepower" node. Each value goes through Val, so a missing or
    ''' non-numeric value shows as 0.
    ''' </summary>
    Private Sub Paint_Ship_Firepower(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        Dim info As xml_node = mShipInfo.Item("firepower")
        If info Is Nothing Then Exit Sub
        Dim trackedItem As uiTRACKED_ITEM = Nothing
        Dim rect As Rectangle = Nothing

        Dim numerColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = {numerColumn}


        Dim drawContent As Boolean = True
        Const groupId As String = "ship_firepower"
        If mGroups.Contains(groupId) Then drawContent = mGroups(groupId).Collapsed
        SetGroup(groupId, drawContent, True)

        rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,9092}"), Nothing, drawContent, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For j As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(j)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = mGroups(groupId)
                        mTrackedItems.Add(trackedItem)
                End Select
            Next
        End If
        dy += rect.Height
        mNextItemIsOdd = True
        If Not drawContent Then
            ' All six rows share one unit suffix and one column object; the column text is
            ' overwritten before each row is painted.
            Dim t As String = Languages.GetText(" {1001,119}")
            numerColumn.Text = Format(Val(info.Item("front")), "### ### ### ##0").Trim & t
            Paint_Group_Item(g, dx + (uiSIZE_CELL_HEIGHT * 2), dy, Languages.GetText("{20220,101}"), mForeColor, uiF_NORMAL, columns)
            numerColumn.Text = Format(Val(info.Item("back")), "### ### ### ##0").Trim & t
            Paint_Group_Item(g, dx + (uiSIZE_CELL_HEIGHT * 2), dy, Languages.GetText("{20220,201}"), mForeColor, uiF_NORMAL, columns)
            numerColumn.Text = Format(Val(info.Item("right")), "### ### ### ##0").Trim & t
            Paint_Group_Item(g, dx + (uiSIZE_CELL_HEIGHT * 2), dy, Languages.GetText("{20220,401}"), mForeColor, uiF_NORMAL, columns)
            numerColumn.Text = Format(Val(info.Item("left")), "### ### ### ##0").Trim & t
            Paint_Group_Item(g, dx + (uiSIZE_CELL_HEIGHT * 2), dy, Languages.GetText("{20220,301}"), mForeColor, uiF_NORMAL, columns)
            numerColumn.Text = Format(Val(info.Item("up")), "### ### ### ##0").Trim & t
            Paint_Group_Item(g, dx + (uiSIZE_CELL_HEIGHT * 2), dy, Languages.GetText("{20220,501}"), mForeColor, uiF_NORMAL, columns)
            numerColumn.Text = Format(Val(info.Item("down")), "### ### ### ##0").Trim & t
            Paint_Group_Item(g, dx + (uiSIZE_CELL_HEIGHT * 2), dy, Languages.GetText("{20220,601}"), mForeColor, uiF_NORMAL, columns)
        End If
    End Sub

    ''' <summary>
    ''' Draws one row at dy, shaded according to mNextItemIsOdd, then advances dy and flips the
    ''' shading. It returns the tracked items that uiDraw_GroupItem produced, or Nothing when the
    ''' row lies outside the visible area. A Nothing itemName returns at once without moving dy.
    ''' </summary>
    Private Function Paint_Group_Item(g As Graphics, dx As Integer, ByRef dy As Integer, itemName As String, foreColor As Color, font As Font, columns() As uiGROUP_COLUMN, Optional signState As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE, Optional shipParams As Object = Nothing, Optional addToolTips As Boolean = True) As uiTRACKED_ITEM()
        If itemName Is Nothing Then Return Nothing

        Dim trackedItems() As uiTRACKED_ITEM = Nothing
        Dim trackedItem As uiTRACKED_ITEM = Nothing

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

            Dim backColor As Color = mBackColor
            If mNextItemIsOdd = False Then backColor = mEvenBackColor

            ' The column cells take the row's background colour, so shared column objects must be
            ' recoloured on every call.
            If Not columns Is Nothing Then
                For Each c As uiGROUP_COLUMN In columns
                    c.BackColor = backColor
                Next
            End If

            trackedItems = uiDraw_GroupItem(True, itemName, columns, g, rect, font, backColor, foreColor, False, False, False, False, Nothing, Nothing, signState, shipParams, Nothing, True)
            For Each trackedItem In trackedItems
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        ' Only text or column cells that carry tooltip text are registered for
                        ' hover. They become plain Text items with no Tag, so a click on them
                        ' leads to no group action.
                        If trackedItem.Tip.Length Then
                            trackedItem.Style = uiSTYLES_TRACKED_ITEM.Text
                            trackedItem.Tag = Nothing
                            trackedItem.ToolTip = New ToolTip
                            mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next
        End If
        ' Rows outside the visible area still toggle the shading and advance dy, so the
        ' alternating colours stay stable while scrolling.
        mNextItemIsOdd = (mNextItemIsOdd = False)
        dy += rect.Height

        Return trackedItems
    End Function
#End Region

    ''' <summary>
    ''' Called when the filter box text changes. Only stations and complexes take the typed text as
    ''' their name. A complex also gets its nameindex recomputed. NameChanged is raised and the page
    ''' repainted for every class, provided events are enabled.
    ''' </summary>
    Protected Overrides Sub Filtering(ByVal mask As String)
        If (mEventEnabled = False Or mItem Is Nothing) Then Return
        If mItem.Item("class") = "station" Then
            mItem.Item("name") = mask
        End If

        If mItem.Item("class") = "complex" Then
            mItem.Item("name") = mask
            mItem.Item("nameindex") = ComplexGetNameIndex(mItem)
        End If
        RaiseEvent NameChanged(Item)
        Painting()
    End Sub

    Private Sub FilterUpdater()
        If Filter Is Nothing Then Exit Sub
        ' Control access is marshalled onto the thread that owns the filter box, which then runs
        ' this same method again.
        If Filter.InvokeRequired Then
            Filter.Invoke(New UpdateDelegate(AddressOf FilterUpdater))
        Else
            Dim text As String = Languages.GetText(mItem.Item("name"))
            ' Ships show the localized name from GetShipNameParams, with " (code)" appended when
            ' the item has a code attribute.
            If mItem.Item("class").Contains("ship_") Then
                Dim values As Object = GetShipNameParams(mItem, True)
                text = Languages.GetText(values(0))

                If Not mItem.Item("code") Is Nothing Then
                    text &= " (" & mItem.Item("code") & ")"
                End If
            End If
            Filter.Text = text
            ' Only stations and complexes can be renamed, so the filter box is disabled for every
            ' other class.
            If mItem.Item("class") = "complex" Or mItem.Item("class") = "station" Then
                Filter.Enabled = True
            Else
                Filter.Enabled = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Dispatches group button clicks. The length of obj decides where the target sits: for 2
    ''' elements it is obj(0), with obj(1) as sub-command; for 4 elements it is obj(1); for 6
    ''' elements it is obj(2). An xml_node target means slot or loadout editing, and a String target
    ''' means sort or note commands.
    ''' </summary>
    Public Overrides Sub GroupButtonClicked(buttonId As String, obj() As Object)
        Dim gg As Object = Nothing, t As Object = Nothing
        If obj Is Nothing Then Exit Sub
        Select Case obj.Length
            Case 2
                gg = obj(0)
                t = obj(1)
                If gg Is Nothing And t Is Nothing Then Exit Sub
            Case 4
                gg = obj(1)
            Case 6
                gg = obj(2)
        End Select
        If TypeOf gg Is xml_node Then
            Select Case buttonId
                Case "button_increase"
                    ' For a 6-element array, obj(1) and obj(4) are attribute keys on the target
                    ' for the current and maximum counts, obj(0) is a dotted path whose first part
                    ' is the slot tag, obj(3) is the component node and obj(5) is the macro to
                    ' mount. Nothing changes when the count is already at the maximum or when
                    ' there is no macro.
                    Dim currentValue As Integer = gg.Item(obj(1))
                    Dim place As String = obj(0).Split(".")(0)
                    Dim macro As String = CType(obj(5), String)
                    If currentValue = gg.Item(obj(4)) OrElse macro Is Nothing Then Exit Sub
                    Dim req As Integer = currentValue + 1
                    Dim node As xml_node = CType(obj(3), xml_node)
                    Dim connected As xml_node = CType(node.Item("connections"), xml_node)
                    Dim counter As Integer = 0
                    ' Slots whose tags contain the place are counted in node order, and each of
                    ' the first currentValue+1 of them gets a connection entry if it lacks one.
                    ' For example, a count of 2 makes the first three matching slots connected,
                    ' while existing entries keep their macro.
                    For Each slot As xml_node In gg.Nodes
                        If CType(slot.Item("tags"), String()).Contains(place) Then
                            counter += 1
                            Dim connection As String = CType(slot.Item("connection"), String)
                            If counter <= req Then
                                If connected IsNot Nothing Then
                                    If Not connected.Nodes.Contains(connection) Then
                                        Dim k As String = place
                                        ' Shield entries are stored under the node name
                                        ' "shieldgenerator", and other places are stored under the
                                        ' place name itself.
                                        If place = "shield" Then
                                            k = "shieldgenerator"
                                        End If
                                        Dim newItemNode As New xml_node(k)
                                        newItemNode.Item("macro") = macro
                                        newItemNode.Item("connection") = slot.Item("connection")
                                        connected.Nodes.Add(newItemNode, newItemNode.Item("connection"))
                                    End If
                                End If

                            End If
                        End If

                    Next
                    ' Cached analysis on the component node, and the station's analyzer loadout,
                    ' are dropped so that they are rebuilt from the changed connections.
                    node.RemoveSubNodes("analyzer")
                    If mComponentStation IsNot Nothing Then
                        If mComponentStation.Item("analyzer.loadout") IsNot Nothing Then
                            mComponentStation.Item("analyzer").RemoveSubNodes("loadout")
                        End If
                        RaiseEvent MilitaryChanged(mComponentStation)
                    End If
                    Painting()

                Case "button_decrease"
                    Dim currentValue As Integer = gg.Item(obj(1))

                    Dim place As String = obj(0).Split(".")(0)
                    ' Decreasing stops at zero. Matching slots from position currentValue onward,
                    ' counted the same way as when increasing, lose their connection entry. For
                    ' example, going from 3 to 2 removes the third matching slot and any later
                    ' ones.
                    If currentValue = 0 Then Exit Sub
                    Dim req As Integer = currentValue - 1
                    Dim node As xml_node = CType(obj(3), xml_node)
                    Dim connected As xml_node = CType(node.Item("connections"), xml_node)

                    Dim counter As Integer = 0
                    For Each slot As xml_node In gg.Nodes
                        If CType(slot.Item("tags"), String()).Contains(place) Then
                            counter += 1
                            Dim connection As String = CType(slot.Item("connection"), String)
                            If counter > req Then
                                If connected IsNot Nothing Then
                                    If connected.Nodes.Contains(connection) Then
                                        connected.Nodes.Remove(connection)
                                    End If
                                End If

                            End If
                        End If
                    Next
                    ' An emptied connections node is removed entirely rather than left as an empty
                    ' child.
                    If connected IsNot Nothing AndAlso connected.Nodes.Count = 0 Then node.RemoveSubNodes("connections")
                    node.RemoveSubNodes("analyzer")
                    If mComponentStation IsNot Nothing Then
                        If mComponentStation.Item("analyzer.loadout") IsNot Nothing Then
                            mComponentStation.Item("analyzer").RemoveSubNodes("loadout")
                        End If
                        RaiseEvent MilitaryChanged(mComponentStation)
                    End If
                    Painting()
                Case "button_apply"
                    ' For "button_apply", obj(1) is the target node and obj(3) is passed to
                    ' SetStationLoadoutItem. A non-Nothing obj(2) applies the default stored under
                    ' obj(0), if one exists, while a Nothing obj(2) applies with no default node.
                    ' MilitaryChanged is raised in both cases.
                    If obj(2) IsNot Nothing Then
                        If Not mDefaultMilitarySettings Is Nothing AndAlso mDefaultMilitarySettings.Contains(obj(0)) Then
                            Dim nodeTag As xml_node = CType(mDefaultMilitarySettings(obj(0)), xml_node)
                            SetStationLoadoutItem(CType(obj(1), xml_node), nodeTag, obj(3))
                        End If
                    Else
                        SetStationLoadoutItem(CType(obj(1), xml_node), Nothing, obj(3))
                    End If

                    RaiseEvent MilitaryChanged(CType(obj(1), xml_node))

                    Painting()
            End Select
        ElseIf TypeOf gg Is String Then
            Select Case gg
                Case "balance"
                    Select Case t
                        Case "sort_amount"
                            ' The products and cargo sorts toggle between Amount and Name. The
                            ' balance sort cycles Amount → Balance → Name → Amount. Any other
                            ' current value is left as it is, but the page still repaints.
                            Select Case mSortProducts
                                Case uiSortMethods.Amount
                                    mSortProducts = uiSortMethods.Name
                                Case uiSortMethods.Name
                                    mSortProducts = uiSortMethods.Amount
                            End Select
                            Painting()
                        Case "sort_balance"
                            Select Case mSortBalance
                                Case uiSortMethods.Amount
                                    mSortBalance = uiSortMethods.Balance
                                Case uiSortMethods.Balance
                                    mSortBalance = uiSortMethods.Name
                                Case uiSortMethods.Name
                                    mSortBalance = uiSortMethods.Amount
                            End Select
                            Painting()
                        Case "sort_cargo"
                            Select Case mSortCargo
                                Case uiSortMethods.Amount
                                    mSortCargo = uiSortMethods.Name
                                Case uiSortMethods.Name
                                    mSortCargo = uiSortMethods.Amount
                            End Select
                            Painting()
                    End Select

                Case "note"
                    If TypeOf t Is xml_node Then
                        Dim noteItem As xml_node = CType(t, xml_node)
                        ' The note editor opens with the item's current note. On OK, a Nothing
                        ' result removes the note attribute and any other text replaces it.
                        ' ItemChanged is raised only after OK.
                        If Form_NoteEdit.Item(noteItem.Item("note")) = DialogResult.OK Then
                            If Form_NoteEdit.Note Is Nothing Then
                                If noteItem.Attributes.Contains("note") Then
                                    noteItem.Attributes.Remove("note")
                                End If
                            Else
                                noteItem.Item("note") = Form_NoteEdit.Note
                            End If
                            RaiseEvent_ItemChanged(t)
                        End If
                    End If

            End Select
        End If

    End Sub
    ''' <summary>
    ''' Sums the price of every ware in the balance whose id is enabled in mEnabledWares. An id not
    ''' seen before is added as enabled and counted, so later calls reuse that state. For example, a
    ''' ware priced 100 that is enabled and one priced 50 that is disabled give a total of 100.
    ''' </summary>
    Private Function GetBalanceTotalPrice(balance As Collection) As Long
        Dim result As Long = 0
        For Each ware As xml_node In balance
            Dim es As Boolean = True
            Dim key As String = ware.Item("id")
            If mEnabledWares.Contains(key) = False Then
                Dim s As New xml_node("ware_state")
                s.Item("enabled") = es
                mEnabledWares.Add(s, key)
            Else
                es = mEnabledWares(key).Item("enabled")
            End If
            If es Then
                result += ware.Item("price")
            End If
        Next
        Return result
    End Function
End Class
