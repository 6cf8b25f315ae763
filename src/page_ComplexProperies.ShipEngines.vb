' Draws three collapsible sections of a ship's details page (engines, thrusters and shields), each
' from a status child of mShipInfo whose child nodes become rows. Each method follows the same
' path: build a two-column header and matching row cells, read the section's collapsed flag from
' mGroups and pass it to SetGroup, draw a caption with an item count when it is on screen, then
' draw one row per child node if the section is expanded. dy is passed by reference and comes back
' advanced by at least the caption height, and it is handed on to Paint_Group_Item for the rows.
' The methods share mGroups, mTrackedItems and the row-parity flag mNextItemIsOdd with the rest of
' the page.
Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

#Region "Paint Ship Details"
    ''' <summary>
    ''' The data comes from the field mShipInfo, not from the ship argument; when it has no
    ''' engines_status node the method returns before drawing, and dy is left unchanged, so an
    ''' absent section takes up no vertical space.
    ''' </summary>
    Private Sub Paint_Ship_Engines(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        Dim mShip As xml_node = mShipInfo
        Dim e As xml_node = mShipInfo("engines_status")
        If e Is Nothing Then Return

        Dim uiG As Rectangle
        Dim uiT As uiTRACKED_ITEM = Nothing
        Dim uiC As uiGROUP_COLUMN ' column definitions
        Dim uiT1 As uiGROUP_COLUMN
        Dim uiT0() As uiGROUP_COLUMN
        Dim uiC1 As uiGROUP_COLUMN
        Dim uiC2 As uiGROUP_COLUMN
        Dim uiC0() As uiGROUP_COLUMN
        Dim uiSigni As uiSTYLES_STATE_ICON

        ' The header has a narrow column of half a cell width minus 3 and a wide one of two cell
        ' widths; with a cell width of 100 they come to 47 and 200.
        uiC = New uiGROUP_COLUMN(Languages.GetText("{1001,1}"),
                                uiF_NORMAL,
                                uiSF_CENTER,
                                mGroupBackColor,
                                mForeColor,
                                uiSIZE_CELL_WIDTH * 0.5 - 3)
        uiT1 = New uiGROUP_COLUMN(Languages.GetText("{1001,12}"),
                                uiF_NORMAL,
                                uiSF_CENTER,
                                mGroupBackColor,
                                mForeColor,
                                uiSIZE_CELL_WIDTH * 2)
        uiT0 = New uiGROUP_COLUMN() {uiC, uiT1}
        '' draw cells as spacer header
        uiC1 = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiC.Width)
        uiC2 = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiT1.Width)
        uiC0 = New uiGROUP_COLUMN() {uiC1, uiC2}
        uiSigni = uiSTYLES_STATE_ICON.NONE
        '' caption's properties
        Dim uiOpen As Boolean = True
        Dim uiGroupName As String = "ship_engines"
        ' uiOpen starts True and, when the group is known, takes its Collapsed flag, so True here
        ' means the rows are hidden; a group not yet in mGroups shows only its caption on this
        ' pass.
        If mGroups.Contains(uiGroupName) Then uiOpen = mGroups(uiGroupName).Collapsed
        SetGroup(uiGroupName, uiOpen, True)
        '' draw the GroupCaption item 
        uiG = uiGetRectangle(dx,
                             dy,
                             g.VisibleClipBounds.Width - dx - 5,
                             uiSIZE_GROUP_HEIGHT)
        ' The caption is drawn and tracked only when its rectangle overlaps the visible clip area,
        ' yet dy advances by the caption height either way, so a section scrolled out of view
        ' keeps its place in the layout.
        If Not RectangleF.Intersect(g.VisibleClipBounds, uiG).IsEmpty Then

            '' here is something interesting ... 
            If e("sign") IsNot Nothing Then
                ' The section-level icon is optional; without a sign entry the caption keeps NONE.
                uiSigni = CInt(e("sign"))
            End If
            '' create the item
            Dim uiCap As String = Languages.GetText("{20215,1801}") & " (" & e.Nodes.Count & "/" & e("max").ToString & ")"
            ' uiCap appends the number of child nodes and the node's max value, e.g. 3 children
            ' and a max of 4 give "(3/4)"; max is read whenever the caption is visible, so the
            ' status node is expected to carry it.
            Dim uiCT As uiTRACKED_ITEM() = uiDraw_GroupCaption(True, uiCap, uiT0, uiOpen, g, uiG, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSigni)
            '' handle tracking
            For Each uiT In uiCT
                ' Only the collapser entry is kept. It is tagged with this group's mGroups entry
                ' so the tracked item refers back to its group, and every other returned style is
                ' dropped.
                Select Case uiT.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        uiT.Tag = mGroups(uiGroupName)
                        mTrackedItems.Add(uiT)
                End Select
            Next
        End If

        '' update dy - the next item must be drawn below the GroupItem
        dy += uiG.Height
        '' update dx - the next item's details must be alight with the factionIcon 
        dx += uiSIZE_CELL_HEIGHT
        '' reset sign 
        mNextItemIsOdd = True

        '' drawing properies
        If Not uiOpen Then
            ' Each child node becomes one row: its name as the caption, hull factor and state in
            ' the two cells, and its sign as the row icon. dx was moved one cell height to the
            ' right above, and because dx is ByVal that indent does not reach the caller.
            For Each uiShip As xml_node In e.Nodes
                Dim uiGroupItemCaption As String = uiShip("name")
                '' we want a hull-factor with a defined decimal-length ..
                uiC1.Text = Format(uiShip("hullFactor"), "##0%").Trim
                uiC1.ForeColor = uiShip("hullColor")
                uiC2.Text = uiShip("state")
                uiC2.ForeColor = uiShip("stateColor")
                ' Unlike the caption's sign, each row's sign is converted without a presence
                ' check.
                uiSigni = CInt(uiShip("sign"))
                '' just render the items .. if one of them is tracked, we'll know about it (hopefully)
                Paint_Group_Item(g, dx, dy, uiGroupItemCaption, mForeColor, uiF_NORMAL, uiC0, uiSigni)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Same steps as Paint_Ship_Engines, driven by the thruster_status node under the group name
    ''' ship_thruster with its own caption text; a missing node again leaves dy unchanged.
    ''' </summary>
    Private Sub Paint_Ship_Thruster(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        Dim mShip As xml_node = mShipInfo
        Dim e As xml_node = mShipInfo("thruster_status")
        If e Is Nothing Then Return

        Dim uiG As Rectangle
        Dim uiT As uiTRACKED_ITEM = Nothing
        Dim uiC As uiGROUP_COLUMN ' column definitions
        Dim uiT1 As uiGROUP_COLUMN
        Dim uiT0() As uiGROUP_COLUMN
        Dim uiC1 As uiGROUP_COLUMN
        Dim uiC2 As uiGROUP_COLUMN
        Dim uiC0() As uiGROUP_COLUMN
        Dim uiSigni As uiSTYLES_STATE_ICON

        uiC = New uiGROUP_COLUMN(Languages.GetText("{1001,1}"),
                                uiF_NORMAL,
                                uiSF_CENTER,
                                mGroupBackColor,
                                mForeColor,
                                uiSIZE_CELL_WIDTH * 0.5 - 3)
        uiT1 = New uiGROUP_COLUMN(Languages.GetText("{1001,12}"),
                                uiF_NORMAL,
                                uiSF_CENTER,
                                mGroupBackColor,
                                mForeColor,
                                uiSIZE_CELL_WIDTH * 2)
        uiT0 = New uiGROUP_COLUMN() {uiC, uiT1}
        '' draw cells as spacer header
        uiC1 = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiC.Width)
        uiC2 = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiT1.Width)
        uiC0 = New uiGROUP_COLUMN() {uiC1, uiC2}
        uiSigni = uiSTYLES_STATE_ICON.NONE
        '' caption's properties
        Dim uiOpen As Boolean = True
        Dim uiGroupName As String = "ship_thruster"
        ' Collapsed state is keyed by group name, so thrusters open and close independently of
        ' engines and shields.
        If mGroups.Contains(uiGroupName) Then uiOpen = mGroups(uiGroupName).Collapsed
        SetGroup(uiGroupName, uiOpen, True)
        '' draw the GroupCaption item 
        uiG = uiGetRectangle(dx,
                             dy,
                             g.VisibleClipBounds.Width - dx - 5,
                             uiSIZE_GROUP_HEIGHT)
        ' Visibility gates only the drawing and tracking of the caption; the layout advance below
        ' still happens.
        If Not RectangleF.Intersect(g.VisibleClipBounds, uiG).IsEmpty Then

            '' here is something interesting ... 
            If e("sign") IsNot Nothing Then
                uiSigni = CInt(e("sign"))
            End If
            '' create the item
            Dim uiCap As String = Languages.GetText("{20215,2201}") & " (" & e.Nodes.Count & "/" & e("max").ToString & ")"
            ' The count in the caption is the number of thruster child nodes set against the
            ' node's max entry.
            Dim uiCT As uiTRACKED_ITEM() = uiDraw_GroupCaption(True, uiCap, uiT0, uiOpen, g, uiG, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSigni)
            '' handle tracking
            For Each uiT In uiCT
                Select Case uiT.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' This tag links the collapser to the ship_thruster group entry rather
                        ' than to the engines one.
                        uiT.Tag = mGroups(uiGroupName)
                        mTrackedItems.Add(uiT)
                End Select
            Next
        End If

        '' update dy - the next item must be drawn below the GroupItem
        dy += uiG.Height
        '' update dx - the next item's details must be alight with the factionIcon 
        dx += uiSIZE_CELL_HEIGHT
        '' reset sign 
        mNextItemIsOdd = True

        '' drawing properies
        If Not uiOpen Then
            For Each uiShip As xml_node In e.Nodes
                Dim uiGroupItemCaption As String = uiShip("name")
                '' we want a hull-factor with a defined decimal-length ..
                uiC1.Text = Format(uiShip("hullFactor"), "##0%").Trim
                uiC1.ForeColor = uiShip("hullColor")
                uiC2.Text = uiShip("state")
                uiC2.ForeColor = uiShip("stateColor")
                uiSigni = CInt(uiShip("sign"))
                '' just render the items .. if one of them is tracked, we'll know about it (hopefully)
                Paint_Group_Item(g, dx, dy, uiGroupItemCaption, mForeColor, uiF_NORMAL, uiC0, uiSigni)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Shield variant, reading shields_status under the group name ship_shields; its rows reuse the
    ''' hull and state columns, with the same header texts as the other two sections.
    ''' </summary>
    Private Sub Paint_Ship_Shields(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        Dim mShip As xml_node = mShipInfo
        Dim e As xml_node = mShipInfo("shields_status")
        If e Is Nothing Then Return

        Dim uiG As Rectangle
        Dim uiT As uiTRACKED_ITEM = Nothing
        Dim uiC As uiGROUP_COLUMN ' column definitions
        Dim uiT1 As uiGROUP_COLUMN
        Dim uiT0() As uiGROUP_COLUMN
        Dim uiC1 As uiGROUP_COLUMN
        Dim uiC2 As uiGROUP_COLUMN
        Dim uiC0() As uiGROUP_COLUMN
        Dim uiSigni As uiSTYLES_STATE_ICON

        uiC = New uiGROUP_COLUMN(Languages.GetText("{1001,1}"),
                                uiF_NORMAL,
                                uiSF_CENTER,
                                mGroupBackColor,
                                mForeColor,
                                uiSIZE_CELL_WIDTH * 0.5 - 3)
        uiT1 = New uiGROUP_COLUMN(Languages.GetText("{1001,12}"),
                                uiF_NORMAL,
                                uiSF_CENTER,
                                mGroupBackColor,
                                mForeColor,
                                uiSIZE_CELL_WIDTH * 2)
        uiT0 = New uiGROUP_COLUMN() {uiC, uiT1}
        '' draw cells as spacer header
        uiC1 = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiC.Width)
        uiC2 = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiT1.Width)
        uiC0 = New uiGROUP_COLUMN() {uiC1, uiC2}
        uiSigni = uiSTYLES_STATE_ICON.NONE
        '' caption's properties
        Dim uiOpen As Boolean = True
        Dim uiGroupName As String = "ship_shields"
        If mGroups.Contains(uiGroupName) Then uiOpen = mGroups(uiGroupName).Collapsed
        ' The flag passed here is the one just read, or True for a first-time group, with the same
        ' third argument as the other sections.
        SetGroup(uiGroupName, uiOpen, True)
        '' draw the GroupCaption item 
        uiG = uiGetRectangle(dx,
                             dy,
                             g.VisibleClipBounds.Width - dx - 5,
                             uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, uiG).IsEmpty Then

            '' here is something interesting ... 
            If e("sign") IsNot Nothing Then
                ' An optional sign on shields_status sets the caption icon; otherwise the icon
                ' stays NONE.
                uiSigni = CInt(e("sign"))
            End If
            '' create the item
            Dim uiCap As String = Languages.GetText("{20215,2001}") & " (" & e.Nodes.Count & "/" & e("max").ToString & ")"
            ' Only the caption text key and the node supplying the count differ from the engines
            ' and thruster captions.
            Dim uiCT As uiTRACKED_ITEM() = uiDraw_GroupCaption(True, uiCap, uiT0, uiOpen, g, uiG, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSigni)
            '' handle tracking
            For Each uiT In uiCT
                Select Case uiT.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        uiT.Tag = mGroups(uiGroupName)
                        ' Registering the collapser ties clicks on this caption to the
                        ' ship_shields entry in mGroups.
                        mTrackedItems.Add(uiT)
                End Select
            Next
        End If

        '' update dy - the next item must be drawn below the GroupItem
        dy += uiG.Height
        '' update dx - the next item's details must be alight with the factionIcon 
        dx += uiSIZE_CELL_HEIGHT
        '' reset sign 
        mNextItemIsOdd = True

        '' drawing properies
        If Not uiOpen Then
            ' Rows are painted in the order of the child nodes, each continuing from the dy handed
            ' to Paint_Group_Item, after the parity flag was reset above so that this section
            ' starts its own sequence.
            For Each uiShip As xml_node In e.Nodes
                Dim uiGroupItemCaption As String = uiShip("name")
                '' we want a hull-factor with a defined decimal-length ..
                uiC1.Text = Format(uiShip("hullFactor"), "##0%").Trim
                uiC1.ForeColor = uiShip("hullColor")
                uiC2.Text = uiShip("state")
                uiC2.ForeColor = uiShip("stateColor")
                ' Each shield row must carry a sign value for this conversion to the icon enum.
                uiSigni = CInt(uiShip("sign"))
                '' just render the items .. if one of them is tracked, we'll know about it (hopefully)
                Paint_Group_Item(g, dx, dy, uiGroupItemCaption, mForeColor, uiF_NORMAL, uiC0, uiSigni)
            Next
        End If

    End Sub
#End Region

End Class
