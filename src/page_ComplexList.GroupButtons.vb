Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Imports X4Builder.ui_draw

Partial Public Class page_ComplexList
    Inherits ui_Page_Template

#Region "Draw"

    ''' <summary>
    ''' Draws one ship-build row for the connection node held in group.Tag and registers its
    ''' interactive parts in mTrackedItems. dy is passed ByRef and always grows by one row height,
    ''' even when the row lies outside the visible area. That keeps the positions of later rows
    ''' stable and keeps their odd/even striping stable.
    ''' </summary>
    Private Sub Paint_Ship_Build(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP, complex As xml_node)
        Dim connection As xml_node = group.Tag
        Dim backColor As Color

        ' The status column is one and a half cell widths plus 4 pixels. For example, a cell width
        ' of 40 gives 60 + 3 + 1 = 64. The Double product is rounded when it is stored in the
        ' Integer.
        Dim WIDTH_STATUS As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1

        ' The status column starts with empty text. It is only filled and passed to the row when a
        ' builder station is found below; otherwise itemColumns stays Nothing and the row has no
        ' status column.
        Dim groupStatus As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mBackColor, mForeColor, WIDTH_STATUS, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

        ' The row runs from dx to 5 pixels short of the right edge of the visible clip, with the
        ' fixed group height.
        Dim R As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' Only rows that overlap the visible clip are drawn and tracked. Rows that are skipped
        ' still advance dy and flip the parity at the end of the method.
        If Not RectangleF.Intersect(g.VisibleClipBounds, R).IsEmpty Then
            backColor = mBackColor
            ' The background is chosen from the parity before it is toggled below. Odd rows keep
            ' mBackColor and even rows use mEvenBackColor.
            If Not mNextItemIsOdd Then backColor = mEvenBackColor

            ' The late-bound array returned here is read by position: element 1 is the text key
            ' for the caption, element 2 is the sign colour and element 4 is the media used in the
            ' tooltip.
            Dim module_code As Object = GetShipNameParams(connection, True)
            Dim caption As String = Languages.GetText(module_code(1))

            Dim signColor As Color = module_code(2)

            Dim media As String = module_code(4)

            ' The tooltip tag is a three-slot array: the media, the sign colour, and an empty
            ' third slot.
            Dim tooltiptext As Object = New Object() {media, signColor, Nothing}

            Dim builder As xml_node = Nothing
            Dim builderOwner As String = Nothing

            Dim builderNameColor As Color = mForeColor
            Dim itemColumns() As uiGROUP_COLUMN = Nothing

            ' connection("builder") is used as a key into the complex's analyzer target
            ' collection. Only an entry whose class is "station" becomes the builder, so other
            ' matches leave the row without a status column.
            If connection("builder") IsNot Nothing Then 'builder

                Dim stations As Collection = complex("universe.analyzer.targets").Nodes
                If stations.Contains(connection("builder")) Then
                    Dim station As xml_node = stations.Item(connection("builder"))
                    If station("class") = "station" Then

                        ' The station name gets its code appended in parentheses when the node has
                        ' one. For example, the name "Alpha" with the code "AB-1" gives "Alpha
                        ' (AB-1)".
                        builderOwner = GetStationName(station, True, True, True)

                        If station("code") IsNot Nothing Then builderOwner &= " (" & station("code") & ")"
                        ' The owner's faction colour goes both to the status column and to
                        ' builderNameColor, which is carried in the map-target tag. Without an
                        ' owner, both keep mForeColor.
                        If station("owner") IsNot Nothing Then
                            groupStatus.ForeColor = uiGetFactionColor(station("owner"), True)
                            builderNameColor = groupStatus.ForeColor
                        End If

                        groupStatus.Text = builderOwner
                        groupStatus.BackColor = backColor
                        itemColumns = {groupStatus}
                        builder = station

                    End If
                End If
            End If

            ' The drawing call returns the row's tracked items. Each one is kept in mTrackedItems
            ' only in the cases handled below; the rest are dropped after painting.
            Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupItem(True, caption, itemColumns, g, R, uiF_NORMAL, backColor, signColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, tooltiptext, Nothing, True)

            For Each tracked As uiTRACKED_ITEM In trackedItems
                Select Case tracked.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' When a builder was found, the status column becomes a MapTarget carrying
                        ' the owner text, its colour and the station node. It is always
                        ' registered, and it gets a ToolTip only when its Tip text is not empty.
                        If builder IsNot Nothing Then
                            tracked.Style = uiSTYLES_TRACKED_ITEM.MapTarget
                            tracked.Tag = New Object() {builderOwner, builderNameColor, builder}

                            If tracked.Tip.Length Then tracked.ToolTip = New ToolTip
                            mTrackedItems.Add(tracked)
                        Else
                            ' Without a builder, the column is kept only when it has tip text. It
                            ' is then turned into a plain Text item with its Tag cleared.
                            If tracked.Tip.Length Then
                                tracked.Tag = Nothing
                                tracked.Style = uiSTYLES_TRACKED_ITEM.Text
                                tracked.ToolTip = New ToolTip
                                mTrackedItems.Add(tracked)
                            End If
                        End If

                    ' Plain text parts are registered only when they carry tip text. A non-zero
                    ' Tip.Length converts to True.
                    Case uiSTYLES_TRACKED_ITEM.Text

                        If tracked.Tip.Length Then
                            tracked.ToolTip = New ToolTip
                            mTrackedItems.Add(tracked)
                        End If
                End Select
            Next
        End If

        ' This step runs whether or not the row was drawn, so scrolling positions stay the same
        ' for every row.
        dy += R.Height

        mNextItemIsOdd = Not mNextItemIsOdd

    End Sub

