Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Text.RegularExpressions

Partial Public Class page_ShipProperties
    Inherits ui_Page_Template

    ''' <summary>
    ''' Draws one slot as a main row (signs, caption, part dropdown, and for turrets and shields an
    ''' exist/amount counter), then its ammunition and modification rows and a performance row. It
    ''' advances dy by the height of all of them. parentId chooses whether the row shows peak or
    ''' sustained damage.
    ''' </summary>
    Private Sub Paint_Ship_Military_Item(g As Graphics, dx As Integer, ByRef dy As Integer, item As xml_node, parentId As String)
        If item Is Nothing Then Return

        Dim itm As uiTRACKED_ITEM
        Dim captionRect, selectorRect, modifierSelectorRect As Rectangle
        Dim mods As xml_node

        itm = Nothing
        ' Full-width row from dx, used only to test visibility. Off-screen rows draw nothing, yet
        ' dy still advances, so the rows below keep their positions.
        captionRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx), uiSIZE_GROUP_HEIGHT)
        selectorRect = Rectangle.Empty
        modifierSelectorRect = Rectangle.Empty
        mods = Nothing

        Dim isTurret As Boolean = item("class") = "turret"
        Dim isShield As Boolean = item("class") = "shield"
        ' Only a value equal to 1 makes the slot editable; any other value, or a missing one,
        ' leaves it read-only.
        Dim isOptional As Boolean = item("optional") = 1

        ' Shields get no signs, so a shield row is shifted by the sign count left over from the
        ' previous non-shield item.
        If Not isShield Then
            'draw size / classification signs
            Dim l As Collection = uiDRAW_Military_Compatibility(g, dx, dy, item("tags"), mShip("properties.identification.makerrace"))
            ' The sign items are tracked so hovering over them can work; their count then fixes
            ' the selector offset.
            For Each itm In l
                mTrackedItems.Add(itm)
            Next
            'store length of weapon classification signs
            weaponItemSignsCount = l.Count
        End If

        ' For weapons and turrets the caption is the translated label followed by size and index,
        ' for example size "M" and index "2" give "... M2". For shields it is the size followed by
        ' the translated label.
        Dim caption As String = module_translate.Languages.GetText("{1001,66}") + " " & item("size") & item("index")
        If isShield Then
            caption = item("size") & " " & module_translate.Languages.GetText("{1001,13205}:")
        End If

        'calculate the rectangle for the dropdown list or govern checkbox
        selectorRect = uiGetRectangle(dx + weaponItemSignsCount * 15, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - weaponItemSignsCount * 15), uiSIZE_GROUP_HEIGHT)

        'create selector with label
        Dim caption0Width As Integer = GetMaxCaptionWidth(g, uiF_NORMAL)
        ' Example: selectorRect.X 55 and caption width 120 give a left edge of 180. With a visible
        ' width of 800 the width is 615, less one scaled cell plus 3 pixels kept free for the
        ' counter.
        weaponSelectorLeft = selectorRect.X + caption0Width + 5
        weaponSelectorWidth = CInt(g.VisibleClipBounds.Width - weaponSelectorLeft - 5)
        weaponSelectorWidth -= uiSIZE_CELL_WIDTH * uiColumnWidthFactor + 3

        'calculate number and modification selectors
        modifierSelectorRect = uiGetRectangle(weaponSelectorLeft, dy, weaponSelectorWidth, uiSIZE_CELL_HEIGHT)

        'draw the group and selector for the macro
        ' - group contains label (caption field rounded to closest stock amount)
        ' - small number selector field
        ' - dropdown list of macro
        ' - editable modifier dropdown list if turret
        If Not RectangleF.Intersect(g.VisibleClipBounds, captionRect).IsEmpty Then
            ' Row colour alternates through mNextItemIsOdd, which the caller is expected to flip
            ' between slots; this method never flips it.
            Dim itemBackColor As Color = mBackColor
            If Not mNextItemIsOdd Then itemBackColor = mEvenBackColor
            ' draws left caption of military item
            Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, caption, Nothing, g, selectorRect, uiF_NORMAL, itemBackColor, mForeColor)
            ' Only caption pieces that carry tooltip text are tracked. itm is the loop variable,
            ' so afterwards it holds the last piece drawn, and the check below skips the dropdown
            ' when the group produced nothing.
            For Each itm In items
                Select Case itm.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If itm.Tip.Length Then
                            itm.ToolTip = New ToolTip
                            mTrackedItems.Add(itm)
                        End If
                End Select
            Next
            If itm IsNot Nothing Then
                ' A ship that has "connections.code" always gets read-only selectors, whatever the
                ' slot's "optional" value is.
                If mShip("connections.code") IsNot Nothing Then isOptional = 0

                ' The caption falls back to the raw macro id when neither lookup finds the part.
                caption = item("macro")
                If isShield = False Then
                    mods = GetMilitaryById(item("macro"))
                Else
                    mods = GetShieldById(item("macro"))
                End If
                If mods IsNot Nothing Then
                    caption = Languages.GetText(mods("properties.identification.name"))
                    ' Copies the part's ammunition tags onto the slot. Paint_Ship_Military_Missile
                    ' draws its row only when this attribute is present.
                    If mods("properties.ammunition.tags") IsNot Nothing Then
                        item("ammunition") = mods("properties.ammunition.tags")
                    End If
                End If

                ' draws dropdown list
                itm = uiDRAW_DropList(caption, g, modifierSelectorRect, mForeColor, itemBackColor, False, isOptional, mods)
                ' An editable dropdown carries the slot node in its Tag so a selection can update
                ' it. A read-only one is turned into plain text.
                If isOptional Then
                    itm.Tag = item
                Else
                    itm.Style = uiSTYLES_TRACKED_ITEM.Text
                End If
                ' The Tip check for Nothing comes first because the dropdown may return no tip at
                ' all.
                If itm.Tip IsNot Nothing Then
                    If itm.Tip.Length Then itm.ToolTip = New ToolTip
                End If
                mTrackedItems.Add(itm)
            End If

            ' Only turrets and shields have an installed/maximum counter; weapon slots show the
            ' dropdown alone.
            If isTurret Or isShield Then
                ' draws number selector
                Dim numberSelectorRect = uiGetRectangle(CInt(modifierSelectorRect.X + modifierSelectorRect.Width + 3 * uiColumnWidthFactor), modifierSelectorRect.Y, CInt(uiSIZE_CELL_WIDTH * uiColumnWidthFactor - 3 + 5), modifierSelectorRect.Height)
                ' Shows installed over maximum, for example "2/4". Both values are rounded to
                ' whole numbers with CInt.
                Dim numberCaption As String = CInt(item("exist")) & "/" & CInt(item("amount"))
                Dim t As String() = {"button_increase", "button_decrease"}
                ' The buttons are dropped when the slot allows fewer than two units, holds no
                ' part, or is read-only; the counter is then display-only.
                If item("amount") < 2 Or item("macro") Is Nothing Or Not isOptional Then t = Nothing
                Dim its() As uiTRACKED_ITEM = uiDraw_GroupItem(True, numberCaption, Nothing, g, numberSelectorRect, uiF_BOLD, itemBackColor, mForeColor, , , , , t)
                For Each itm In its
                    Select Case itm.Style
                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            ' Without a part there is nothing to count, so the buttons are neither
                            ' given tooltips nor tracked.
                            If item("macro") Is Nothing Then Continue For
                            If itm.Tag = "button_increase" Then
                                ' The Tag becomes the pair {button name, {slot node, "exist"}},
                                ' which names both the action and the field it changes.
                                Dim t1 As Object() = {item, "exist"}
                                itm.Tip = module_translate.Languages.GetText("{1001,3106}").Trim ' "Increase number"
                                itm.ToolTip = New ToolTip()
                                itm.Tag = {itm.Tag, t1}
                                itm.BackColor = itemBackColor
                                mTrackedItems.Add(itm)
                            ElseIf itm.Tag = "button_decrease" Then
                                Dim t1 As Object() = {item, "exist"}
                                itm.Tip = module_translate.Languages.GetText("{1001,6702}").Trim ' "Decrease number"
                                itm.ToolTip = New ToolTip()
                                itm.Tag = {itm.Tag, t1}
                                itm.BackColor = itemBackColor
                                mTrackedItems.Add(itm)
                            End If
                    End Select
                Next
            End If
        End If

        ' Main row height is added even when the row was not visible.
        dy += uiSIZE_GROUP_HEIGHT

        ' The ammunition row comes before the modification rows. mods then receives the last
        ' modification node, or Nothing, and that result feeds the damage calculation.
        Paint_Ship_Military_Missile(g, dx, dy, item, selectorRect, modifierSelectorRect)
        shieldCapacityModifier = 1
        mods = Paint_Ship_military_Modifications(g, dx, dy, item, selectorRect, modifierSelectorRect)

        Dim lineColorLG As New Pen(Color.LightGray, 1)
        ' The separator and the performance row appear only when a part is installed.
        If item("macro") IsNot Nothing Then
            g.DrawLine(lineColorLG, selectorRect.X, dy - 1, g.VisibleClipBounds.Width - 5, dy - 1)
            dy += 2

            ' Paint Weapon Performance Values
            Dim weapon As xml_node = CalculateWeapon(item("macro"), Nothing, mods, item("launched"), mShip("properties.modifiers"))

            ' CalculateWeapon combines the part macro, the last modification, the launched
            ' ammunition and the ship modifiers. The tags are tested by substring, weapon first,
            ' then turret, then shield, and only the first match is used.
            If item("tags").Contains("weapon") Then
                weaponDamagePeak += weapon("peak") * item("exist")
                weaponDamageSustained += weapon("sustained") * item("exist")
                ' The placeholder caption and a value of 0 stay when parentId is neither
                ' "params.peak" nor "params.sustained".
                Dim dpsCaption As String = "valueCaption"
                Dim dpsValue As Single = 0
                If parentId = "params.peak" Then
                    dpsCaption = Languages.GetText("{1001,9092}") ' "Damage per Second (Peak):"
                    dpsValue = weapon("peak") * item("exist")
                ElseIf parentId = "params.sustained" Then
                    dpsCaption = Languages.GetText("{1001,9093}") '  "Damage per Second (Sustained):"
                    dpsValue = weapon("sustained") * item("exist")
                End If
                Paint_Ship_Military_Value(g, selectorRect.X, dy, dpsCaption, dpsValue, Languages.GetText("{1001, 119}")) ' MJ
            ElseIf item("tags").Contains("turret") Then
                ' Example: a per-unit peak of 100 with 2 installed adds CInt(16.67) = 17 times 2 =
                ' 34 to the total, while the row itself shows 200.
                turretDamagePeak += CInt(weapon("peak") / 6) * item("exist")
                turretDamageSustained += CInt(weapon("sustained") / 6) * item("exist")
                Dim dpsCaption As String = "valueCaption"
                Dim dpsValue As Single = 0
                If parentId = "params.peak" Then
                    dpsCaption = Languages.GetText("{1001,9092}") ' "Damage per Second (Peak):"
                    dpsValue = weapon("peak") * item("exist")
                ElseIf parentId = "params.sustained" Then
                    dpsCaption = Languages.GetText("{1001,9093}") '  "Damage per Second (Sustained):"
                    dpsValue = weapon("sustained") * item("exist")
                End If
                Paint_Ship_Military_Value(g, selectorRect.X, dy, dpsCaption, dpsValue, Languages.GetText("{1001, 119}")) ' MJ
            ElseIf item("tags").Contains("shield") Then
                ' Shield capacity comes from the raw macro's recharge maximum, not from the
                ' CalculateWeapon result.
                Dim m As xml_node = GetMacro(item("macro"))
                If m IsNot Nothing Then
                    shieldCapacity = m("properties.recharge.max") * item("exist")
                Else
                    shieldCapacity = 0
                End If
                ' The value shown is the capacity scaled by the last modifier read, with the
                ' shield unit label.
                Paint_Ship_Military_Value(g, selectorRect.X, dy, Languages.GetText("{1001,9060}"), shieldCapacity * shieldCapacityModifier, Languages.GetText("{1001, 118}")) 'MJ
            End If

            ' Both branches draw the same closing separator and add one pixel.
            If mods Is Nothing Then
                g.DrawLine(lineColorLG, dx, dy - 2, g.VisibleClipBounds.Width - 5, dy - 2)
                dy += 1
            Else
                g.DrawLine(lineColorLG, dx, dy - 2, g.VisibleClipBounds.Width - 5, dy - 2)
                dy += 1
            End If
        End If
        lineColorLG.Dispose()

    End Sub

    ''' <summary>
    ''' Draws the ammunition selector row under a slot that has an installed part with ammunition
    ''' tags; otherwise it draws nothing and leaves dy unchanged.
    ''' </summary>
    Private Sub Paint_Ship_Military_Missile(g As Graphics, dx As Integer, ByRef dy As Integer, item As xml_node, captionRect As Rectangle, selectorRect As Rectangle)
        If item Is Nothing Then Return
        If item("macro") Is Nothing Then Exit Sub
        If item("ammunition") Is Nothing Then Exit Sub

        Dim itm As uiTRACKED_ITEM = Nothing
        Dim mods As xml_node = Nothing
        Dim itemBackColor As Color
        ' The visibility test uses a rectangle indented by 30 pixels.
        Dim l = uiGetRectangle(dx + 30, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, l).IsEmpty Then
            ' captionRect is a Rectangle structure passed ByVal, so moving it to dy changes only
            ' this method's copy.
            captionRect.Y = dy

            itemBackColor = mBackColor
            If mNextItemIsOdd = False Then itemBackColor = mEvenBackColor

            ' With no ammunition chosen, the dropdown caption stays empty.
            Dim caption As String = module_translate.Languages.GetText("{1001,2800}:")                 'None
            ' draws left caption of military item
            Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, caption, Nothing, g, captionRect, uiF_NORMAL, itemBackColor, mForeColor)
            For Each itm In items
                Select Case itm.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If itm.Tip.Length Then
                            itm.ToolTip = New ToolTip
                            mTrackedItems.Add(itm)
                        End If
                End Select
            Next

            ' Built from the column fields set by the item method, so this row matches the part
            ' dropdown above it.
            selectorRect = uiGetRectangle(weaponSelectorLeft, dy, weaponSelectorWidth, uiSIZE_CELL_HEIGHT)

            If itm IsNot Nothing Then
                ' Editable unless the ship has "connections.code"; the slot's own "optional" value
                ' is not checked here.
                Dim isOptional As Boolean = True
                If mShip("connections.code") IsNot Nothing Then isOptional = False

                caption = ""                 'None
                ' The current ammunition is looked up through the slot's "launched" macro id.
                mods = GetMilitaryById(item("launched"))
                If mods IsNot Nothing Then caption = module_translate.Languages.GetText(mods("properties.identification.name"))

                ' draws dropdown list
                itm = uiDRAW_DropList(caption, g, selectorRect, mForeColor, itemBackColor, False, isOptional, mods)
                If isOptional Then
                    ' The editable dropdown is tagged with a new "launcher" node. It points back
                    ' to the slot through "group" and carries the current launched macro and the
                    ' ammunition tags.
                    Dim l2 As New xml_node("launcher")
                    l2("name") = "launcher"
                    l2("group") = item
                    l2("class") = "launcher"
                    l2("macro") = item("launched")
                    l2("ammunition") = item("ammunition")
                    itm.Tag = l2
                Else
                    itm.Style = uiSTYLES_TRACKED_ITEM.Text
                End If
                If itm.Tip.Length Then itm.ToolTip = New ToolTip
                mTrackedItems.Add(itm)
            End If
        End If

        dy += uiSIZE_GROUP_HEIGHT

    End Sub

    ''' <summary>
    ''' Paints every child of the slot as one modification row each and returns the node for the
    ''' last child only. It returns Nothing when there is no part or no children, and then dy is
    ''' unchanged.
    ''' </summary>
    Private Function Paint_Ship_military_Modifications(g As Graphics, dx As Integer, ByRef dy As Integer, item As xml_node, captionRect As Rectangle, selectorRect As Rectangle) As xml_node
        If item Is Nothing Then Return Nothing
        If item("macro") Is Nothing Then Return Nothing
        If item.Nodes.Count = 0 Then Return Nothing

        Dim m As xml_node = Nothing
        For Each n In item.Nodes
            m = Paint_Ship_military_Modification(g, dx, dy, n, captionRect, selectorRect)
        Next
        Return m

    End Function

    ''' <summary>
    ''' Takes Object because the child collection is untyped. A child that is not an xml_node
    ''' returns Nothing and adds no row.
    ''' </summary>
    Public Function Paint_Ship_military_Modification(g As Graphics, dx As Integer, ByRef dy As Integer, node As Object, captionRect As Rectangle, selectorRect As Rectangle) As xml_node
        Dim m As xml_node = Nothing
        Dim itm As uiTRACKED_ITEM = Nothing

        If TypeOf (node) IsNot xml_node Then Return Nothing
        Dim modification As xml_node
        modification = CType(node, xml_node)
        ' Any modification with a "capacity" attribute sets the shield display scale, even one
        ' that belongs to a weapon slot.
        If modification("capacity") IsNot Nothing Then
            shieldCapacityModifier = CSng(modification("capacity"))
        End If

        If modification Is Nothing Then Return Nothing
        m = modification

        ' The visibility test spans the whole visible width from dx.
        Dim l = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width), uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, l).IsEmpty Then

            ' Both rectangles are ByVal copies, so setting Y here leaves the caller's values as
            ' they were.
            captionRect.Y = dy

            Dim itemBackColor As Color = mBackColor
            If mNextItemIsOdd = False Then itemBackColor = mEvenBackColor

            Dim caption As String = module_translate.Languages.GetText("{1001,8031}:") 'Modification

            ' draws left caption of military item
            Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, caption, Nothing, g, captionRect, uiF_NORMAL, itemBackColor, mForeColor)
            For Each itm In items
                Select Case itm.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If itm.Tip.Length Then
                            itm.ToolTip = New ToolTip
                            mTrackedItems.Add(itm)
                        End If
                End Select
            Next

            selectorRect.Y = dy

            If itm IsNot Nothing Then
                ' visibledata(0) supplies the text colour and visibledata(2) a prefix that is
                ' translated together with the modification name.
                Dim visibledata = GetEquipmentModVisibleData(modification)
                Dim textColor As Color = visibledata(0)
                caption = module_translate.Languages.GetText(visibledata(2) & " " & modification("name"))
                items = uiDraw_GroupItem(True, caption, Nothing, g, selectorRect, uiF_BOLD, itemBackColor, textColor)
                For Each itm In items
                    Select Case itm.Style
                        Case uiSTYLES_TRACKED_ITEM.Text
                            ' Only text pieces for which GetModificationExclamation returns
                            ' something are upgraded to the Modification style, with an
                            ' owner-drawn tooltip whose Tag holds that result.
                            Dim excl = GetModificationExclamation(modification, node.Name)
                            If excl IsNot Nothing Then
                                itm.Style = uiSTYLES_TRACKED_ITEM.Modification
                                itm.Tip = excl(1).Caption  '"The value of this attribute will not replace the weapons value, but will apply a modifier."
                                itm.Tag = modification
                                itm.ToolTip = New ToolTip
                                itm.ToolTip.OwnerDraw = True
                                itm.ToolTip.Tag = excl
                                ' SignToolTip_Popup is called once directly with constructed
                                ' arguments before the Popup and Draw handlers are attached.
                                Dim e As New PopupEventArgs(Form_Main, Container, False, Nothing)
                                SignToolTip_Popup(itm.ToolTip, e)
                                AddHandler itm.ToolTip.Popup, New PopupEventHandler(AddressOf ToolTip_Popup)
                                AddHandler itm.ToolTip.Draw, New DrawToolTipEventHandler(AddressOf ToolTip_Draw)
                                mTrackedItems.Add(itm)
                            End If
                    End Select
                Next
            End If
        End If

        ' The modification row height is added even when the row was not visible.
        dy += uiSIZE_GROUP_HEIGHT
        Return m

    End Function

    ''' <summary>
    ''' Draws two total rows, peak and then sustained damage per second, each with its value in a
    ''' right-aligned column. Each row advances dy and flips the row colour.
    ''' </summary>
    Private Sub Paint_Ship_Military_Damage(g As Graphics, dx As Integer, ByRef dy As Integer, dpsPeak As Single, dpsSustained As Single)
        ' contains list of items of column
        Dim l As Rectangle = Nothing
        ' One column object serves both rows; only its BackColor and Text change between them.
        Dim d As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim groupColumns() As uiGROUP_COLUMN = Nothing


        l = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
        If RectangleF.Intersect(g.VisibleClipBounds, l).IsEmpty = False Then
            Dim itemBackColor As Color = mBackColor
            If mNextItemIsOdd = False Then itemBackColor = mEvenBackColor

            d.BackColor = itemBackColor
            ' The value is rounded with CInt and then grouped in threes with spaces. For example
            ' 12345.6 becomes 12346 and then "12 346"; Trim removes the leading spaces left by
            ' unused digit positions.
            d.Text = Format(CInt(dpsPeak), "### ### ##0").Trim + " " + module_translate.Languages.GetText("{1001, 119}")

            groupColumns = {d}

            Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, module_translate.Languages.GetText("{1001,9092}").Trim, groupColumns, g, l, uiF_NORMAL, itemBackColor, mForeColor, , , , , , , , , , True)
            For Each item In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If
                End Select
            Next
        End If
        ' The height is added and the parity flipped even for an off-screen row, so the striping
        ' and the positions below stay the same while scrolling.
        dy += l.Height
        mNextItemIsOdd = Not mNextItemIsOdd
        l = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
        If RectangleF.Intersect(g.VisibleClipBounds, l).IsEmpty = False Then
            Dim itemBackColor As Color = mBackColor
            If mNextItemIsOdd = False Then itemBackColor = mEvenBackColor

            d.BackColor = itemBackColor
            ' The sustained row uses the same rounding and grouping as the peak row.
            d.Text = Format(CInt(dpsSustained), "### ### ##0").Trim + module_translate.Languages.GetText(" {1001, 119}")
            groupColumns = {d}

            Dim items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, module_translate.Languages.GetText("{1001,9093}").Trim, groupColumns, g, l, uiF_NORMAL, itemBackColor, mForeColor, , , , , , , , , , True)
            For Each item In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length Then
                            item.ToolTip = New ToolTip
                            mTrackedItems.Add(item)
                        End If
                End Select
            Next
        End If
        ' After both rows dy has grown by two group heights, and the parity is back where it
        ' started.
        dy += l.Height
        mNextItemIsOdd = Not mNextItemIsOdd
    End Sub


End Class
