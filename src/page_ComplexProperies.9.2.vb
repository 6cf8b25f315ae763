' Paints the military, software, modification and storage sections of a ship's property page from
' nodes in mShipInfo onto the given Graphics. Each method takes a left offset dx and a vertical
' cursor dy passed by reference, so a caller can chain them and each section starts where the
' previous one ended. A section's collapsed state is read from mGroups under a fixed key and
' written back through SetGroup. The collapser item of each drawn caption is tagged with its group
' and added to mTrackedItems so a click can toggle it. Captions outside the visible clip are not
' drawn, but they still move dy, so the layout does not depend on scroll position.
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Math

Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

#Region "Declarations"

#End Region

#Region "Paint Ship"

    ''' <summary>
    ''' Returns without drawing or moving dy when there is no "military_status" node. Otherwise it
    ''' draws an outer caption and, when that caption is expanded, two subgroups for weapons and
    ''' turrets, each with its own collapse state.
    ''' </summary>
    Private Sub Paint_Ship_Weapons(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)

        ' check
        Dim section As xml_node = mShipInfo.Item("military_status")
        If section Is Nothing Then Return

        ' The same rectangle is reused for every caption, so each "dy +=" adds the height of the
        ' caption just laid out.
        Dim groupRect As New Rectangle
        Dim groupItem As uiTRACKED_ITEM = Nothing

        ' columns
        Dim propertyNameColumn As New uiGROUP_COLUMN(Languages.GetText("{1001,1}"), uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 0.5 - 3, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim valueNameColumn As New uiGROUP_COLUMN(Languages.GetText("{1001,12}"), uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim groupColumns() As uiGROUP_COLUMN = {propertyNameColumn, valueNameColumn}

        ' The row columns copy the header widths so values line up under the headers. The same two
        ' objects are reused for every weapon and turret row, and their text and colour are
        ' overwritten before each row is painted.
        Dim pHullColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, propertyNameColumn.Width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim pStateColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, valueNameColumn.Width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim groupItemColumns() As uiGROUP_COLUMN = {pHullColumn, pStateColumn}

        ' weapons
        Dim groupCollapsed As Boolean
        Dim groupName As String
        Dim groupText As String
        Dim groupIcon As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE

        ' A group seen for the first time starts collapsed. A stored state in mGroups overrides
        ' this default before SetGroup registers it again.
        groupCollapsed = True
        groupName = "ship_military"
        If mGroups.Contains(groupName) Then groupCollapsed = mGroups.Item(groupName).Collapsed()
        SetGroup(groupName, groupCollapsed, True)
        ' The caption runs from dx to 5 pixels short of the right edge of the visible area.
        groupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' Drawing and click registration happen only when the caption overlaps the visible clip,
        ' so an off-screen caption gets no tracked item.
        If Not RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty Then

            If section("sign") IsNot Nothing Then groupIcon = CType(section("sign"), uiSTYLES_STATE_ICON)
            ' Mixes the localized label with the section's amount and max, for example "(3/5)"
            ' when amount is 3 and max is 5.
            groupText = Languages.GetText("{1001,2663}") + " (" + section("amount").ToString + "/" + section("max").ToString + ")"

            ' No columns are passed here, so the column headers appear only on the weapons and
            ' turrets captions below.
            Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, groupText, Nothing, groupCollapsed, g, groupRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, groupIcon)
            For i As Integer = 0 To trackedItems.Length - 1
                groupItem = trackedItems(i)
                ' Only the collapser item is kept. Any other tracked items the caption returns are
                ' dropped.
                Select Case groupItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' The tag links the click target to its group object, so toggling changes
                        ' the same state that is read on the next paint.
                        groupItem.Tag = mGroups(groupName)
                        mTrackedItems.Add(groupItem, Nothing, Nothing, Nothing)
                End Select
            Next
        End If
        ' dy advances whether or not the caption was drawn. dx is indented one cell height for
        ' everything under the outer caption, including both subgroups.
        dy += groupRect.Height
        dx += uiSIZE_CELL_HEIGHT
        ' Reset to True after every caption, so Paint_Group_Item starts from the same flag value
        ' under each caption.
        mNextItemIsOdd = True

        ' weapons
        If Not groupCollapsed Then
            ' A missing weapons node skips only this subgroup. The turrets are still considered
            ' below.
            If section("weapons") IsNot Nothing Then

                Dim weaponsCollapsed As Boolean
                Dim weaponsName As String
                Dim weaponsText As String

                weaponsCollapsed = True
                weaponsName = "ship_military_weapons"
                If mGroups.Contains(weaponsName) Then weaponsCollapsed = mGroups.Item(weaponsName).Collapsed()
                SetGroup(weaponsName, weaponsCollapsed, True)
                groupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty Then

                    ' The icon is reset so the outer caption's sign does not carry over when
                    ' "weapons.sign" is absent.
                    groupIcon = uiSTYLES_STATE_ICON.NONE
                    If section("weapons.sign") IsNot Nothing Then groupIcon = CType(section("weapons.sign"), uiSTYLES_STATE_ICON)
                    ' The first number is the actual count of weapon child nodes, and the second
                    ' is the "weapons.max" value. For example, 2 nodes with a max of 4 gives
                    ' "(2/4)".
                    weaponsText = Languages.GetText("{20215,2401}") + " (" & section("weapons").Nodes.Count & "/" & section("weapons.max") & ")"

                    Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, weaponsText, groupColumns, weaponsCollapsed, g, groupRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, groupIcon)
                    For i As Integer = 0 To trackedItems.Length - 1
                        groupItem = trackedItems(i)
                        Select Case groupItem.Style
                            Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                                groupItem.Tag = mGroups(weaponsName)
                                mTrackedItems.Add(groupItem, Nothing, Nothing, Nothing)
                        End Select
                    Next
                End If
                dy += groupRect.Height
                mNextItemIsOdd = True

                If Not weaponsCollapsed Then
                    ' The rows never add to dy themselves, so row spacing depends on
                    ' Paint_Group_Item receiving dy. The "##0%" format multiplies by 100, so a
                    ' hullFactor of 0.85 becomes "85%", and Trim removes any padding.
                    For Each weapon As xml_node In section("weapons").Nodes
                        Dim name As String = weapon("name")
                        pHullColumn.Text = Format(weapon("hullFactor"), "##0%").Trim
                        pHullColumn.ForeColor = CType(weapon("hullColor"), Color)
                        pStateColumn.Text = weapon("state")
                        pStateColumn.ForeColor = CType(weapon("stateColor"), Color)
                        ' This overwrites the shared icon for each row. The turrets block resets
                        ' it before its own caption.
                        groupIcon = CType(weapon("sign"), uiSTYLES_STATE_ICON)
                        ' Rows sit one cell height further right than their subgroup caption.
                        Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, name, mForeColor, uiF_NORMAL, groupItemColumns, groupIcon)
                    Next
                End If
            End If

            ' turrets
            If section("turrets") IsNot Nothing Then

                Dim turretsCollapsed As Boolean
                Dim turretsName As String
                Dim turretsText As String

                turretsCollapsed = True
                turretsName = "ship_military_turrets"
                If mGroups.Contains(turretsName) Then turretsCollapsed = mGroups.Item(turretsName).Collapsed()
                SetGroup(turretsName, turretsCollapsed, True)
                groupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

                If Not RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty Then

                    ' Reset here too, so the last weapon row's sign does not become the turrets
                    ' caption icon.
                    groupIcon = uiSTYLES_STATE_ICON.NONE
                    If section("turrets.sign") IsNot Nothing Then groupIcon = CType(section("turrets.sign"), uiSTYLES_STATE_ICON)
                    turretsText = Languages.GetText("{20215,2301}") + " (" & section("turrets").Nodes.Count & "/" & section("turrets.max") & ")"

                    Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, turretsText, groupColumns, turretsCollapsed, g, groupRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, groupIcon)
                    For i As Integer = 0 To trackedItems.Length - 1
                        groupItem = trackedItems(i)
                        Select Case groupItem.Style
                            Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                                groupItem.Tag = mGroups(turretsName)
                                mTrackedItems.Add(groupItem, Nothing, Nothing, Nothing)
                        End Select
                    Next
                End If
                dy += groupRect.Height
                mNextItemIsOdd = True

                If Not turretsCollapsed Then
                    ' The same hull and state column objects used for weapons are refilled for
                    ' each turret.
                    For Each weapon As xml_node In section("turrets").Nodes
                        Dim name As String = weapon("name")
                        pHullColumn.Text = Format(weapon("hullFactor"), "##0%").Trim
                        pHullColumn.ForeColor = CType(weapon("hullColor"), Color)
                        pStateColumn.Text = weapon("state")
                        pStateColumn.ForeColor = CType(weapon("stateColor"), Color)
                        groupIcon = CType(weapon("sign"), uiSTYLES_STATE_ICON)
                        Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, name, mForeColor, uiF_NORMAL, groupItemColumns, groupIcon)
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws a one-level group whose caption shows how many child nodes the software section has.
    ''' Each expanded row shows only a name, with no columns or icon. An empty section still draws
    ''' its caption with "(0)".
    ''' </summary>
    Private Sub Paint_Ship_Software(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)

        ' check
        Dim section As xml_node = mShipInfo.Item("software")
        If section Is Nothing Then Return

        Dim groupRect As New Rectangle
        Dim groupItem As uiTRACKED_ITEM = Nothing

        Dim groupCollapsed As Boolean
        Dim groupName As String
        Dim groupText As String
        Dim groupIcon As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE

        groupCollapsed = True
        groupName = "ship_software"
        If mGroups.Contains(groupName) Then groupCollapsed = mGroups.Item(groupName).Collapsed()
        SetGroup(groupName, groupCollapsed, True)
        groupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty Then

            If section("sign") IsNot Nothing Then groupIcon = CType(section("sign"), uiSTYLES_STATE_ICON)
            groupText = Languages.GetText("{20215,2101}") + " (" & section.Nodes.Count & ")"

            Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, groupText, Nothing, groupCollapsed, g, groupRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, groupIcon)
            For i As Integer = 0 To trackedItems.Length - 1
                groupItem = trackedItems(i)
                Select Case groupItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        groupItem.Tag = mGroups(groupName)
                        mTrackedItems.Add(groupItem, Nothing, Nothing, Nothing)
                End Select
            Next
        End If
        dy += groupRect.Height
        ' The indent is applied to dx here, so rows are drawn at dx directly rather than at an
        ' offset like the weapon rows.
        dx += uiSIZE_CELL_HEIGHT
        mNextItemIsOdd = True

        If Not groupCollapsed Then
            For Each software As xml_node In section.Nodes
                Dim name As String = software("name")
                Paint_Group_Item(g, dx, dy, name, mForeColor, uiF_NORMAL, Nothing, uiSTYLES_STATE_ICON.NONE)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns when the section is missing or has no children. When expanded, it draws one bold row
    ''' per modification group, followed by one row per member of that group at a deeper indent.
    ''' </summary>
    Private Sub Paint_Ship_Modifications(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)

        ' check
        Dim section As xml_node = mShipInfo.Item("modifications")
        If section Is Nothing OrElse section.Nodes.Count = 0 Then Return

        Dim groupItem As uiTRACKED_ITEM = Nothing

        ' columns
        Dim groupRect As New Rectangle
        Dim valueNameColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim groupColumns() As uiGROUP_COLUMN = {valueNameColumn}

        Dim groupCollapsed As Boolean
        Dim groupName As String
        Dim groupText As String

        groupCollapsed = True
        groupName = "ship_modifications"
        If mGroups.Contains(groupName) Then groupCollapsed = mGroups.Item(groupName).Collapsed()
        SetGroup(groupName, groupCollapsed, True)
        groupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty Then
            groupText = Languages.GetText("{1001,8031}") + " (" & section.Nodes.Count & ")"
            ' The caption has no column headers and no state icon, unlike the other sections.
            Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, groupText, Nothing, groupCollapsed, g, groupRect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE)
            For i As Integer = 0 To trackedItems.Length - 1
                groupItem = trackedItems(i)
                Select Case groupItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        groupItem.Tag = mGroups(groupName)
                        mTrackedItems.Add(groupItem, Nothing, Nothing, Nothing)
                End Select
            Next
        End If
        ' dx is not indented here. The row calls below add one and two cell heights instead.
        dy += groupRect.Height
        mNextItemIsOdd = True

        If Not groupCollapsed Then
            For Each group As xml_node In section.Nodes

                ' group name
                valueNameColumn.Text = group("name")
                valueNameColumn.ForeColor = CType(group("color"), Color)
                valueNameColumn.Font = uiF_BOLD
                ' The row label is the node's "group" value followed by a colon, drawn in bold.
                Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, group("group") & ":", mForeColor, uiF_BOLD, groupColumns, uiSTYLES_STATE_ICON.NONE)

                For Each shipNode As xml_node In group.Nodes

                    ' The font is reset to normal for each member and switched to bold only when
                    ' "main" equals 1.
                    valueNameColumn.Font = uiF_NORMAL
                    If shipNode("main") = 1 Then valueNameColumn.Font = uiF_BOLD

                    valueNameColumn.ForeColor = CType(shipNode("valueColor"), Color)
                    ' The value is read from the "value" attribute through GetStrValue rather than
                    ' through the node's default indexer.
                    valueNameColumn.Text = shipNode.Attributes("value").GetStrValue
                    Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT * 2, dy, shipNode("name"), mForeColor, valueNameColumn.Font, groupColumns, uiSTYLES_STATE_ICON.NONE)

                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns when there is no storage node or its volume is 0. That guard also keeps the division
    ''' by volume below from dividing by zero.
    ''' </summary>
    Private Sub Paint_Ship_Storage(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)

        ' check
        Dim section As xml_node = mShipInfo.Item("storage")
        If section Is Nothing OrElse section("volume") = 0 Then Return

        Dim groupItem As uiTRACKED_ITEM = Nothing

        ' columns
        Dim groupRect As New Rectangle
        ' The summary row uses the group background colour and the cargo rows use the normal
        ' background, so each row type needs its own one-column set.
        Dim valueNameColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim groupColumns() As uiGROUP_COLUMN = {valueNameColumn}
        Dim subNameColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim subGroupColumns() As uiGROUP_COLUMN = {subNameColumn}

        Dim groupCollapsed As Boolean
        Dim groupName As String

        groupCollapsed = True
        groupName = "ship_storage"
        If mGroups.Contains(groupName) Then groupCollapsed = mGroups.Item(groupName).Collapsed()
        SetGroup(groupName, groupCollapsed, True)
        groupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, groupRect).IsEmpty Then
            Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,1400}"), Nothing, groupCollapsed, g, groupRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE)
            For i As Integer = 0 To trackedItems.Length - 1
                groupItem = trackedItems(i)
                Select Case groupItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        groupItem.Tag = mGroups(groupName)
                        mTrackedItems.Add(groupItem, Nothing, Nothing, Nothing)
                End Select
            Next
        End If
        dy += groupRect.Height
        mNextItemIsOdd = True

        If Not groupCollapsed Then

            ' The spaces in the format are literal group separators, and Trim drops leading
            ' padding. For example, filled 1234567 and volume 2000000 gives "1 234 567/2 000 000"
            ' followed by the localized unit text. Val turns the filled value into a number first.
            Dim volumeText As String = Format(Val(section("filled")), "### ### ### ### ##0").Trim + "/" + Format(section("volume"), "### ### ### ### ##0").Trim + Languages.GetText(" {1001,110}")
            ' With the numbers above, 1234567 / 2000000 gives about 0.617.
            Dim fillPercent As Single = Val(section("filled")) / section("volume")
            Dim name As String = section("name")

            ' ware
            valueNameColumn.Text = volumeText
            ' The summary row's text colour comes from ui_WareTransportColor applied to the
            ' "cargo" value. The cargo rows below reuse that same colour.
            Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, name, ui_WareTransportColor(CStr(section("cargo"))), uiF_BOLD, groupColumns, uiSTYLES_STATE_ICON.NONE)

            ' cargo
            If section.Nodes.Count > 0 Then

                For Each wareInfo As xml_node In section.Nodes
                    ' Each ware amount uses the same digit grouping as the volume text, so 4500
                    ' becomes "4 500".
                    subNameColumn.Text = Format(wareInfo("amount"), "### ### ### ### ##0").Trim
                    Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT * 2, dy, wareInfo("name"), ui_WareTransportColor(CStr(section("cargo"))), uiF_NORMAL, subGroupColumns, uiSTYLES_STATE_ICON.NONE)
                Next
            End If
        End If

    End Sub

#End Region

End Class
