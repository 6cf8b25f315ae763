Imports System.Drawing.Printing
Imports System.Text.RegularExpressions
Imports DDS
Imports System.Drawing.Drawing2D
Imports System.Math

Partial Public Class page_ShipProperties

    Inherits ui_Page_Template

    Private Sub Paint_Ship_Weapons(g As Graphics, dx As Int32, ByRef dy As Int32)

        ' With no weapons node the method draws nothing and leaves dy unchanged, so the next
        ' section starts where this one would have.
        If mShip("military.weapons") Is Nothing Then Return

        Dim r As Rectangle
        Dim group As String
        Dim caption As String
        Dim entries As ui_draw.uiTRACKED_ITEM()
        Dim entry As ui_draw.uiTRACKED_ITEM
        Dim caption_column As ui_draw.uiGROUP_COLUMN
        Dim columns As ui_draw.uiGROUP_COLUMN()
        Dim rightMargin As Int32
        Dim text As String


        ' WEAPONs
        ' caption
        r = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ui_draw.uiSIZE_GROUP_HEIGHT)
        group = "weapons"
        entries = Nothing
        entry = Nothing
        ' One column style is built up front and reused by the heat-modifier row, which sets its
        ' text and colours before drawing.
        caption_column = New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        columns = Nothing
        ' Two cell widths are kept free at the right of the caption row for the value selector
        ' drawn when the group is expanded.
        rightMargin = ui_draw.uiSIZE_CELL_WIDTH * 2

        text = Nothing
        ' SetGroup is called before mGroups(group) is read, both for the caption's collapse state
        ' and for the expanded branch below.
        SetGroup(group, Nothing, True)

        ' Drawing is skipped when the caption row lies outside the clip, but dy still advances by
        ' the row height, so the rows below keep their positions.
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            Dim total As Int32 = 0
            Dim exist As Int32 = 0
            ' count number of weapons
            For Each weapon As xml_node In mShip("military.weapons").Nodes
                ' Amount and exist are summed over every weapon node; only the amount total
                ' appears in the caption, e.g. two nodes with amounts 2 and 4 give "(6)".
                total += CInt(weapon("amount"))
                exist += CInt(weapon("exist"))
            Next

            text = Languages.GetText("{1001,1318}") & " (" & total & ")" ' WEAPONS

            ' A blank full-width group row paints the background first, including the right margin
            ' that the narrower caption drawn next leaves uncovered.
            ui_draw.uiDraw_GroupItem(True, "", Nothing, g, r, ui_draw.uiF_NORMAL, mGroupBackColor, mForeColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            r = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - rightMargin), ui_draw.uiSIZE_GROUP_HEIGHT)
            entries = ui_draw.uiDraw_GroupCaption(True, text, Nothing, mGroups(group).Collapsed, g, r, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each e As ui_draw.uiTRACKED_ITEM In entries
                ' Collapser hits carry the group in Tag so a click can flip its collapsed state;
                ' text and column hits are tracked only when they have a tip to show.
                Select Case e.Style
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                        e.Tag = mGroups(group)
                        mTrackedItems.Add(e, Nothing, Nothing, Nothing)
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Text, ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' entry (tooltip)
                        If e.Tip.Length <> 0 Then
                            e.ToolTip = New ToolTip
                            mTrackedItems.Add(e, Nothing, Nothing, Nothing)
                        End If
                    Case Else

                End Select
            Next
        End If
        dy += r.Height

        If Not mGroups(group).Collapsed Then
            ' Moves the rectangle into the right-hand strip reserved by rightMargin, shrinking it
            ' by one pixel at the top and five in height so the drop list sits inside the caption
            ' row.
            r.X += r.Width
            r.Width = rightMargin
            r.Y = r.Y + 1
            r.Height = r.Height - 5
            ' Defaults the shown value to peak and stores that choice on the ship node, so the key
            ' is always set before mDropListItemParams is indexed.
            If mShip("military.weapons.param") Is Nothing Then mShip("military.weapons.param") = "params.peak"

            Dim xnode As xml_node = mDropListItemParams(mShip("military.weapons.param"))
            caption = Languages.GetText(xnode("name")).Trim()

            entry = ui_draw.uiDRAW_DropList(caption, g, r, mForeColor, mGroupBackColor, False, True, Nothing)
            ' The tag node records which ship key the selector belongs to, together with the
            ' chosen param's class name, display name and node, so the tracked drop list can be
            ' matched to the value it shows.
            Dim captionNode As New xml_node("paramSelector")
            captionNode("class") = xnode.Name
            captionNode("group") = "military.weapons.param"
            captionNode("name") = xnode("name")
            captionNode("node") = xnode("node")
            captionNode("tag") = "paramSelector"
            entry.Tag = captionNode
            If entry.Tip.Length <> 0 Then
                entry.ToolTip = New ToolTip
            End If
            mTrackedItems.Add(entry, Nothing, Nothing, Nothing)

            ' following variables are used by the procedures below
            weaponSelectorLeft = 0
            weaponSelectorWidth = 0
            weaponDamagePeak = 0
            weaponDamageSustained = 0

            ' Each weapon is drawn with the currently selected param, and the odd flag flips once
            ' per weapon to alternate row backgrounds.
            For Each xchild As xml_node In mShip("military.weapons").Nodes
                Paint_Ship_Military_Item(g, dx + 5, dy, xchild, mShip("military.weapons.param"))
                mNextItemIsOdd = Not mNextItemIsOdd
            Next

            ' Defaults to 1.0, meaning no heat change, whenever the macro, its weapon modifier or
            ' its heat value is missing.
            Dim ship_weaponHeat As Single = 1.0F
            Dim macroNode As xml_node = module_ship.GetShip(Ship("macro"))
            If macroNode IsNot Nothing Then
                If macroNode("properties.modifiers.weapon") IsNot Nothing Then
                    Dim xmodifier As xml_node = macroNode("properties.modifiers.weapon")
                    If xmodifier("heat") IsNot Nothing Then
                        ship_weaponHeat = xmodifier("heat")
                    End If
                End If
            End If

            ' weapon heat modifier
            r = ui_draw.uiGetRectangle(dx + 5, dy, CInt(g.VisibleClipBounds.Width - dx - 10), ui_draw.uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                Dim background As Color = mBackColor
                Dim captionText As String = Languages.GetText("{1001,8598}").Trim
                Dim f As Font = ui_draw.uiF_NORMAL
                Dim foreColor As Color = mForeColor
                ' Values below one are shown as a green negative percentage and values above as a
                ' dark-red one with a "+" prefix, e.g. 0.9 shows -0.1 and 1.15 shows +0.15 as
                ' percentages; exactly one shows a plain text label in the normal colour and font.
                If ship_weaponHeat < 1.0! Then
                    foreColor = Color.Green
                    caption_column.Text = Format(ship_weaponHeat - 1, "##.#%")
                    f = ui_draw.uiF_BOLD
                ElseIf ship_weaponHeat > 1.0! Then
                    foreColor = Color.DarkRed
                    caption_column.Text = "+" & Format(ship_weaponHeat - 1, "##.#%")
                    f = ui_draw.uiF_BOLD
                Else
                    foreColor = mForeColor
                    caption_column.Text = Languages.GetText("{1001,13203}")
                End If
                ' An even slot gets the even background, matching the stripe pattern of the item
                ' rows above.
                If mNextItemIsOdd = False Then background = mEvenBackColor
                caption_column.ForeColor = foreColor
                caption_column.BackColor = background
                columns = {caption_column}
                entries = ui_draw.uiDraw_GroupItem(True, captionText, columns, g, r, f, background, foreColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                ' Only the first returned hit is checked for a tooltip, and it is tracked only
                ' when its tip is non-empty.
                If entries(0).Tip.Length <> 0 Then
                    entries(0).ToolTip = New ToolTip
                    mTrackedItems.Add(entries(0), Nothing, Nothing, Nothing)
                End If
            End If
            dy += r.Height

            ' Flipping the flag after the heat row keeps the damage rows that follow on the
            ' alternating stripe pattern.
            mNextItemIsOdd = Not mNextItemIsOdd
            Paint_Ship_Military_Damage(g, dx + 5, dy, weaponDamagePeak, weaponDamageSustained)

        End If

    End Sub

    Private Sub Paint_Ship_Turrets(g As Graphics, dx As Int32, ByRef dy As Int32)

        ' As with weapons, a ship without a turrets node draws nothing and leaves dy untouched.
        If mShip("military.turrets") Is Nothing Then Exit Sub

        Dim entry As ui_draw.uiTRACKED_ITEM = Nothing
        Dim captionStyle As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns As ui_draw.uiGROUP_COLUMN() = Nothing

        ' TURRETs
        ' caption
        Dim r As Rectangle = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ui_draw.uiSIZE_GROUP_HEIGHT)
        Dim group As String = "turrets"
        Dim rightMargin As Int32 = ui_draw.uiSIZE_CELL_WIDTH * 2
        Dim text As String = Nothing
        SetGroup(group, Nothing, True)
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            Dim total As Int32 = 0
            Dim exist As Int32 = 0
            ' count number of turrets
            For Each turret As xml_node In mShip("military.turrets").Nodes
                total += CInt(turret("amount"))
                exist += CInt(turret("exist"))
            Next

            ' The caption count here is the number of turret nodes rather than the summed amounts.
            text = Languages.GetText("{1001,7901}") & " (" & mShip("military.turrets").Nodes.Count & ")" ' TURRETS

            ui_draw.uiDraw_GroupItem(True, "", Nothing, g, r, ui_draw.uiF_NORMAL, mGroupBackColor, mForeColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            ' Same layout as the weapons caption: the caption is narrowed by rightMargin so the
            ' drop list can be drawn to its right when the group is expanded.
            r = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - rightMargin), ui_draw.uiSIZE_GROUP_HEIGHT)
            Dim entries As ui_draw.uiTRACKED_ITEM() = ui_draw.uiDraw_GroupCaption(True, text, Nothing, mGroups(group).Collapsed, g, r, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each e As ui_draw.uiTRACKED_ITEM In entries
                Select Case e.Style
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                        e.Tag = mGroups(group)
                        mTrackedItems.Add(e, Nothing, Nothing, Nothing)
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Text, ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' entry (tooltip)
                        If e.Tip.Length <> 0 Then
                            e.ToolTip = New ToolTip
                            mTrackedItems.Add(e, Nothing, Nothing, Nothing)
                        End If
                    Case Else

                End Select
            Next
        End If
        dy += r.Height


        If Not mGroups(group).Collapsed Then
            r.X += r.Width
            r.Width = rightMargin
            r.Y = r.Y + 1
            r.Height = r.Height - 5
            ' Turrets keep their own selector key, so weapons and turrets can each show a
            ' different value.
            If mShip("military.turrets.param") Is Nothing Then mShip("military.turrets.param") = "params.peak"

            Dim xnode As xml_node = mDropListItemParams(mShip("military.turrets.param"))
            Dim caption As String = Languages.GetText(xnode("name")).Trim()

            entry = ui_draw.uiDRAW_DropList(caption, g, r, mForeColor, mGroupBackColor, False, True, Nothing)
            Dim captionNode As New xml_node("paramSelector")
            captionNode("class") = xnode.Name
            captionNode("group") = "military.turrets.param"
            captionNode("name") = xnode("name")
            captionNode("node") = xnode("node")
            captionNode("tag") = "paramSelector"
            entry.Tag = captionNode
            If entry.Tip.Length <> 0 Then
                entry.ToolTip = New ToolTip
            End If
            mTrackedItems.Add(entry, Nothing, Nothing, Nothing)

            turretDamagePeak = 0
            turretDamageSustained = 0
            For Each xchild As xml_node In mShip("military.turrets").Nodes
                Dim xchildName As String = xchild("name")
                Paint_Ship_Military_Item(g, dx + 5, dy, xchild, mShip("military.turrets.param"))
                ' A shield is looked up by the turret's name and drawn directly under that turret,
                ' passing the group name instead of the param key; the odd flag flips once per
                ' turret, so the turret and its shield share one stripe.
                If mShip("military.shields") IsNot Nothing AndAlso mShip("military.shields").Nodes.Contains(xchildName) Then
                    Dim shieldNode As xml_node = mShip("military.shields").Nodes(xchildName)
                    Paint_Ship_Military_Item(g, dx + 5, dy, shieldNode, group)
                End If

                mNextItemIsOdd = Not mNextItemIsOdd
            Next

            ' total damage
            r = ui_draw.uiGetRectangle(dx + 5, dy, CInt(g.VisibleClipBounds.Width - dx - 10), ui_draw.uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                Dim background As Color = mBackColor
                If mNextItemIsOdd = False Then background = mEvenBackColor
                captionStyle.BackColor = background
                ' The peak is rounded to an integer and grouped with literal spaces, and Trim
                ' drops the padding left by unused placeholders, e.g. 1234 becomes "1 234" before
                ' the unit text is appended.
                captionStyle.Text = Format(CInt(turretDamagePeak), "### ### ##0").Trim & Languages.GetText(" {1001, 119}")
                columns = {captionStyle}
                Dim capText As String = Languages.GetText("{1001,8532}").Trim
                Dim title As ui_draw.uiTRACKED_ITEM() = ui_draw.uiDraw_GroupItem(True, capText, columns, g, r, ui_draw.uiF_NORMAL, background, mForeColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                ' set tooltip
                For Each entry2 As ui_draw.uiTRACKED_ITEM In title
                    Select Case entry2.Style
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.Text, ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                            ' entry (tooltip)
                            If entry2.Tip.Length <> 0 Then
                                entry2.ToolTip = New ToolTip
                                mTrackedItems.Add(entry2, Nothing, Nothing, Nothing)
                            End If
                        Case Else
                            ' do nothing
                    End Select
                Next
            End If
            ' dy advances even when the total row was outside the clip, keeping later sections
            ' aligned.
            dy += r.Height

            ' Flipped after the total row so whatever is painted next continues the alternation.
            mNextItemIsOdd = Not mNextItemIsOdd

        End If

    End Sub

End Class