#End Region

    ''' <summary>
    ''' Expands the complex group and the station group, rebuilds the list without a filter, marks
    ''' the station as selected, repaints, and then scrolls so the station row sits in the middle of
    ''' the view. The complex key comes from "parent" when that value is a String, otherwise from
    ''' "complex".
    ''' </summary>
    Public Sub OpenStationGroup(station As xml_node)
        Dim complexKey As String = Nothing
        If TypeOf station("parent") Is String Then
            complexKey = station("parent")
        Else
            complexKey = station("complex")
        End If

        Dim key As String = station("key")
        SetGroup(complexKey, False, True)

        ' The station's own group is set only when mGroupsState already knows its key. The complex
        ' group is always set first.
        If mGroupsState.Contains(key) Then SetGroup(key, False, True)

        ' The groups are rebuilt with a Nothing mask so the station is sure to be listed.
        ' mFilterMask is left unchanged, so the next Update applies the stored filter again.
        GetStationsGroups(Nothing)

        ' The search item must exist before Painting so that painting can record where the row
        ' lands. Its Position is read only after Painting has run.
        mItemForSearch = New SearchingGroupItem(key)

        Dim complex As xml_node = GetComplexByStationKey(key)

        ' The selection is written in three places: the complex node's selected_station, the
        ' station node's selected flag, and mSelectedItem.
        complex("selected_station") = key

        station("selected") = True
        mSelectedItem = key
        Painting()

        ' The visible height excludes the container's top and bottom padding.
        Dim visibleHeight As Integer = Me.Container.Height - Me.Container.Padding.Top - Me.Container.Padding.Bottom
        Dim targetPosition As Long

        ' Centring subtracts half of the visible height minus one row height from the row
        ' position. For example, a position of 1000, a visible height of 400 and a row height of
        ' 20 give 1000 - 190 = 810. The result is then clamped to the scroll bar's range.
        targetPosition = mItemForSearch.Position - (visibleHeight - uiSIZE_GROUP_HEIGHT) / 2
        If targetPosition < Me.Scroll.Minimum Then targetPosition = Me.Scroll.Minimum
        If targetPosition > Me.Scroll.Maximum Then targetPosition = Me.Scroll.Maximum

        Me.Scroll.Value = targetPosition

        ' Clearing the search item stops later paints from tracking the row's position.
        mItemForSearch = Nothing

    End Sub

    ''' <summary>
    ''' Filter inherit
    ''' </summary>
    ''' <param name="mask"></param>
    Protected Overrides Sub Filtering(mask As String)

        ' An empty mask becomes Nothing before both the rebuild and the stored value, so Filtering
        ' and Update treat "no filter" the same way.
        If mask.Length = 0 Then mask = Nothing

        GetStationsGroups(mask)

        mFilterMask = mask

        Painting()

    End Sub

    Public Sub Update()

        ' Rebuilds the groups with the stored filter before repainting, so the list reflects any
        ' data that changed since the last rebuild.
        GetStationsGroups(mFilterMask)

        Painting()

    End Sub

    ''' <summary>
    ''' Removes the cached sign and militarySign attributes from every connection subgroup of one
    ''' station. GetBuildGroupSign only recomputes these when "sign" is missing, so the next paint
    ''' shows fresh icons.
    ''' </summary>
    Public Sub UpdateStationGroupsSigns(station As xml_node)
        If station IsNot Nothing Then
            Dim stationKey As String = station("key")
            Dim complexKey As String = Nothing

            ' The complex key is chosen the opposite way round from OpenStationGroup's test:
            ' "complex" is used when "parent" is a node, and "parent" is used otherwise.
            If TypeOf station("parent") Is xml_node Then
                complexKey = station("complex")
            Else
                complexKey = station("parent")
            End If

            If mGroups.Contains(complexKey) Then
                Dim complex As uiGROUP = mGroups(complexKey)
                If complex.Items.Contains(stationKey) Then
                    Dim group As uiGROUP = complex.Items(stationKey)
                    For Each subgroup In group.Items
                        If TypeOf subgroup Is uiGROUP Then
                            Dim connection As uiGROUP = subgroup
                            If connection.Tag IsNot Nothing AndAlso TypeOf connection.Tag Is xml_node Then
                                DirectCast(connection.Tag, xml_node).RemoveAttributes("sign", "militarySign")
                            End If
                        End If
                    Next
                    ' The page repaints only when the station was found under its complex. An
                    ' unknown station changes nothing.
                    Painting()
                End If
            End If
        End If

    End Sub

    Public Sub DeselectItems()

        ' Only the page's selection is cleared. The selected flags stored on the station and
        ' complex nodes are not touched.
        mSelectedItem = Nothing

        Painting()

    End Sub

    ''' <summary>
    ''' obj(0) is the connection node and obj(1) is a tag naming the field the button edits. Fewer
    ''' than two elements means the click is ignored.
    ''' </summary>
    Public Overrides Sub GroupButtonClicked(buttonId As String, obj() As Object)

        Dim connection As xml_node = Nothing
        Dim tag As String = Nothing

        If obj IsNot Nothing AndAlso obj.Length > 1 Then
            connection = obj(0)
            tag = obj(1)

            ' The method returns only when both the node and the tag are missing.
            If connection Is Nothing And tag Is Nothing Then Return

            ' Only station connections react. Every change ends with a Painting() call.
            If connection("class") = "station" Then
                Select Case buttonId
                    Case "button_edit"
                        If tag = "workexist" Then
                            Dim amount As Long = connection(tag)
                            Dim amount_max As Long = connection("calculator.workforces.max")

                            Dim caption As String = "{1001,3105}: {1001,9415}" '"Workforce: Used workplaces"
                            ' The workforce dialog is placed centred horizontally on the cursor
                            ' and 20 pixels below it.
                            Dim form = Form_Workforce

                            form.Left = Cursor.Position.X - Form_Workforce.Width / 2
                            form.Top = Cursor.Position.Y + 20

                            ' The new value is written back and StationUpdate recomputes the
                            ' station only when the dialog returns OK and the value actually
                            ' changed.
                            If form.ShowPan(amount, amount_max, caption, 0) = DialogResult.OK Then
                                amount = form.Value
                                'user changed value
                                If connection(tag) <> amount Then
                                    connection(tag) = amount
                                    StationUpdate(connection, True, True, True)
                                    Painting()
                                End If
                            End If
                        End If
                    Case "button_decrease", "button_increase"

                        If tag = "workexist" Then

                            Dim amount As Long = connection(tag)
                            Dim amount_max As Long = connection("calculator.workforces.max")

                            If buttonId = "button_increase" Then
                                amount += 1
                            ElseIf buttonId = "button_decrease" Then
                                amount -= 1
                            End If

                            ' The value is clamped to the range 0 to max, and then to the needed
                            ' workforce, which is applied last and wins. For example, with max
                            ' 200, need 150 and a current value of 150, an increase gives 151,
                            ' which is then capped back to 150.
                            If amount < 0 Then amount = 0
                            If amount > amount_max Then
                                amount = amount_max
                            End If

                            If amount > connection("calculator.workforces.need") Then amount = connection("calculator.workforces.need")
                            connection(tag) = amount

                            ' While a button is held down, only the value and the paint are
                            ' updated. StationUpdate runs only once the hold flag is clear.
                            If Not mHoldButton Then
                                Dim watch As New Stopwatch()
                                watch.Start()
                                StationUpdate(connection, True, True, True)
                                watch.Stop()
                            End If
                            Painting()
                            ' Returning here keeps the combined workexist tag from falling through
                            ' to the per-key branch.
                            Return
                        ElseIf tag.Contains("workexist") Then

                            'calculator.workforces
                            Dim key = tag.Split(" "c)(1)

                            ' The per-key tag has the form "workexist <key>", with the key taken
                            ' after the first space. The key's value moves one step within 0 to
                            ' its amount, and the station total workexist moves by the same step
                            ' so the two stay in line. For example, a value of 3 with an amount of
                            ' 3 ignores an increase.
                            If connection("calculator.workforces") IsNot Nothing Then

                                Dim amount As Long = connection("calculator.workforces").Nodes(key)("value")
                                Dim amount_max As Long = connection("calculator.workforces").Nodes(key)("amount")

                                If buttonId = "button_increase" AndAlso amount < amount_max Then
                                    amount += 1
                                    connection("workexist") += 1
                                ElseIf buttonId = "button_decrease" AndAlso amount > 0 Then
                                    amount -= 1
                                    connection("workexist") -= 1
                                End If
                                ' The value is written back even when it did not change; in that
                                ' case the node keeps the same number.
                                connection("calculator.workforces").Nodes(key)("value") = amount

                                If Not mHoldButton Then
                                    Dim watch As New Stopwatch()
                                    watch.Start()
                                    StationUpdate(connection, True, True, True)
                                    watch.Stop()
                                End If
                                Painting()
                            End If
                        End If
                    ' Opens a drop list of the station's warning triggers, positioned at the
                    ' cursor.
                    Case "button_exclam"

                        If tag = "exclamations" Then
                            Dim items As New Collection
                            Dim selIdx As Integer = 0

                            Dim w As Integer = 0

                            Dim item As Form_DropList.DropListItem

                            ' There is one entry per trigger text, indexed by its position. The
                            ' list width follows the widest measured name plus 10 pixels. Triggers
                            ' that GetExclamationTrigger reports as off are drawn in gray.
                            Dim mg As Graphics = Me.Container.CreateGraphics
                            For pi As Integer = 0 To stationExclamationsText.Length - 1
                                Dim sname As String = Languages.GetText(stationExclamationsText(pi))
                                Dim ww As Single = mg.MeasureString(sname, uiF_NORMAL).Width + 10
                                If ww > w Then w = ww
                                item = New Form_DropList.DropListItem With {.Name = sname, .Index = pi, .ForeColor = mForeColor}
                                If Not GetExclamationTrigger(connection, pi) Then item.ForeColor = Color.Gray
                                items.Add(item)
                            Next

                            ' A final extra entry gets the index one past the last trigger, so its
                            ' selection cannot be mistaken for a trigger.
                            item = New Form_DropList.DropListItem
                            With item
                                .Name = Languages.GetText("\({1026,8001}\)")
                                Dim ww As Single = mg.MeasureString(.Name, uiF_NORMAL).Width + 10
                                mg.Dispose()
                                If ww > w Then w = ww
                                .Index = stationExclamationsText.Length
                                .ForeColor = mForeColor
                            End With

                            items.Add(item)

                            ' A new drop list is created on every click. The connection is passed
                            ' as its context, the first entry is preselected, and the list uses
                            ' the widest width measured above.
                            mDropList = New Form_DropList
                            mDropList.SetList(items, selIdx, connection, Nothing, Nothing)
                            mDropList.ShowDropList(w, Cursor.Position.X, Cursor.Position.Y)

                        End If
                End Select
            End If
        End If

    End Sub

    ''' <summary>
    ''' A double-click sets the workforce to its extreme in one step. A missing or too-short obj
    ''' raises an error in the Try block and the method simply returns.
    ''' </summary>
    Public Overrides Sub GroupButtonDoubleClicked(buttonId As String, obj() As Object)
        Dim connection As xml_node = Nothing
        Dim tag As String = Nothing

        Try
            connection = obj(0)
            tag = obj(1)
            If connection Is Nothing And tag Is Nothing Then Return
        Catch ex As Exception
            Return
        End Try

        If connection("class") = "station" Then
            If tag = "workexist" Then

                ' Increase jumps to the maximum and decrease to 0, and the result is still capped
                ' by the needed workforce. For example, with max 200 and need 150, a double-click
                ' increase gives 150.
                Dim amount As Long = connection(tag)
                Dim amount_max As Long = connection("calculator.workforces.max")

                If buttonId = "button_increase" Then
                    amount = amount_max
                ElseIf buttonId = "button_decrease" Then
                    amount = 0
                End If

                If amount > connection("calculator.workforces.need") Then amount = connection("calculator.workforces.need")
                connection(tag) = amount

                ' Unlike single clicks, a double-click always recomputes the station, with no
                ' check of mHoldButton.
                StationUpdate(connection, True, True, True)
                Painting()

                Return
            ElseIf tag.Contains("workexist") Then

                'calculator.workforces
                Dim key = tag.Split(" "c)(1)

                If connection("calculator.workforces") IsNot Nothing Then

                    ' Increase sets the key's value to its full amount and adds the difference
                    ' to workexist. Decrease sets the value to 0 and subtracts the previous value.
                    ' Both steps keep workexist in line with the per-key values.
                    Dim amount As Long = connection("calculator.workforces").Nodes(key)("value")
                    Dim amount_max As Long = connection("calculator.workforces").Nodes(key)("amount")

                    If buttonId = "button_increase" Then
                        connection("workexist") += amount_max - amount
                        amount = amount_max
                    ElseIf buttonId = "button_decrease" Then
                        connection("workexist") -= amount
                        amount = 0
                    End If
                    connection("calculator.workforces").Nodes(key)("value") = amount

                    StationUpdate(connection, True, True, True)
                    Painting()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing node or a module that is still building. Otherwise copy is
    ''' always offered, and remove is added only when the module's virtual flag equals 1.
    ''' </summary>
    Private Function GetModuleButtons(connection As xml_node) As String()
        Dim buttons() As String = Nothing

        If connection IsNot Nothing Then
            If connection("state") <> "building" Then
                If connection("virtual") = 1 Then
                    buttons = {"button_copy", "button_remove"}
                Else
                    buttons = {"button_copy"}
                End If
            End If
        End If

        Return buttons

    End Function

    ''' <summary>
    ''' Maps a module's state to tooltip text, a sign value and a status colour. The defaults are
    ''' sign -1 and green, and they stay in place for a missing node.
    ''' </summary>
    Private Function GetModuleExclamation(connection As xml_node) As ToolTipInfoString
        Dim ret As New ToolTipInfoString
        ret.IsGroupCaption = False
        ret.SignState = uiSTYLES_STATE_ICON.NONE
        ret.StatusColor = Color.Green
        If connection IsNot Nothing Then
            ret.Caption = Languages.GetText(connection("name"))

            Dim state As Object = connection("state")

            ' A module with no state gets the blue status text and no sign.
            If state = Nothing Then
                ret.Status = Languages.GetText("{1001,8814}")
                ret.SignState = False
                ret.StatusColor = Color.Blue
            ElseIf state = "producing" Then
                ret.Status = Languages.GetText("{1001,1607}")

                ret.SignState = False
            ElseIf state = "choosingitem" Then 'stationChoosingItems
                ret.SignState = uiSTYLES_STATE_ICON.NotWorking
                ret.StatusColor = Color.Orange
                ret.Status = Languages.GetText("{1001,1606}")
            ElseIf state = "waitingforresources" Then
                ret.SignState = uiSTYLES_STATE_ICON.WaitingForResources
                ret.Status = Languages.GetText("{1001,4231}")
                ret.StatusColor = Color.Red
            ElseIf state = "building" Then
                ret.SignState = uiSTYLES_STATE_ICON.NONE
                ret.Status = Languages.GetText("{1001,8353}")
                ret.StatusColor = Color.Gray
            Else
                Stop
            End If

            ' A disabled module overrides every state except building with the gray
            ' not-operational status.
            If Not connection("enabled") And Not connection("state") = "building" Then
                ret.SignState = uiSTYLES_STATE_ICON.Unused
                ret.Status = Languages.GetText("{1001,8942}")
                ret.StatusColor = Color.DarkGray
            End If
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Computes a group's icon from every station connection that matches the group id, and caches
    ''' it in group("sign"). The match uses the macro when the id contains "macro" and the class
    ''' otherwise. The cached value is returned until UpdateStationGroupsSigns removes it.
    ''' </summary>
    Private Function GetBuildGroupSign(station As xml_node, group As xml_node) As uiSTYLES_STATE_ICON

        If group("sign") Is Nothing Then

            Dim unused As Boolean = False
            Dim signState As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            ' militarySign is reset before the scan. It keeps NONE unless a matching module has a
            ' combat loadout.
            group("militarySign") = uiSTYLES_STATE_ICON.NONE
            Dim militarySignState As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            Dim combatExists As Boolean = False
            If station IsNot Nothing And group IsNot Nothing Then

                ' The ammunition tags are computed once per station and passed to every loadout
                ' lookup below.
                Dim tags As String = GetStationAmmunitionTags(station, Nothing)

                For Each connection As xml_node In station("connections").Nodes
                    Dim edit As Boolean = False
                    If group("id").Contains("macro") Then
                        edit = connection("macro") = group("id")
                    Else
                        edit = connection("class") = group("id")
                    End If

                    If edit Then

                        Select Case connection("state")
                            Case Nothing
                                ' A module with no state counts as produced only when its macro
                                ' equals the group id, so a class-matched group ignores such
                                ' modules.
                                If connection("macro") = group("id") And (signState = uiSTYLES_STATE_ICON.NONE) Then
                                    signState = uiSTYLES_STATE_ICON.Produced
                                End If
                            Case "producing"
                                If signState = uiSTYLES_STATE_ICON.NONE Then
                                    signState = uiSTYLES_STATE_ICON.Produced
                                End If
                            ' The rules set a priority order: WaitingForResources replaces
                            ' anything, NotWorking replaces only NONE or Produced, and Produced
                            ' replaces only NONE. Modules that are producing, choosing and waiting
                            ' therefore give WaitingForResources in any order.
                            Case "choosingitem"
                                If (signState = uiSTYLES_STATE_ICON.NONE Or
                                    signState = uiSTYLES_STATE_ICON.Produced) Then
                                    signState = uiSTYLES_STATE_ICON.NotWorking
                                End If
                            Case "waitingforresources"
                                signState = uiSTYLES_STATE_ICON.WaitingForResources
                            ' A building module leaves the sign unchanged and never counts as
                            ' unused.
                            Case "building"
                            Case Else
                                Stop
                        End Select

                        If Not connection("enabled") And Not connection("state") = "building" Then
                            unused = True
                        End If

                        ' Each matching module with a combat loadout marks the group as combat.
                        ' The highest loadout sign found becomes the military sign.
                        Dim ammoClasses As xml_node = GetBuildmoduleLoadoutInfo(connection, station, tags)
                        If ammoClasses IsNot Nothing Then
                            combatExists = True
                            If militarySignState < ammoClasses("sign") Then
                                militarySignState = ammoClasses("sign")
                            End If
                        End If
                    End If

                Next
            End If

            ' Unused only replaces NONE or Produced. For example, a producing module plus a
            ' disabled one gives Unused, while an unused group that is also waiting keeps
            ' WaitingForResources.
            If (signState = uiSTYLES_STATE_ICON.NONE Or signState = uiSTYLES_STATE_ICON.Produced) And unused Then
                signState = uiSTYLES_STATE_ICON.Unused
            End If

            group("sign") = signState
            If combatExists Then
                group("militarySign") = militarySignState
            End If
        End If

        ' The value is read back from the node, so a later call returns the cached sign without
        ' scanning the connections again.
        Return group("sign")

    End Function

End Class
