#Region "Option Statements"

Option Explicit On
Option Infer Off
Option Strict Off

#End Region ' Option Statements

Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

    ' ========================================================================
    ' ============================ Private variables =========================

#Region "Private Variables"
#Region "Paint Page"
#Region "Ship"
#Region "Variables"

#End Region ' Variables

#Region "Painting"
#Region "Ship Military"

    ''' <summary>
    ''' Lays out the military section: a top caption showing amount/max, then optional weapons and
    ''' turrets subgroups. Each subgroup has its own collapsed state, and its rows show a
    ''' hull-factor column and a state column. Returns without drawing or moving dy when mShipInfo
    ''' has no military_status node. Everything after the top caption is skipped while that caption
    ''' is collapsed, so dy then grows by exactly one group height.
    ''' </summary>
    Private Sub Paint_Ship_Weapons(
                ByVal g As Graphics,
                ByVal dx As Integer,
                ByRef dy As Integer,
                ByVal ship As xml_node
            )
        Dim military_status As xml_node = mShipInfo.Item("military_status")
        If (military_status Is Nothing) Then Return

        Dim group_rect As Rectangle

        Dim tracked_item As uiTRACKED_ITEM
        tracked_item = Nothing

        ' Header columns for the subgroup captions. The hull column is half a cell wide minus 3
        ' and the state column is two cells wide.
        Dim captionColumnHullFactor As uiGROUP_COLUMN = New uiGROUP_COLUMN(
                    Languages.GetText("{1001,1}"),
                    uiF_NORMAL,
                    uiSF_CENTER,
                    mGroupBackColor,
                    mForeColor,
                    uiSIZE_CELL_WIDTH * 0.5 - 3,
                    uiSTYLES_STATE_ICON.NONE,
                    Nothing,
                    Nothing
                )
        Dim captionColumnOFF As uiGROUP_COLUMN = New uiGROUP_COLUMN(
                    Languages.GetText("{1001,12}"),
                    uiF_NORMAL,
                    uiSF_CENTER,
                    mGroupBackColor,
                    mForeColor,
                    uiSIZE_CELL_WIDTH * 2,
                    uiSTYLES_STATE_ICON.NONE,
                    Nothing,
                    Nothing
                )
        Dim group_columns() As uiGROUP_COLUMN = {captionColumnHullFactor, captionColumnOFF}

        ' Row-level columns copy their width from the matching header column, so each row's values
        ' sit directly under the header captions. These two objects are reused for every row, with
        ' only their text and colour overwritten.
        Dim groupColumnHullFactor As uiGROUP_COLUMN = New uiGROUP_COLUMN(
                    "",
                    uiF_BOLD,
                    uiSF_RIGHT,
                    mBackColor,
                    mForeColor,
                    captionColumnHullFactor.Width,
                    uiSTYLES_STATE_ICON.NONE,
                    Nothing,
                    Nothing
                )
        Dim groupColumnOff As uiGROUP_COLUMN = New uiGROUP_COLUMN(
                    "",
                    uiF_BOLD,
                    uiSF_RIGHT,
                    mBackColor,
                    mForeColor,
                    captionColumnOFF.Width,
                    uiSTYLES_STATE_ICON.NONE,
                    Nothing,
                    Nothing
                )
        Dim group_column() As uiGROUP_COLUMN = {groupColumnHullFactor, groupColumnOff}
        Dim sign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE

        ' A group never seen before defaults to collapsed, so a new section first shows only its
        ' caption.
        Dim group_collapsed As Boolean = True
        Dim group As String = "ship_military"
        If mGroups.Contains(group) Then
            group_collapsed = CType(mGroups.Item(group).Collapsed, Boolean)
        End If
        ' SetGroup runs on every paint, whether or not the caption is visible, so collapsed state
        ' stays consistent across scrolling.
        SetGroup(group, group_collapsed, True)

        ' Caption width runs from the current indent to 5 pixels short of the visible clip's right
        ' edge, so deeper indents get narrower bars.
        group_rect = uiGetRectangle(
                    dx,
                    dy,
                    g.VisibleClipBounds.Width - dx - 5,
                    uiSIZE_GROUP_HEIGHT
                )
        ' Only captions that meet the visible clip are drawn and given hit targets. dy still
        ' advances below either way, so rows further down keep the same positions when this one is
        ' scrolled off.
        If Not RectangleF.Intersect(g.VisibleClipBounds, group_rect).IsEmpty Then
            ' sign is optional on the node; without it the caption keeps the NONE icon.
            If Not (military_status.Item("sign") Is Nothing) Then
                sign = CType(military_status.Item("sign"), uiSTYLES_STATE_ICON)
            End If
            ' Caption reads like "<label> (amount/max)", e.g. 3 of 4 slots filled gives "(3/4)".
            ' Both amount and max must be present, since ToString is called on them directly.
            Dim caption As String = Languages.GetText("{1001,2663}") _
                                  + " (" + military_status.Item("amount").ToString _
                                  + "/" + military_status.Item("max").ToString + ")"
            Dim tracked_items() As uiTRACKED_ITEM = uiDraw_GroupCaption(
                        True,
                        caption,
                        Nothing,
                        group_collapsed,
                        g,
                        group_rect,
                        uiF_BOLD,
                        mGroupBackColor,
                        mForeColor,
                        False,
                        True,
                        Nothing,
                        False,
                        False,
                        False,
                        sign,
                        Nothing,
                        Nothing
                    )
            ' Only the collapser part of the caption becomes a hit target, tagged with its group
            ' entry so a click can find which group to toggle.
            For Each tracked_item In tracked_items
                Select Case tracked_item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tracked_item.Tag = mGroups.Item(group)
                        mTrackedItems.Add(tracked_item)
                End Select
            Next
        End If
        ' The caption's height is added to the caller's cursor through ByRef dy. dx is ByVal, so
        ' the extra indent below only affects this call.
        dy += group_rect.Height
        dx += uiSIZE_CELL_HEIGHT
        ' Each new caption restarts the odd/even row alternation, so the first row under it always
        ' starts with the same shading.
        mNextItemIsOdd = True

        ' Collapsed: the caption has been drawn and counted in dy, and nothing below it is laid
        ' out.
        If group_collapsed Then Return

        ' Weapons and turrets are independent: either may be absent, and collapsing one does not
        ' hide the other.
        If Not (military_status.Item("weapons") Is Nothing) Then

            Dim group_collapsed__core As Boolean = True
            Dim group__core As String = "ship_military_weapons"
            If mGroups.Contains(group__core) Then
                group_collapsed__core = CType(mGroups.Item(group__core).Collapsed, Boolean)
            End If
            SetGroup(group__core, group_collapsed__core, True)
            group_rect = uiGetRectangle(
                        dx,
                        dy,
                        g.VisibleClipBounds.Width - dx - 5,
                        uiSIZE_GROUP_HEIGHT
                    )
            If Not RectangleF.Intersect(g.VisibleClipBounds, group_rect).IsEmpty Then
                ' sign is reset so the weapons caption cannot inherit the icon from the top
                ' caption.
                sign = uiSTYLES_STATE_ICON.NONE
                If Not (military_status.Item("weapons.sign") Is Nothing) Then
                    sign = CType(military_status.Item("weapons.sign"), uiSTYLES_STATE_ICON)
                End If
                ' The count is the number of weapon child nodes, while the maximum comes from the
                ' separate "weapons.max" key on military_status, e.g. "(2/6)".
                Dim caption As String = Languages.GetText("{20215,2401}") & " (" _
                                      & military_status.Item("weapons").Nodes.Count & "/" & military_status.Item("weapons.max") & ")"
                ' Unlike the top caption, this caption carries the header columns, so the hull and
                ' state column titles appear on the subgroup bar.
                Dim tracked_items() As uiTRACKED_ITEM = uiDraw_GroupCaption(
                            True,
                            caption,
                            group_columns,
                            group_collapsed__core,
                            g,
                            group_rect,
                            uiF_BOLD,
                            mGroupBackColor,
                            mForeColor,
                            False,
                            True,
                            Nothing,
                            False,
                            False,
                            False,
                            sign,
                            Nothing,
                            Nothing
                        )
                For Each tracked_item In tracked_items
                    Select Case tracked_item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            tracked_item.Tag = mGroups.Item(group__core)
                            mTrackedItems.Add(tracked_item)
                    End Select
                Next
            End If
            dy += group_rect.Height
            mNextItemIsOdd = True

            If Not group_collapsed__core Then

                ' The loop never changes dy itself; each row is placed by Paint_Group_Item from
                ' the dy it receives.
                For Each xnWeapon As xml_node In military_status.Item("weapons").Nodes
                    Dim s As String = CType(xnWeapon.Item("name"), String)

                    ' The % format multiplies by 100: a hullFactor of 0.85 renders as "85%", 1 as
                    ' "100%", and 0 as "0%". Trim removes padding around the result.
                    groupColumnHullFactor.Text = Format(xnWeapon.Item("hullFactor"), "##0%").Trim
                    groupColumnHullFactor.ForeColor = CType(xnWeapon.Item("hullColor"), Color)
                    groupColumnOff.Text = CType(xnWeapon.Item("state"), String)
                    groupColumnOff.ForeColor = CType(xnWeapon.Item("stateColor"), Color)
                    ' Each row takes its own icon from its node, replacing whatever the caption
                    ' used.
                    sign = CType(xnWeapon.Item("sign"), uiSTYLES_STATE_ICON)

                    ' Rows sit one cell further in than the subgroup caption, which is already one
                    ' cell in from the section caption.
                    Paint_Group_Item(g,
                                dx + uiSIZE_CELL_HEIGHT, dy, s, mForeColor, uiF_NORMAL, group_column, sign, Nothing, True)
                Next

            End If

        End If

        ' Same layout as the weapons block, driven by the turrets node and its "turrets.sign" and
        ' "turrets.max" keys.
        If Not (military_status.Item("turrets") Is Nothing) Then

            Dim group_collapsed__core As Boolean = True
            Dim group__core As String = "ship_military_turrets"
            If mGroups.Contains(group__core) Then
                group_collapsed__core = CType(mGroups.Item(group__core).Collapsed, Boolean)
            End If
            SetGroup(group__core, group_collapsed__core, True)
            group_rect = uiGetRectangle(
                        dx,
                        dy,
                        g.VisibleClipBounds.Width - dx - 5,
                        uiSIZE_GROUP_HEIGHT
                    )
            If Not RectangleF.Intersect(g.VisibleClipBounds, group_rect).IsEmpty Then
                ' Reset so the turrets caption does not carry over the last weapon row's icon.
                sign = uiSTYLES_STATE_ICON.NONE
                If Not (military_status.Item("turrets.sign") Is Nothing) Then
                    sign = CType(military_status.Item("turrets.sign"), uiSTYLES_STATE_ICON)
                End If
                Dim caption As String = Languages.GetText("{20215,2301}") & " (" _
                                      & military_status.Item("turrets").Nodes.Count & "/" & military_status.Item("turrets.max") & ")"
                Dim tracked_items() As uiTRACKED_ITEM = uiDraw_GroupCaption(
                            True,
                            caption,
                            group_columns,
                            group_collapsed__core,
                            g,
                            group_rect,
                            uiF_BOLD,
                            mGroupBackColor,
                            mForeColor,
                            False,
                            True,
                            Nothing,
                            False,
                            False,
                            False,
                            sign,
                            Nothing,
                            Nothing
                        )
                For Each tracked_item In tracked_items
                    Select Case tracked_item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            tracked_item.Tag = mGroups.Item(group__core)
                            mTrackedItems.Add(tracked_item)
                    End Select
                Next
            End If
            dy += group_rect.Height
            mNextItemIsOdd = True

            If Not group_collapsed__core Then

                For Each xnTurret As xml_node In military_status.Item("turrets").Nodes
                    Dim s As String = CType(xnTurret.Item("name"), String)

                    ' The row columns are the same objects used for weapons, so every field is
                    ' overwritten per turret before painting.
                    groupColumnHullFactor.Text = Format(xnTurret.Item("hullFactor"), "##0%").Trim
                    groupColumnHullFactor.ForeColor = CType(xnTurret.Item("hullColor"), Color)
                    groupColumnOff.Text = CType(xnTurret.Item("state"), String)
                    groupColumnOff.ForeColor = CType(xnTurret.Item("stateColor"), Color)
                    sign = CType(xnTurret.Item("sign"), uiSTYLES_STATE_ICON)

                    Paint_Group_Item(g,
                                dx + uiSIZE_CELL_HEIGHT, dy, s, mForeColor, uiF_NORMAL, group_column, sign, Nothing, True)

                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Lays out the software section: one caption counting the software entries, then one plain row
    ''' per entry with no extra columns and no icon. Returns without drawing when mShipInfo has no
    ''' software node, and draws only the caption while collapsed.
    ''' </summary>
    Private Sub Paint_Ship_Software(
                ByVal g As Graphics,
                ByVal dx As Integer,
                ByRef dy As Integer,
                ByVal ship As xml_node
            )
        Dim software As xml_node = mShipInfo.Item("software")
        If software Is Nothing Then Return

        Dim group_rect As Rectangle

        Dim tracked_item As uiTRACKED_ITEM
        tracked_item = Nothing

        Dim sign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE

        Dim group_collapsed As Boolean = True
        Dim group As String = "ship_software"
        If mGroups.Contains(group) Then
            group_collapsed = CType(mGroups.Item(group).Collapsed, Boolean)
        End If
        SetGroup(group, group_collapsed, True)

        group_rect = uiGetRectangle(
                    dx,
                    dy,
                    g.VisibleClipBounds.Width - dx - 5,
                    uiSIZE_GROUP_HEIGHT
                )
        If Not RectangleF.Intersect(g.VisibleClipBounds, group_rect).IsEmpty Then
            If Not (software.Item("sign") Is Nothing) Then
                sign = CType(software.Item("sign"), uiSTYLES_STATE_ICON)
            End If
            ' The count is the number of direct child nodes, e.g. three installed programs gives
            ' "(3)".
            Dim caption As String = Languages.GetText("{20215,2101}") _
                        + " (" + CStr(software.Nodes.Count) + ")"
            Dim tracked_items() As uiTRACKED_ITEM = uiDraw_GroupCaption(
                        True,
                        caption,
                        Nothing,
                        group_collapsed,
                        g,
                        group_rect,
                        uiF_BOLD,
                        mGroupBackColor,
                        mForeColor,
                        False,
                        True,
                        Nothing,
                        False,
                        False,
                        False,
                        sign,
                        Nothing,
                        Nothing
                    )
            For Each tracked_item In tracked_items
                Select Case tracked_item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tracked_item.Tag = mGroups.Item(group)
                        mTrackedItems.Add(tracked_item)
                End Select
            Next
        End If
        dy += group_rect.Height
        ' Rows below this caption are indented by one cell height; dx is ByVal, so the caller's
        ' indent is unchanged.
        dx += uiSIZE_CELL_HEIGHT
        mNextItemIsOdd = True

        If group_collapsed Then Return

        ' Each child node is expected to carry a name, which becomes the row text as it stands.
        For Each xn As xml_node In software.Nodes
            Dim s As String = CType(xn.Item("name"), String)

            Paint_Group_Item(g,
                                dx, dy, s, mForeColor, uiF_NORMAL, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, True)

        Next


    End Sub
    ''' <summary>
    ''' Lays out installed modifications. Plain entries are drawn first as one row each. Entries
    ''' wrapped in "group" nodes are then drawn under fixed category sub-headings in the order
    ''' chassis, engines, weapons, turrets. Each drawn modification's right-hand column becomes a
    ''' Modification hit target with a tooltip, tagged with the node it describes. The method
    ''' returns without drawing anything when the node is missing or has no children.
    ''' </summary>
    Private Sub Paint_Ship_Modifications(
                ByVal g As Graphics,
                ByVal dx As Integer,
                ByRef dy As Integer,
                ByVal ship As xml_node
            )
        Dim modifications As xml_node = mShipInfo.Item("modifications")
        If modifications Is Nothing OrElse modifications.Nodes.Count = 0 Then Return

        Dim tracked_items() As uiTRACKED_ITEM = Nothing
        Dim tracked_item As uiTRACKED_ITEM = Nothing
        Dim group_rect As Rectangle

        ' This single right-aligned column, two cells wide, is reused for every modification row.
        ' Its text and colour are reassigned before each Paint_Group_Item call.
        Dim captionColumn As uiGROUP_COLUMN = New uiGROUP_COLUMN(
                    "",
                    uiF_BOLD,
                    uiSF_RIGHT,
                    mBackColor,
                    mForeColor,
                    uiSIZE_CELL_WIDTH * 2,
                    uiSTYLES_STATE_ICON.NONE,
                    Nothing,
                    Nothing
                )
        Dim group_columns() As uiGROUP_COLUMN = {captionColumn}

        Dim group_collapsed As Boolean = True
        Dim group As String = "ship_modifications"
        If mGroups.Contains(group) Then
            group_collapsed = CType(mGroups.Item(group).Collapsed, Boolean)
        End If
        SetGroup(group, group_collapsed, True)

        ' Unlike the other sections, dx is not increased after this caption; rows add
        ' uiSIZE_CELL_HEIGHT to dx explicitly instead.
        group_rect = uiGetRectangle(
                    dx,
                    dy,
                    g.VisibleClipBounds.Width - dx - 5,
                    uiSIZE_GROUP_HEIGHT
                )
        If Not RectangleF.Intersect(g.VisibleClipBounds, group_rect).IsEmpty Then
            ' The caption count flattens one level: a "group" node counts its children, and any
            ' other node counts as one. For example, one group with 3 children plus 2 plain
            ' entries gives "(5)".
            Dim count_ As Integer = 0
            For Each elem As xml_node In modifications.Nodes
                If elem.Name = "group" Then
                    count_ += elem.Nodes.Count
                Else
                    count_ += 1
                End If
            Next
            Dim caption As String = Languages.GetText("{1001,8031}") _
                        & " (" & CStr(count_) & ")"
            tracked_items = uiDraw_GroupCaption(
                        True,
                        caption,
                        Nothing,
                        group_collapsed,
                        g,
                        group_rect,
                        uiF_BOLD,
                        mGroupBackColor,
                        mForeColor,
                        False,
                        False,
                        Nothing,
                        False,
                        False,
                        False,
                        uiSTYLES_STATE_ICON.NONE,
                        Nothing,
                        Nothing
                    )
            For Each tracked_item In tracked_items
                Select Case tracked_item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tracked_item.Tag = mGroups.Item(group)
                        mTrackedItems.Add(tracked_item)
                End Select
            Next
        End If
        dy += group_rect.Height
        mNextItemIsOdd = True

        ' Collapsed: only the caption has been drawn and counted in dy.
        If group_collapsed Then Return


        ' Modification group(s)
        Dim type_chassis As New Collection
        Dim type_weapons As New Collection
        Dim type_turrets As New Collection
        Dim type_engines As New Collection

        ' First pass over the children. Group nodes are only sorted into their category for the
        ' second pass. A group whose tag matches none of the four categories is dropped from the
        ' display, and a duplicate tag simply appears twice in its collection.
        For Each xn As xml_node In modifications.Nodes
            If xn.Name = "group" Then
                If xn.Item("tag") = "turrets" Then type_turrets.Add(xn)
                If xn.Item("tag") = "weapons" Then type_weapons.Add(xn)
                If xn.Item("tag") = "engines" Then type_engines.Add(xn)
                If xn.Item("tag") = "chassis" Then type_chassis.Add(xn)
            Else
                ' The text handed to GetText is mkName and name joined by a space. The result
                ' fills the right column, while the row label is the localized group value.
                captionColumn.Text = Languages.GetText(xn.Item("mkName") & " " & xn.Item("name"))
                captionColumn.ForeColor = CType(xn.Item("nameColor"), Color)
                tracked_items = Paint_Group_Item(g,
                            dx + uiSIZE_CELL_HEIGHT, dy, Languages.GetText(CType(xn.Item("group"), String)), mForeColor, uiF_NORMAL, group_columns, uiSTYLES_STATE_ICON.NONE, Nothing, True
                        )
                ' Paint_Group_Item may return Nothing, so the result is checked before it is
                ' walked.
                If Not tracked_items Is Nothing Then
                    For Each tracked_item In tracked_items
                        Select Case tracked_item.Style
                            ' Only the right-hand column is turned into a Modification target. It
                            ' takes the right alignment and the colour current at this moment,
                            ' which is a Color value copy, so later reuse of captionColumn does
                            ' not change it.
                            Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                tracked_item.Style = uiSTYLES_TRACKED_ITEM.Modification
                                tracked_item.Format = uiSF_RIGHT
                                tracked_item.ForeColor = captionColumn.ForeColor
                                tracked_item.Tag = xn
                                ' The tooltip is attached to this hit target, keyed on the same
                                ' node stored in Tag.
                                AddShipModificationToolTip(xn, tracked_item)
                        End Select
                    Next
                End If
            End If
        Next

        ' type, caption_ and Tag_ are set together per pass. Tag_ names the child node that holds
        ' the equipment inside each group: "ship" for chassis, "engine" for engines, and "weapon"
        ' for both weapons and turrets.
        Dim type As Collection = Nothing, caption_ As String = Nothing, Tag_ As String = Nothing
        ' Loop index 1 to 4 fixes the display order: chassis, engines, weapons, then turrets via
        ' Case Else.
        For i As Integer = 1 To 4
            Select Case i
                Case 1
                    type = type_chassis : caption_ = Languages.GetText("{1001,8008}:") : Tag_ = "ship"
                Case 2
                    type = type_engines : caption_ = Languages.GetText("{1001,1103}:") : Tag_ = "engine"
                Case 3
                    type = type_weapons : caption_ = Languages.GetText("{1001,1318}:") : Tag_ = "weapon"
                Case Else
                    type = type_turrets : caption_ = Languages.GetText("{1001,7901}:") : Tag_ = "weapon"
            End Select
            ' With Option Strict Off the Integer count is used as a Boolean, so an empty category
            ' draws no heading at all.
            If type.Count Then
                ' Category headings sit one cell in from the section, and their width shrinks by
                ' the same cell so the right edge lines up with the caption above.
                group_rect = uiGetRectangle(
                    dx + uiSIZE_CELL_HEIGHT,
                    dy,
                    g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT,
                    uiSIZE_GROUP_HEIGHT
                )
                ' The heading is drawn as a plain group item, not a caption, so it has no
                ' collapser and its tracked items are not kept.
                uiDraw_GroupItem(
                    True,
                    caption_,
                    Nothing,
                    g,
                    group_rect,
                    uiF_BOLD,
                    mGroupBackColor,
                    mForeColor,
                    False,
                    False,
                    False,
                    False,
                    Nothing,
                    Nothing,
                    uiSTYLES_STATE_ICON.NONE,
                    Nothing,
                    Nothing,
                    True
                )
                ' Headings move dy by hand because uiDraw_GroupItem is not given the cursor.
                dy += group_rect.Height
                For Each xn As xml_node In type
                    ' Groups without children are skipped, so they add no rows and do not move dy.
                    If xn.Nodes.Count Then
                        ' dy_inc is the indent multiplier for equipment rows: 2 cells from dx when
                        ' no name row is drawn, 3 cells after a weapon or turret group name row.
                        ' For example, a turret entry gets its name at dx + 2 cells and its
                        ' equipment at dx + 3 cells.
                        Dim dy_inc As Integer = 2
                        If Tag_ <> "engine" And Tag_ <> "ship" Then
                            ' for engines and chassis by design dy_inc = 2
                            Paint_Group_Item(g,
                                dx + uiSIZE_CELL_HEIGHT * 2, dy,
                                CType(xn.Item("name"), String),
                                mForeColor,
                                captionColumn.Font,
                                Nothing,
                                uiSTYLES_STATE_ICON.NONE,
                                Nothing,
                                True
                            )
                            dy_inc = 3
                        End If
                        ' The equipment child is optional; a group without it can still show a
                        ' shield row.
                        Dim eq As xml_node = xn.Item(Tag_)
                        If Not eq Is Nothing Then
                            ' The row is built the same way as a plain entry: label from the
                            ' localized group value, right column from mkName plus name, coloured
                            ' by nameColor.
                            captionColumn.Text = Languages.GetText(eq.Item("mkName") & " " & eq.Item("name"))
                            captionColumn.ForeColor = CType(eq.Item("nameColor"), Color)
                            ' Unlike first-pass rows, these calls pass False as the last argument.
                            tracked_items = Paint_Group_Item(g,
                                dx + uiSIZE_CELL_HEIGHT * dy_inc, dy,
                                Languages.GetText(CType(eq.Item("group"), String)),
                                mForeColor,
                                uiF_NORMAL,
                                group_columns,
                                uiSTYLES_STATE_ICON.NONE,
                                Nothing,
                                False
                            )
                            If Not tracked_items Is Nothing Then
                                For Each tracked_item In tracked_items
                                    Select Case tracked_item.Style
                                        ' The Tag is the equipment child, not the surrounding
                                        ' group node, so the tooltip and hit target describe the
                                        ' equipment itself.
                                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                            tracked_item.Style = uiSTYLES_TRACKED_ITEM.Modification
                                            tracked_item.Format = uiSF_RIGHT
                                            tracked_item.ForeColor = captionColumn.ForeColor
                                            tracked_item.Tag = eq
                                            AddShipModificationToolTip(eq, tracked_item)
                                    End Select
                                Next
                            End If
                        End If
                        ' Any group may also hold a shield child. It is drawn after the main
                        ' equipment at the same indent, with the same Modification target and
                        ' tooltip.
                        Dim eq2 As xml_node = xn.Item("shield")
                        If Not eq2 Is Nothing Then
                            captionColumn.Text = Languages.GetText(eq2.Item("mkName") & " " & eq2.Item("name"))
                            captionColumn.ForeColor = CType(eq2.Item("nameColor"), Color)
                            tracked_items = Paint_Group_Item(g,
                                dx + uiSIZE_CELL_HEIGHT * dy_inc, dy,
                                Languages.GetText(CType(eq2.Item("group"), String)),
                                mForeColor,
                                uiF_NORMAL,
                                group_columns,
                                uiSTYLES_STATE_ICON.NONE,
                                Nothing,
                                False
                            )
                            If Not tracked_items Is Nothing Then
                                For Each tracked_item In tracked_items
                                    Select Case tracked_item.Style
                                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                            tracked_item.Style = uiSTYLES_TRACKED_ITEM.Modification
                                            tracked_item.Format = uiSF_RIGHT
                                            tracked_item.ForeColor = captionColumn.ForeColor
                                            tracked_item.Tag = eq2
                                            AddShipModificationToolTip(eq2, tracked_item)
                                    End Select
                                Next
                            End If
                        End If
                    End If
                Next
            End If
        Next

    End Sub

#End Region ' Ship Military
#End Region ' Painting
#End Region ' Ship
#End Region ' Paint Page
#End Region ' Private Variables

End Class
