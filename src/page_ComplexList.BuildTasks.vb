Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Security.Cryptography
Imports System.Windows.Forms.ComponentModel.Com2Interop

Partial Public Class page_ComplexList
    Inherits ui_Page_Template

#Region "Stations / Statistics"

#Region "Module - Radar"

    ''' <summary>
    ''' Draws one radar-module row at (dx, dy) and always advances dy by one row height, even when
    ''' the row is off-screen, so later rows keep their positions while only visible rows are
    ''' painted and hit-tracked.
    ''' </summary>
    Private Sub Paint_RadarModules(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal connection As xml_node, station As xml_node)
        ' The row spans from dx to 5 pixels short of the clip width, and its height is one group
        ' row.
        Dim rg As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rg).IsEmpty Then

            ' Reads the shared mNextItemIsOdd stripe flag but never flips it; the caller is left
            ' to alternate it between rows.
            Dim backColor As Color = mBackColor
            If Not mNextItemIsOdd Then backColor = mEvenBackColor

            ' The single value column is one and a half cells wide plus 4 pixels, so a cell width
            ' of 50 gives Fix(75) + 4 = 79.
            Dim w As Integer = Fix(uiSIZE_CELL_WIDTH * 1.5) + 3 + 1
            Dim gc As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mBackColor, mForeColor, w, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim gcs As Array

            Dim foreColor As Color = mForeColor
            ' Virtual modules get blue text, but a disabled module overrides this with the grey
            ' set below.
            If connection.Item("virtual") = 1 Then foreColor = Color.Blue

            Dim enabled As Boolean = connection.Item("enabled")
            ' The row shows as selected only when the page's selected key equals this module's
            ' "key" value.
            Dim selected As Boolean = Me.mSelectedItem = connection.Item("key")

            Dim text As String = Languages.GetText(connection.Item("name")).Trim
            Dim hull As Single = GetModuleHullState(connection)
            ' The hull percentage is appended only below full hull and is truncated, not rounded;
            ' a hull of 0.756 gives Fix(75.6) = 75, shown as "(…: 75%)".
            If hull < 1 Then text &= " (" & Languages.GetText("{1001,1}: ") & Fix(hull * 100) & "%)"

            Dim buttons() As String = Me.GetModuleButtons(connection)

            If enabled = False Then
                foreColor = SystemColors.ControlDark
                gc.ForeColor = foreColor
            End If

            Dim sign() As uiSTYLES_STATE_ICON = Nothing
            Dim exclamations As Collection = Nothing

            ' The loadout info is optional; when it is Nothing, the row gets no state sign and the
            ' AddSign case below adds nothing.
            Dim moduleTypeInfo As xml_node = module_Station.GetBuildmoduleLoadoutInfo(connection, station, Nothing)
            If moduleTypeInfo IsNot Nothing Then
                sign = {moduleTypeInfo.Item("sign")}
                exclamations = moduleTypeInfo.Item("exclamations")
            End If

            ' The radar value is divided by 1000, and the custom format puts literal spaces
            ' between digit triples before Trim; 1234567 becomes "1 235" followed by the
            ' translated unit text.
            gc.Text = (module_modules.GetStationRadarInfo(connection.Item("macro"), Nothing, False) / 1000).ToString("### ### ### ##0").Trim & Languages.GetText(" {1001,108}")
            gcs = {gc}
            ' The drawing call returns the row's hit areas (text, column, checkbox, sign,
            ' buttons), and the loop below decides which ones become interactive.
            Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupItem(True, text, gcs, g, rg, uiF_BOLD, backColor, foreColor, False, True, enabled, selected, buttons, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, sign, True)

            For Each tr As uiTRACKED_ITEM In tracked
                Select Case tr.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        tr.Tag = connection
                        tr.ForeColor = foreColor
                        tr.BackColor = mBackColor
                        tr.Style = uiSTYLES_TRACKED_ITEM.StationModule
                        ' A tooltip object is created only when the drawn text produced a tip.
                        If tr.Tip.Length <> 0 Then tr.ToolTip = New ToolTip
                        Me.mTrackedItems.Add(tr)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' The tip length is used as a Boolean here, so any non-empty tip counts as
                        ' true.
                        If tr.Tip.Length Then
                            tr.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(tr)
                        End If

                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        tr.Tag = connection
                        tr.BackColor = mBackColor
                        ' The checkbox carries the fixed tip "enabled" and the module node, which
                        ' ties it to the module's enabled state.
                        tr.Tip = "enabled"
                        Me.mTrackedItems.Add(tr)

                    Case uiSTYLES_TRACKED_ITEM.AddSign
                        If exclamations IsNot Nothing Then

                            ' The exclamation list is attached through the tooltip callback; the
                            ' sign is registered only if that call left a ToolTip in place.
                            SetStateTooltipCallback(tr, connection, exclamations)

                            ' Gets the same StationMilitary style that the loadout state images
                            ' receive, so sign areas are handled alike.
                            tr.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                            If tr.ToolTip IsNot Nothing Then
                                tr.ToolTip.Active = True
                                Me.mTrackedItems.Add(tr)
                            End If
                        End If

                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        ' Only the copy and remove buttons get translated tips; any other button
                        ' keeps its tip and gets no new ToolTip.
                        Select Case tr.Tag
                            Case "button_copy"
                                tr.Tip = Languages.GetText("{1001,7947}").Trim
                                tr.ToolTip = New ToolTip

                            Case "button_remove"
                                tr.Tip = Languages.GetText("{1001,6702}: {1001,56}").Trim
                                tr.ToolTip = New ToolTip
                        End Select

                        ' Packs the button name together with the module node into Tag, so the
                        ' tracked item carries both what was pressed and which module it belongs
                        ' to.
                        tr.Tag = {tr.Tag, connection}
                        tr.BackColor = mBackColor
                        Me.mTrackedItems.Add(tr)
                End Select
            Next
        End If

        dy += rg.Height
    End Sub

#End Region

#Region "Station - Buildtasks"

    ''' <summary>
    ''' Draws a build-task caption and, when the group is expanded, one row per task; nothing is
    ''' drawn and dy is unchanged when the group or its items are missing or empty.
    ''' </summary>
    Private Sub Paint_Buildtasks(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As uiGROUP)
        If group Is Nothing Then Exit Sub

        Dim items As Collection = group.Items
        If items Is Nothing OrElse items.Count = 0 Then Exit Sub

        Dim rg As New Rectangle

        '' draw groupcaption
        rg = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim groupState As Boolean = True
        Dim groupId As String = group.Id
        ' Here True means collapsed: the saved state is used when one exists, otherwise the group
        ' starts collapsed.
        If Me.mGroupsState.Contains(groupId) Then groupState = Me.mGroupsState(groupId).State

        ' Registers the group before the visibility check, so an off-screen caption still has an
        ' entry in mGroups for the collapser lookup.
        Me.SetGroup(groupId, groupState, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rg).IsEmpty Then
            ' The caption count is the raw item count, e.g. three tasks show "(3)".
            Dim text As String = Languages.GetText("{1001,8328}").Trim & " (" & items.Count & ")" '"Buildtasks"

            Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, text, Nothing, groupState, g, rg, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, False, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            For Each tr As uiTRACKED_ITEM In tracked
                Select Case tr.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tr.Tag = Me.mGroups(groupId)
                        Me.mTrackedItems.Add(tr)

                    Case uiSTYLES_TRACKED_ITEM.Text
                        If tr.Tip.Length Then
                            tr.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(tr)
                        End If

                End Select
            Next
        End If

        ' dy advances by the caption height whether or not the caption was visible.
        dy += rg.Height

        ' Child rows are indented by one cell height and their striping restarts at odd.
        dx += uiSIZE_CELL_HEIGHT 'indent
        mNextItemIsOdd = True

        '' draw groupitems
        If Not groupState Then
            ' Rows are ordered by a composed string key instead of by input order.
            Dim groupItems As New SortedList(Of String, xml_node)
            Dim i As Integer = 0

            For Each group_item As xml_node In items
                i += 1

                Dim key As String = Languages.GetText(group_item.Item("name"))
                ' Tasks with a code are keyed by name plus code; the rest get their 1-based input
                ' position, so two uncoded tasks with the same name still get distinct keys.
                If group_item.Item("code") IsNot Nothing AndAlso group_item.Item("code").Length > 0 Then
                    key &= " (" & group_item.Item("code") & ")"
                Else
                    key &= "_" & i.ToString
                End If

                ' Owner "player" adds the prefix "0_", which places the player's tasks ahead of
                ' names that start with letters.
                If group_item.Item("owner") = "player" Then key = "0_" & key

                ' When two tasks produce the same key, such as the same name and code, the later
                ' one also gets its 1-based input position so SortedList.Add accepts it.
                If groupItems.ContainsKey(key) Then key &= "_" & i.ToString
                groupItems.Add(key, group_item)
            Next

            For Each key_group_item As KeyValuePair(Of String, xml_node) In groupItems

                rg = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, rg).IsEmpty Then
                    Dim connection As xml_node = key_group_item.Value

                    ' The node's own name colour is used both for the text and inside the button
                    ' data below.
                    Dim fc As Color = connection.Item("nameColor")
                    Dim text As String = Languages.GetText(connection.Item("name"))
                    ' Unlike the sort key, the code is appended whenever it is not Nothing, even
                    ' when it is empty.
                    If connection.Item("code") IsNot Nothing Then
                        text &= " (" & connection.Item("code") & ")"
                    End If

                    ' Passes the task icon and its colour in the buttons slot of the drawing call
                    ' instead of a list of button names.
                    Dim buttons As Object = {connection.Item("icon"), fc}

                    '' draw line
                    Dim backColor As Color = mBackColor
                    If Not mNextItemIsOdd Then backColor = mEvenBackColor

                    Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupItem(True, text, Nothing, g, rg, uiF_NORMAL, backColor, fc, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, buttons, Nothing, True)
                    For Each tr As uiTRACKED_ITEM In tracked
                        Select Case tr.Style
                            Case uiSTYLES_TRACKED_ITEM.Text
                                If tr.Tip.Length Then
                                    tr.ToolTip = New ToolTip
                                    Me.mTrackedItems.Add(tr)
                                End If
                        End Select
                    Next
                End If

                ' Height and stripe advance for every task, visible or not, so the alternating
                ' colours stay stable while scrolling.
                dy += rg.Height
                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If
    End Sub

#End Region

#Region "Station - Loadout"

    ''' <summary>
    ''' Draws the weapons-loadout caption, then one sub-group per loadout class and, when expanded,
    ''' one row per item, each indented one row height deeper than its parent.
    ''' </summary>
    Private Sub Paint_Loadout(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node)
        If station Is Nothing Then Exit Sub
        Dim info As xml_node = module_Station.GetStationLoadoutInfo(station)
        ' Exits without drawing or moving dy when there is no loadout info or it has no child
        ' nodes.
        If info Is Nothing OrElse info.Nodes.Count = 0 Then Exit Sub

        Dim rg As New Rectangle
        Dim tracked() As uiTRACKED_ITEM = Nothing, tr As uiTRACKED_ITEM = Nothing

        ' Uses the same column width as the radar rows but right-aligned and bold; this one column
        ' object is reused and restyled for every line below.
        Dim w As Integer = Fix(uiSIZE_CELL_WIDTH * 1.5) + 3 + 1
        Dim gc As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, w, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim gcs() As uiGROUP_COLUMN = {gc}

        ' Whether the caption shows a warning sign depends on the station's loadout exclamation
        ' trigger.
        Dim displayExclamation As Boolean = module_Station.GetExclamationTrigger(station, module_Station.exclamationParameter.Loadout)
        Dim groupCollapsed As Boolean = True
        Dim groupKey As String = "module_military"
        ' The caption reads its state from mGroups by the fixed key "module_military", defaulting
        ' to collapsed.
        If Me.mGroups.Contains(groupKey) Then groupCollapsed = Me.mGroups(groupKey).Collapsed
        Me.SetGroup(groupKey, groupCollapsed, True)

        '' draw caption
        rg = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rg).IsEmpty Then
            Dim sign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            If displayExclamation And info.Item("sign") IsNot Nothing Then
                sign = info.Item("sign")

                ' A "no military" sign is shown as OK on the caption.
                If sign = uiSTYLES_STATE_ICON.MilitaryNone Then sign = uiSTYLES_STATE_ICON.MilitaryOK
            End If


            gc.Text = Languages.GetText("{1001,1311}")
            gc.BackColor = Me.mGroupBackColor


            Dim text As String = Languages.GetText("{1001,9413}") & " (" & info.Nodes.Count & ")"
            tracked = uiDraw_GroupCaption(True, text, gcs, groupCollapsed, g, rg, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, sign, Nothing, Nothing)

            For Each tr In tracked
                Select Case tr.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tr.Tag = Me.mGroups(groupKey)

                        Me.mTrackedItems.Add(tr)

                    ' Only a drawn state image gets the station-level exclamation tooltip; it is
                    ' activated only if the callback produced a ToolTip.
                    Case uiSTYLES_TRACKED_ITEM.StateImage
                        SetStateTooltipCallback(tr, station, info.Item("exclamations"))

                        tr.Style = uiSTYLES_TRACKED_ITEM.StationMilitary

                        If tr.ToolTip IsNot Nothing Then tr.ToolTip.Active = True
                        Me.mTrackedItems.Add(tr)
                End Select
            Next
        End If

        dy += rg.Height
        ' Resets striping so the first class row starts as odd.
        mNextItemIsOdd = True
        If groupCollapsed = False Then
            Dim displayName As String, sign As uiSTYLES_STATE_ICON

            For Each cl As xml_node In info.Nodes
                ' The "statistics" node is not drawn as a class group.
                If cl.Name = "statistics" Then Continue For

                ' Each class keeps its own collapsed state under "module_military_" plus its node
                ' name, defaulting to collapsed.
                groupCollapsed = True
                groupKey = "module_military_" & cl.Name
                If Me.mGroups.Contains(groupKey) Then groupCollapsed = Me.mGroups(groupKey).Collapsed
                Me.SetGroup(groupKey, groupCollapsed, True)


                '' draw group
                rg = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_GROUP_HEIGHT, uiSIZE_GROUP_HEIGHT)
                If Not RectangleF.Intersect(g.VisibleClipBounds, rg).IsEmpty Then
                    ' The mode, when present, is shown in brackets after the class name.
                    displayName = cl.Item("name") : If cl.Item("mode") IsNot Nothing Then displayName &= " (" & cl.Item("mode") & ")"

                    ' The column shows the "properly" and "amount" values of the class, e.g. 3 of
                    ' 5 gives "3 / 5".
                    gc.Text = cl.Item("properly").ToString & " / " & cl.Item("amount").ToString
                    gc.Font = uiF_BOLD
                    gc.BackColor = Me.mGroupBackColor

                    sign = uiSTYLES_STATE_ICON.NONE
                    If cl.Item("sign") IsNot Nothing Then sign = cl.Item("sign")

                    ' A class with no child items is drawn as a plain row without a collapser or
                    ' sign, since there is nothing to expand.
                    If cl.Nodes.Count = 0 Then
                        tracked = uiDraw_GroupItem(True, displayName, gcs, g, rg, uiF_BOLD, mGroupBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                    Else
                        tracked = uiDraw_GroupCaption(True, displayName, gcs, groupCollapsed, g, rg, uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, False, False, sign, Nothing, Nothing)
                    End If

                    For Each tr In tracked
                        Select Case tr.Style
                            Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                                tr.Tag = Me.mGroups(groupKey)

                                Me.mTrackedItems.Add(tr)
                            Case uiSTYLES_TRACKED_ITEM.StateImage
                                SetStateTooltipCallback(tr, station, cl.Item("exclamations"))

                                tr.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                                If tr.ToolTip IsNot Nothing Then tr.ToolTip.Active = True
                                Me.mTrackedItems.Add(tr)
                        End Select
                    Next
                End If

                dy += rg.Height
                ' Striping restarts for every class, so each item list begins with the odd colour.
                mNextItemIsOdd = True

                '' draw items
                If groupCollapsed = False And cl.Nodes.Count > 0 Then
                    For Each item As xml_node In cl.Nodes
                        ' Items are indented two row heights, one level deeper than their class
                        ' row.
                        rg = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT * 2, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_GROUP_HEIGHT * 2, uiSIZE_GROUP_HEIGHT)
                        If Not RectangleF.Intersect(g.VisibleClipBounds, rg).IsEmpty Then
                            Dim backColor As Color = mBackColor
                            If Not mNextItemIsOdd Then backColor = mEvenBackColor

                            displayName = item.Item("name")

                            ' The shared column is switched back to the normal font and the row
                            ' colour after class rows set it to bold.
                            gc.Text = item.Item("properly").ToString & " / " & item.Item("amount").ToString
                            gc.Font = uiF_NORMAL
                            gc.BackColor = backColor

                            sign = uiSTYLES_STATE_ICON.NONE
                            If item.Item("sign") IsNot Nothing Then sign = item.Item("sign")

                            ' The item's sign is passed in the state-icon argument, whereas class
                            ' captions pass their sign in the sign argument.
                            tracked = uiDraw_GroupItem(True, displayName, gcs, g, rg, uiF_NORMAL, backColor, mForeColor, False, False, False, False, Nothing, Nothing, sign, Nothing, Nothing, True)


                            For Each tr In tracked
                                Select Case tr.Style
                                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                                        tr.Tag = Me.mGroups(groupKey)

                                        Me.mTrackedItems.Add(tr)
                                    Case uiSTYLES_TRACKED_ITEM.StateImage
                                        SetStateTooltipCallback(tr, station, item.Item("exclamations"))

                                        tr.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                                        If tr.ToolTip IsNot Nothing Then tr.ToolTip.Active = True
                                        Me.mTrackedItems.Add(tr)
                                End Select
                            Next
                        End If

                        dy += rg.Height
                        ' The stripe toggles per item, whether visible or not, so the colours
                        ' match the row order.
                        mNextItemIsOdd = Not mNextItemIsOdd
                    Next
                End If
            Next
        End If
    End Sub

#End Region

#End Region

End Class
