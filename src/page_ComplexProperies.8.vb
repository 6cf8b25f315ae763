Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.MouseButtons
Imports System.Windows.Forms.Keys

Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

    'current ship

#Region "Paint Ship"

    ''' <summary>
    ''' Draws Ship Engines
    ''' </summary>
    Private Sub Paint_Ship_Engines(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        ' Reads the engine list from the page's shared mShipInfo node, not from the ship argument,
        ' so mShipInfo must already hold the current ship before painting.
        Dim nEngines As xml_node = mShipInfo("engines_status")

        ' With no engines node nothing is drawn and dy is left unchanged, so the next section
        ' starts where this one would have.
        If nEngines Is Nothing Then Exit Sub
        '{20215,1801}	Engines
        Dim clipBounds As Rectangle = Nothing
        Dim grp_item As ui_draw.uiTRACKED_ITEM = Nothing
        ' The first header column is half a cell wide less 3 pixels and the second is two cells
        ' wide; both headers are translated text looked up by key.
        Dim uiColumn1 = New ui_draw.uiGROUP_COLUMN(module_translate.Languages.GetText("{1001,1}"), ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 0.5 - 3)
        Dim uiColumn2 = New ui_draw.uiGROUP_COLUMN(module_translate.Languages.GetText("{1001,12}"), ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2)
        Dim uiColumns() = New ui_draw.uiGROUP_COLUMN() {uiColumn1, uiColumn2}
        ' The value columns copy the header widths so each row's values line up under their
        ' headers, but they are bold, right-aligned and use the page background.
        Dim uiColumnValue1 = New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, uiColumn1.Width)
        Dim uiColumnValue2 = New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, uiColumn2.Width)
        Dim uiColumnsValues() = New ui_draw.uiGROUP_COLUMN() {uiColumnValue1, uiColumnValue2}
        ' The caption shows no status icon unless the engines node carries a "sign" value.
        Dim state As ui_draw.uiSTYLES_STATE_ICON = ui_draw.uiSTYLES_STATE_ICON.NONE
        ' On the first paint the group is not registered yet, so the flag starts True.
        Dim open = True, groupName = "ship_engines"

        ' The flag takes the stored group's Collapsed value, and item rows below are drawn only
        ' when it is False; a new group therefore first shows only its caption.
        If Me.mGroups.Contains(groupName) Then
            open = Me.mGroups(groupName).Collapsed
        End If

        ' SetGroup receives the flag before anything is drawn, so the group exists in mGroups when
        ' the collapser is tagged with it further down.
        Me.SetGroup(groupName, open)
        ' The caption spans from the current indent to 5 pixels short of the visible width, one
        ' group-height tall.
        clipBounds = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)

        ' Off-screen captions are neither drawn nor tracked, but dy still advances below, so the
        ' layout of later sections does not depend on scrolling.
        If RectangleF.Intersect(g.VisibleClipBounds, clipBounds).IsEmpty = False Then
            'only draw if visible
            If nEngines("sign") IsNot Nothing Then
                state = nEngines("sign")
            End If
            ' Fitted count is the number of child nodes and the maximum is the "max" value, e.g.
            ' two children and max 4 give "(2/4)" after the translated title.
            Dim text = module_translate.Languages.GetText("{20215,1801}") & " (" & nEngines.Nodes.Count & "/" & nEngines("max").ToString & ")"
            Dim tracks = ui_draw.uiDraw_GroupCaption(True, text, uiColumns, open, g, clipBounds, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, state:=state)

            ' Of the tracked items returned for the caption, only the group collapser is kept;
            ' other styles are dropped.
            For Each item In tracks
                grp_item = item

                'check that it is the collapser & add it to the item ToolTip
                Select Case grp_item.Style
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' The tracked item carries its group object in Tag, so whatever handles
                        ' that tracked item can reach the group it toggles.
                        grp_item.Tag = Me.mGroups(groupName)
                        Me.mTrackedItems.Add(grp_item)
                End Select
            Next
        End If

        ' dy is ByRef, so the caller's position moves past the caption; dx is ByVal, so the indent
        ' added next applies only to this group's rows.
        dy += clipBounds.Height
        dx += ui_draw.uiSIZE_CELL_HEIGHT
        ' Resets the shared odd-row flag so every group's first row starts with the same parity.
        Me.mNextItemIsOdd = True


        ' Rows are drawn only when the stored Collapsed value is False.
        If Not open Then
            Dim state2 As ui_draw.uiSTYLES_STATE_ICON

            ' One row per child node, in node order; the same two value columns are reused and
            ' overwritten for each row.
            For Each item As xml_node In nEngines.Nodes
                'Name
                Dim name As String = item("name")
                ' The "%" format multiplies by 100, so a hullFactor of 0.85 gives "85%" and 1
                ' gives "100%"; Trim removes any padding.
                uiColumnValue1.Text = Format(item("hullFactor"), "##0%").Trim
                ' The hull and state colours come from the item node and are converted to Color on
                ' assignment.
                uiColumnValue1.ForeColor = item("hullColor")
                uiColumnValue2.Text = item("state")
                uiColumnValue2.ForeColor = item("stateColor")
                ' The row's own status icon comes from the item's "sign" value and is reassigned
                ' on every iteration.
                state2 = item("sign")
                'draw
                Paint_Group_Item(g, dx, dy, name, mForeColor, ui_draw.uiF_NORMAL, uiColumnsValues, state2, Nothing, True)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Draws Ship Thrusters
    ''' </summary>
    Private Sub Paint_Ship_Thruster(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        ' Same flow as the engines section, but over the "thruster_status" node of mShipInfo.
        Dim nThruster As xml_node = mShipInfo("thruster_status")

        ' A missing thruster node leaves dy untouched and draws nothing.
        If nThruster Is Nothing Then Exit Sub
        '{20215,2201}	Thrusters
        Dim clipBounds As Rectangle = Nothing
        Dim grp_item As ui_draw.uiTRACKED_ITEM = Nothing
        Dim uiColumn1 = New ui_draw.uiGROUP_COLUMN(module_translate.Languages.GetText("{1001,1}"), ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 0.5 - 3)
        Dim uiColumn2 = New ui_draw.uiGROUP_COLUMN(module_translate.Languages.GetText("{1001,12}"), ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2)
        Dim uiColumns() = New ui_draw.uiGROUP_COLUMN() {uiColumn1, uiColumn2}
        Dim uiColumnValue1 = New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, uiColumn1.Width)
        Dim uiColumnValue2 = New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, uiColumn2.Width)
        Dim uiColumnsValues() = New ui_draw.uiGROUP_COLUMN() {uiColumnValue1, uiColumnValue2}
        Dim state As ui_draw.uiSTYLES_STATE_ICON = ui_draw.uiSTYLES_STATE_ICON.NONE
        ' The group is stored under "ship_thruster", so its collapsed state is kept apart from
        ' engines and shields.
        Dim open = True, groupName = "ship_thruster"

        ' As with engines, the flag holds Collapsed, and a first paint leaves the rows hidden.
        If Me.mGroups.Contains(groupName) Then
            open = Me.mGroups(groupName).Collapsed
        End If

        Me.SetGroup(groupName, open)
        clipBounds = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)

        ' Only a visible caption registers a collapser in mTrackedItems.
        If RectangleF.Intersect(g.VisibleClipBounds, clipBounds).IsEmpty = False Then
            'only draw if visible
            If nThruster("sign") IsNot Nothing Then
                state = nThruster("sign")
            End If
            ' For example three thruster children with max 3 give "(3/3)".
            Dim text = module_translate.Languages.GetText("{20215,2201}") & " (" & nThruster.Nodes.Count & "/" & nThruster("max").ToString & ")"
            Dim tracks = ui_draw.uiDraw_GroupCaption(True, text, uiColumns, open, g, clipBounds, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, state:=state)

            For Each item In tracks
                grp_item = item

                'check that it is the collapser & add it to the item ToolTip
                Select Case grp_item.Style
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                        grp_item.Tag = Me.mGroups(groupName)
                        Me.mTrackedItems.Add(grp_item)
                End Select
            Next
        End If

        ' The caption height is always added, even when the caption was skipped as off-screen.
        dy += clipBounds.Height
        dx += ui_draw.uiSIZE_CELL_HEIGHT
        Me.mNextItemIsOdd = True


        If Not open Then
            Dim state2 As ui_draw.uiSTYLES_STATE_ICON

            ' Each thruster row shows hull percentage and state text, both coloured from the item
            ' node.
            For Each item As xml_node In nThruster.Nodes
                'Name
                Dim name As String = item("name")
                ' A hullFactor of 0 formats as "0%", because the "0" before "%" forces one digit.
                uiColumnValue1.Text = Format(item("hullFactor"), "##0%").Trim
                uiColumnValue1.ForeColor = item("hullColor")
                uiColumnValue2.Text = item("state")
                uiColumnValue2.ForeColor = item("stateColor")
                state2 = item("sign")
                'draw
                Paint_Group_Item(g, dx, dy, name, mForeColor, ui_draw.uiF_NORMAL, uiColumnsValues, state2, Nothing, True)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Draws Ship Shields
    ''' </summary>
    Private Sub Paint_Ship_Shields(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        ' Same flow again, reading the "shields_status" node of mShipInfo.
        Dim nShields As xml_node = mShipInfo("shields_status")

        ' No shields node means no caption and no change to dy.
        If nShields Is Nothing Then Exit Sub
        '{20215,2001}	Shields
        Dim clipBounds As Rectangle = Nothing
        Dim grp_item As ui_draw.uiTRACKED_ITEM = Nothing
        Dim uiColumn1 = New ui_draw.uiGROUP_COLUMN(module_translate.Languages.GetText("{1001,1}"), ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 0.5 - 3)
        Dim uiColumn2 = New ui_draw.uiGROUP_COLUMN(module_translate.Languages.GetText("{1001,12}"), ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2)
        Dim uiColumns() = New ui_draw.uiGROUP_COLUMN() {uiColumn1, uiColumn2}
        Dim uiColumnValue1 = New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, uiColumn1.Width)
        Dim uiColumnValue2 = New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, uiColumn2.Width)
        Dim uiColumnsValues() = New ui_draw.uiGROUP_COLUMN() {uiColumnValue1, uiColumnValue2}
        Dim state As ui_draw.uiSTYLES_STATE_ICON = ui_draw.uiSTYLES_STATE_ICON.NONE
        ' Stored under "ship_shields"; the group name also keys the collapser Tag below.
        Dim open = True, groupName = "ship_shields"

        If Me.mGroups.Contains(groupName) Then
            open = Me.mGroups(groupName).Collapsed
        End If

        Me.SetGroup(groupName, open)
        clipBounds = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)

        ' Intersection with the visible clip decides whether the caption is drawn and tracked.
        If RectangleF.Intersect(g.VisibleClipBounds, clipBounds).IsEmpty = False Then
            'only draw if visible
            If nShields("sign") IsNot Nothing Then
                state = nShields("sign")
            End If
            ' For example one shield child with max 2 gives "(1/2)".
            Dim text = module_translate.Languages.GetText("{20215,2001}") & " (" & nShields.Nodes.Count & "/" & nShields("max").ToString & ")"
            Dim tracks = ui_draw.uiDraw_GroupCaption(True, text, uiColumns, open, g, clipBounds, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, state:=state)

            For Each item In tracks
                grp_item = item

                'check that it is the collapser & add it to the item ToolTip
                Select Case grp_item.Style
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' Tagging with mGroups(groupName) relies on SetGroup having run above for
                        ' this name.
                        grp_item.Tag = Me.mGroups(groupName)
                        Me.mTrackedItems.Add(grp_item)
                End Select
            Next
        End If

        ' Advances the caller's dy past the shields caption before any rows.
        dy += clipBounds.Height
        dx += ui_draw.uiSIZE_CELL_HEIGHT
        ' Restarts row parity for the shields rows.
        Me.mNextItemIsOdd = True


        If Not open Then
            Dim state2 As ui_draw.uiSTYLES_STATE_ICON

            ' Rows follow child order; nothing is drawn for an expanded group with no children
            ' beyond the caption.
            For Each item As xml_node In nShields.Nodes
                'Name
                Dim name As String = item("name")
                ' A hullFactor of 0.5 formats as "50%".
                uiColumnValue1.Text = Format(item("hullFactor"), "##0%").Trim
                uiColumnValue1.ForeColor = item("hullColor")
                uiColumnValue2.Text = item("state")
                uiColumnValue2.ForeColor = item("stateColor")
                ' Each row's icon comes from that shield's own "sign" value.
                state2 = item("sign")
                'draw
                Paint_Group_Item(g, dx, dy, name, mForeColor, ui_draw.uiF_NORMAL, uiColumnsValues, state2, Nothing, True)
            Next
        End If
    End Sub
#End Region
End Class
