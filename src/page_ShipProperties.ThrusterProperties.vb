Partial Public Class page_ShipProperties
    Inherits ui_Page_Template

#Region "Propeties"

#Region "Thruster"

    ''' <summary>
    ''' Rows advance dy through the ByRef parameter. Connection rows add height only when the ship
    ''' is not special. Value rows always add rect.Height even when they are off-screen, so rows
    ''' below keep their positions while the view scrolls.
    ''' </summary>
    Private Sub Paint_PropertiesThruster(g As System.Drawing.Graphics, dx As Integer, ByRef dy As Integer)

        Dim rect As Rectangle = Nothing
        Dim item As ui_draw.uiTRACKED_ITEM = Nothing

        ' Reused by every value row: strafeForce holds the value with modifiers applied and
        ' strafeOptThrust holds the baseline it is coloured against.
        Dim strafeForce As Single = 0.0
        Dim strafeOptThrust As Single = 0.0

        'draw capabilities

        Dim optValueTitleColumn As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        ' Rebuilt for each value row as a one-element array wrapping the shared
        ' optValueTitleColumn, whose text and colours are reset each time.
        Dim headerColumns() As ui_draw.uiGROUP_COLUMN = Nothing

        Dim thruster As xml_node
        Dim optionalThruster As xml_node
        Dim thruster_name As String

        ' Without a thrusters node in the equipment, nothing is drawn and dy is left unchanged.
        If mShipEquipment("thrusters") IsNot Nothing Then

            'store information for selected thruster
            thruster = GetSelectedPart("thrusters")

            'get thruster group (special if none equipped)
            optionalThruster = Nothing
            thruster_name = Nothing
            ' The group name is taken from the equipped node at index 1. When no thruster is
            ' equipped, the "special" group is used, so slot lookups below search only that group.
            If mShipEquipment("thrusters").Nodes.Count > 0 Then thruster_name = mShipEquipment("thrusters").Nodes(1).Name Else thruster_name = "special"

            'draw connection slots
            For Each node As xml_node In mShip("connections").Nodes
                ' Skips connections that have no tags, or whose tags do not contain "thruster".
                If node("tags") Is Nothing OrElse Not node("tags").Contains("thruster") Then Continue For

                'calculate rectangle
                rect = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ui_draw.uiSIZE_GROUP_HEIGHT)

                'get thruster mounted on this connection
                Dim thrusterName As String
                ' A mounted part is found by its ref, first in the equipped thruster group and
                ' then in the special group. A hit also replaces thruster, so the value rows use
                ' the last slot that resolved.
                If node.Nodes.Count > 0 AndAlso node.Nodes(1)("ref") IsNot Nothing Then
                    ' Assumes ShipResources has an entry for this group. When thruster_name is
                    ' "special", both branches search the same resources.
                    If module_ship.ShipResources("thrusters." & thruster_name).Nodes.Contains(node.Nodes(1)("ref")) Then
                        optionalThruster = module_ship.ShipResources("thrusters." & thruster_name).Nodes(node.Nodes(1)("ref"))
                        thruster = optionalThruster
                    ElseIf module_ship.ShipResources("thrusters.special").Nodes.Contains(node.Nodes(1)("ref")) Then
                        optionalThruster = module_ship.ShipResources("thrusters.special").Nodes(node.Nodes(1)("ref"))
                        thruster = optionalThruster
                    Else
                        optionalThruster = GetEmptyItem("thruster")
                    End If
                Else
                    ' An empty connection still gets a named item from GetEmptyItem, so the row
                    ' shows a name and the value rows have a thruster to read.
                    optionalThruster = GetEmptyItem("thruster")
                    thruster = optionalThruster
                End If

                'get name for selected thruster
                thrusterName = module_translate.Languages.GetText(optionalThruster("properties.identification.name"))

                'copy thruster and bind it to the connection
                optionalThruster = optionalThruster.Clone(True, True)
                ' The connection name and tags are set on the copy made just above, so the shared
                ' resource node that other slots also point to is not changed. The droplist
                ' carries this copy as its tag.
                optionalThruster("connection") = node("name")
                optionalThruster("connection_tags") = node("tags")

                'only draw item if currently visible
                If Not (RectangleF.Intersect(g.VisibleClipBounds, rect)).IsEmpty And Not IsSpecialShip() Then

                    'get backcolor for odd / even item
                    Dim itemBackColor As Color = mBackColor
                    ' Odd rows use mBackColor and even rows use mEvenBackColor. The flag is
                    ' flipped after each row advances.
                    If Not mNextItemIsOdd Then
                        itemBackColor = mEvenBackColor
                    End If

                    'draw group item
                    Dim label As String = module_translate.Languages.GetText("{1001,8001}:")
                    ' Draws only the caption part of the slot row. The thruster name is drawn over
                    ' it afterwards as a droplist.
                    Dim itemsArray() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, label, Nothing, g, rect, ui_draw.uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    'add tooltip to tracking item
                    For Each item In itemsArray
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn, ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                ' Only caption or text items that carry a tip get a ToolTip and
                                ' are tracked, so items with no tip get no hover handling.
                                If item.Tip.Length > 0 Then
                                    item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(item)
                                End If
                        End Select
                    Next

                    'get rectangles for name and dropdown
                    Dim selectable As Boolean = Not CBool(node("virtual"))
                    ' The name column starts one cell width plus one cell height from dx, which
                    ' leaves room for the cell-height-wide + button.
                    Dim nameX As Integer = dx + ui_draw.uiSIZE_CELL_WIDTH + ui_draw.uiSIZE_CELL_HEIGHT 'after + button
                    rect = ui_draw.uiGetRectangle(nameX, dy, CInt(g.VisibleClipBounds.Width - 5 - nameX), ui_draw.uiSIZE_CELL_HEIGHT)

                    'draw name droplist
                    If item IsNot Nothing Then

                        ' Rect now has cell height, not group height, so the droplist fills only
                        ' the top line of the row.
                        item = ui_draw.uiDRAW_DropList(thrusterName, g, rect, mForeColor, itemBackColor, False, selectable, Nothing)
                        ' Virtual connections are not selectable. For the others, the tag carries
                        ' the connection-bound copy so that a selection can be applied to this
                        ' slot.
                        If selectable Then
                            item.Tag = optionalThruster
                        Else
                            ' A non-selectable slot is re-styled as plain text, so it is tracked
                            ' but does not act as a droplist.
                            item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Text
                        End If

                        'add tooltip to tracking item
                        If item.Tip.Length > 0 Then item.ToolTip = New ToolTip()
                        ' Unlike the caption items above, the droplist is tracked even when it has
                        ' no tip.
                        mTrackedItems.Add(item)
                    End If

                End If

                ' On special ships, slot rows are neither drawn nor given space, so the value rows
                ' start directly at the incoming dy.
                If Not IsSpecialShip() Then
                    'increment line and flip backcolor
                    dy = dy + ui_draw.uiSIZE_GROUP_HEIGHT
                    mNextItemIsOdd = Not mNextItemIsOdd
                End If
            Next


            'draw properties
            If thruster IsNot Nothing Then

                'query relevant properties
                Dim strafeThrust As Single = thruster("properties.thrust.strafe")
                ' Vertical drag divides the strafe thrust that is shared by the first three value
                ' rows.
                Dim verticalDrag As Single = mShip("properties.physics.drag.vertical")

                'vertical strafe speed m/s: thrust / (drag * drag_modifier)
                rect = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ui_draw.uiSIZE_GROUP_HEIGHT)
                'only draw item if currently visible
                If Not (RectangleF.Intersect(g.VisibleClipBounds, rect)).IsEmpty Then

                    'get backcolor for odd / even item
                    Dim itemBackColor As Color = mBackColor
                    If Not mNextItemIsOdd Then
                        itemBackColor = mEvenBackColor
                    End If

                    'set backcolor
                    optValueTitleColumn.BackColor = itemBackColor

                    'calculate values converted to m/s
                    strafeForce = 0.0
                    strafeOptThrust = 0.0
                    ' If either value is zero, both results stay 0.0, so the row shows 0.0 in the
                    ' default colour. For example, strafe 100, drag 4, strafethrust modifier 1.2
                    ' and drag modifier 1.0 give a baseline of 25 and a value of 30, which is
                    ' shown green.
                    If strafeThrust <> 0.0 And verticalDrag <> 0.0 Then
                        strafeOptThrust = strafeThrust / verticalDrag
                        ' The strafe thrust modifier scales the numerator and the drag modifier
                        ' scales the denominator, so a drag modifier below 1 raises the speed.
                        strafeForce = strafeThrust * GetModificationValue("strafethrust") / (verticalDrag * GetModificationValue("drag"))
                    End If

                    'set forecolor green if > opt, red if < opt
                    optValueTitleColumn.ForeColor = mForeColor
                    ' When the modified value equals the baseline, neither test matches and the
                    ' default colour set just above is kept.
                    If strafeForce > strafeOptThrust Then optValueTitleColumn.ForeColor = Color.Green
                    If strafeForce < strafeOptThrust Then optValueTitleColumn.ForeColor = Color.DarkRed

                    ' The pattern groups digits in threes with spaces and keeps one decimal. Trim
                    ' removes the padding left by unused placeholders, so 1234.5 reads "1 234.5".
                    ' The translated unit text is appended after its leading space and trimmed at
                    ' the end.
                    optValueTitleColumn.Text = Format(strafeForce, "### ### ### ##0.0").Trim() & module_translate.Languages.GetText(" {1001,113}").TrimEnd()
                    ' The value column is passed as the single header column, so uiDraw_GroupItem
                    ' draws it next to the caption.
                    headerColumns = New ui_draw.uiGROUP_COLUMN() {optValueTitleColumn}

                    'draw item with caption column and value
                    Dim itemsArray() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, module_translate.Languages.GetText("{1001,9058}").Trim(), headerColumns, g, rect, ui_draw.uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    'add tooltip to tracking item
                    For Each item In itemsArray
                        ' Same tracking rule as the slot caption: only caption and text items with
                        ' a tip are tracked.
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn, ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                If item.Tip.Length > 0 Then
                                    item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(item)
                                End If
                        End Select
                    Next

                End If

                'increment line and flip backcolor
                dy = dy + rect.Height
                ' Flipped even when the row was not drawn, so alternating colours stay tied to row
                ' position and not to what is visible.
                mNextItemIsOdd = Not mNextItemIsOdd

                'horizontal strafe speed m/s: thrust / (drag * drag_modifier)
                Dim horizontalDrag As Single = mShip("properties.physics.drag.horizontal")

                ' The horizontal row uses the same strafe thrust, divided by the ship's horizontal
                ' drag, which is held in horizontalDrag.
                rect = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ui_draw.uiSIZE_GROUP_HEIGHT)
                'only draw item if currently visible
                If Not (RectangleF.Intersect(g.VisibleClipBounds, rect)).IsEmpty Then

                    'get backcolor for odd / even item
                    Dim itemBackColor As Color = mBackColor
                    If Not mNextItemIsOdd Then
                        itemBackColor = mEvenBackColor
                    End If

                    'set backcolor
                    optValueTitleColumn.BackColor = itemBackColor

                    'calculate values converted to m/s
                    strafeForce = 0.0
                    strafeOptThrust = 0.0
                    ' Same zero guard as the vertical row. With strafe 100 and horizontal drag 5,
                    ' the baseline is 20.
                    If strafeThrust <> 0.0 And horizontalDrag <> 0.0 Then
                        strafeOptThrust = strafeThrust / horizontalDrag
                        ' The modifiers are the same as for the vertical row, so the two rows
                        ' differ only by the drag value.
                        strafeForce = strafeThrust * GetModificationValue("strafethrust") / (horizontalDrag * GetModificationValue("drag"))
                    End If

                    'set forecolor green if > opt, red if < opt
                    optValueTitleColumn.ForeColor = mForeColor
                    If strafeForce > strafeOptThrust Then optValueTitleColumn.ForeColor = Color.Green
                    If strafeForce < strafeOptThrust Then optValueTitleColumn.ForeColor = Color.DarkRed

                    optValueTitleColumn.Text = Format(strafeForce, "### ### ### ##0.0").Trim() & module_translate.Languages.GetText(" {1001,113}").TrimEnd()
                    headerColumns = New ui_draw.uiGROUP_COLUMN() {optValueTitleColumn}

                    'draw item with caption column and value
                    Dim itemsArray() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, module_translate.Languages.GetText("{1001,9059}").Trim(), headerColumns, g, rect, ui_draw.uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    'add tooltip to tracking item
                    For Each item In itemsArray
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn, ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                If item.Tip.Length > 0 Then
                                    item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(item)
                                End If
                        End Select
                    Next

                End If

                'increment line and flip backcolor
                dy = dy + rect.Height
                mNextItemIsOdd = Not mNextItemIsOdd

                'strafe acceleration m/s2: thrust / (mass * mass_modifier)

                rect = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ui_draw.uiSIZE_GROUP_HEIGHT)
                'only draw item if currently visible
                If Not (RectangleF.Intersect(g.VisibleClipBounds, rect)).IsEmpty Then
                    ' Mass is read only when the acceleration row is visible, since it is needed
                    ' only inside this block.
                    Dim strafeMass As Single = Ship("properties.physics.mass")

                    'get backcolor for odd / even item
                    Dim itemBackColor As Color = mBackColor
                    If Not mNextItemIsOdd Then
                        itemBackColor = mEvenBackColor
                    End If

                    'set backcolor
                    optValueTitleColumn.BackColor = itemBackColor

                    'calculate values converted to m/s2
                    strafeForce = 0.0
                    strafeOptThrust = 0.0
                    ' If mass is zero, the guard keeps the division from running and the row shows
                    ' 0.0.
                    If strafeThrust <> 0.0 And strafeMass <> 0.0 Then
                        strafeOptThrust = strafeThrust / strafeMass
                        ' Here the mass modifier replaces the drag modifier. For example, strafe
                        ' 100, mass 50, strafethrust modifier 1.2 and mass modifier 1.0 give a
                        ' baseline of 2 and a value of 2.4.
                        strafeForce = strafeThrust * GetModificationValue("strafethrust") / (strafeMass * GetModificationValue("mass"))
                    End If

                    'set forecolor green if > opt, red if < opt
                    optValueTitleColumn.ForeColor = mForeColor
                    If strafeForce > strafeOptThrust Then optValueTitleColumn.ForeColor = Color.Green
                    If strafeForce < strafeOptThrust Then optValueTitleColumn.ForeColor = Color.DarkRed

                    ' This row uses a different unit text from the two speed rows.
                    optValueTitleColumn.Text = Format(strafeForce, "### ### ### ##0.0").Trim() & module_translate.Languages.GetText(" {1001,111}").TrimEnd()
                    headerColumns = New ui_draw.uiGROUP_COLUMN() {optValueTitleColumn}

                    'draw item with caption column and value
                    Dim itemsArray() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, module_translate.Languages.GetText("{1001,8560}").Trim(), headerColumns, g, rect, ui_draw.uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    'add tooltip to tracking item
                    For Each item In itemsArray
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn, ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                If item.Tip.Length > 0 Then
                                    item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(item)
                                End If
                        End Select
                    Next

                End If

                'increment line and flip backcolor
                dy = dy + rect.Height
                mNextItemIsOdd = Not mNextItemIsOdd

                'get values for rotation rate
                Dim yaw_thrust = thruster("properties.thrust.yaw")
                ' Declared without a type, so thrust and drag are late-bound values from the node
                ' indexers, and the arithmetic below is resolved at run time.
                Dim yaw_drag = mShip("properties.physics.drag.yaw")

                'yaw rate: thrust / (dragconst * dragmod)

                rect = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ui_draw.uiSIZE_GROUP_HEIGHT)
                strafeForce = 0.0
                strafeOptThrust = 0.0
                ' These rows check for missing values rather than zero. And evaluates both sides,
                ' which makes no difference here because both are simple Nothing tests.
                If yaw_thrust IsNot Nothing And yaw_drag IsNot Nothing Then
                    strafeOptThrust = CSng(yaw_thrust / yaw_drag)
                    ' Yaw applies only the drag modifier, not the rotation thrust modifier. For
                    ' example, thrust 60, drag 3 and drag modifier 0.8 give a baseline of 20 and a
                    ' value of 25, shown green.
                    strafeForce = CSng(yaw_thrust / (yaw_drag * GetModificationValue("drag")))
                End If
                ' Stored on the ship node before the visibility test, so the yaw statistic is
                ' refreshed on every paint, even when the row is scrolled out of view.
                mShip("statistics.yaw") = strafeForce

                If Not (RectangleF.Intersect(g.VisibleClipBounds, rect)).IsEmpty Then
                    Dim itemBackColor As Color = mBackColor
                    If Not mNextItemIsOdd Then
                        itemBackColor = mEvenBackColor
                    End If

                    'draw item with caption column and value
                    optValueTitleColumn.ForeColor = mForeColor
                    If strafeForce > strafeOptThrust Then optValueTitleColumn.ForeColor = Color.Green
                    If strafeForce < strafeOptThrust Then optValueTitleColumn.ForeColor = Color.DarkRed
                    optValueTitleColumn.BackColor = itemBackColor

                    optValueTitleColumn.Text = Format(strafeForce, "### ### ### ##0.0").Trim() & module_translate.Languages.GetText(" {1001,117}").TrimEnd()
                    headerColumns = New ui_draw.uiGROUP_COLUMN() {optValueTitleColumn}

                    Dim itemsArray() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, module_translate.Languages.GetText("{1001,8054}").Trim(), headerColumns, g, rect, ui_draw.uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    'add tooltip to tracking item
                    For Each item In itemsArray
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn, ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                If item.Tip.Length > 0 Then
                                    item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(item)
                                End If
                        End Select
                    Next

                End If

                'increment line and flip backcolor
                dy = dy + rect.Height
                mNextItemIsOdd = Not mNextItemIsOdd

                'get values for rotation rate
                Dim pitch_thrust = thruster("properties.thrust.pitch")
                ' Pitch drag comes from the ship and pitch thrust from the thruster resolved in
                ' the slot loop.
                Dim pitch_drag = mShip("properties.physics.drag.pitch")

                'pitch rate: (thrust * modifier) / (dragconst * dragmod)

                rect = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ui_draw.uiSIZE_GROUP_HEIGHT)
                strafeForce = 0.0
                strafeOptThrust = 0.0
                ' If either value is missing, the row shows 0.0 in the default colour, and 0.0 is
                ' stored as the pitch statistic.
                If pitch_thrust IsNot Nothing And pitch_drag IsNot Nothing Then
                    strafeOptThrust = CSng(pitch_thrust / pitch_drag)
                    ' Unlike yaw, pitch also applies the rotation thrust modifier. Thrust 60, drag
                    ' 3, rotationthrust 1.5 and drag modifier 1.0 give 30 against a baseline of
                    ' 20.
                    strafeForce = CSng((pitch_thrust * GetModificationValue("rotationthrust")) / (pitch_drag * GetModificationValue("drag")))
                End If
                ' Written whether or not the row is visible, the same as the yaw statistic.
                mShip("statistics.pitch") = strafeForce

                If Not (RectangleF.Intersect(g.VisibleClipBounds, rect)).IsEmpty Then
                    Dim itemBackColor As Color = mBackColor
                    If Not mNextItemIsOdd Then
                        itemBackColor = mEvenBackColor
                    End If

                    'draw item with caption column and value
                    optValueTitleColumn.ForeColor = mForeColor
                    If strafeForce > strafeOptThrust Then optValueTitleColumn.ForeColor = Color.Green
                    If strafeForce < strafeOptThrust Then optValueTitleColumn.ForeColor = Color.DarkRed
                    optValueTitleColumn.BackColor = itemBackColor

                    optValueTitleColumn.Text = Format(strafeForce, "### ### ### ##0.0").Trim() & module_translate.Languages.GetText(" {1001,117}").TrimEnd()
                    headerColumns = New ui_draw.uiGROUP_COLUMN() {optValueTitleColumn}

                    Dim itemsArray() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, module_translate.Languages.GetText("{1001,8055}").Trim(), headerColumns, g, rect, ui_draw.uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    'add tooltip to tracking item
                    For Each item In itemsArray
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn, ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                If item.Tip.Length > 0 Then
                                    item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(item)
                                End If
                        End Select
                    Next

                End If

                'increment line and flip backcolor
                dy = dy + rect.Height
                mNextItemIsOdd = Not mNextItemIsOdd

                'get values for rotation rate
                Dim roll_thrust = thruster("properties.thrust.roll")
                ' Roll uses the same formula as pitch, with the thruster's roll thrust and the
                ' ship's roll drag.
                Dim roll_drag = mShip("properties.physics.drag.roll")

                'roll rate: (thrust * modifier) / (dragconst * dragmod)

                rect = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ui_draw.uiSIZE_GROUP_HEIGHT)
                strafeForce = 0.0
                strafeOptThrust = 0.0
                If roll_thrust IsNot Nothing And roll_drag IsNot Nothing Then
                    strafeOptThrust = CSng(roll_thrust / roll_drag)
                    ' For example, thrust 40, drag 2, rotationthrust 1.0 and drag modifier 1.25
                    ' give 16 against a baseline of 20, which is shown dark red.
                    strafeForce = CSng((roll_thrust * GetModificationValue("rotationthrust")) / (roll_drag * GetModificationValue("drag")))
                End If
                ' Stored before the row is drawn, so it always reflects this paint's thruster and
                ' modifiers.
                mShip("statistics.roll") = strafeForce

                If Not (RectangleF.Intersect(g.VisibleClipBounds, rect)).IsEmpty Then
                    Dim itemBackColor As Color = mBackColor
                    If Not mNextItemIsOdd Then
                        itemBackColor = mEvenBackColor
                    End If

                    'draw item with caption column and value
                    optValueTitleColumn.ForeColor = mForeColor
                    If strafeForce > strafeOptThrust Then optValueTitleColumn.ForeColor = Color.Green
                    If strafeForce < strafeOptThrust Then optValueTitleColumn.ForeColor = Color.DarkRed
                    optValueTitleColumn.BackColor = itemBackColor

                    optValueTitleColumn.Text = Format(strafeForce, "### ### ### ##0.0").Trim() & module_translate.Languages.GetText(" {1001,117}").TrimEnd()
                    headerColumns = New ui_draw.uiGROUP_COLUMN() {optValueTitleColumn}

                    Dim itemsArray() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, module_translate.Languages.GetText("{1001,8056}").Trim(), headerColumns, g, rect, ui_draw.uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    'add tooltip to tracking item
                    For Each item In itemsArray
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn, ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                If item.Tip.Length > 0 Then
                                    item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(item)
                                End If
                        End Select
                    Next

                End If

                'increment line and flip backcolor
                dy = dy + rect.Height
                ' This final advance leaves dy below the roll row for whatever the caller draws
                ' next.
                mNextItemIsOdd = Not mNextItemIsOdd

            End If

        End If

    End Sub

#End Region


#Region "Military"

    ''' <summary>
    ''' The caption rectangle starts one cell height to the right of dx. The selector rectangle
    ''' starts after the widest sample caption plus a 5 px gap and runs to 5 px short of the right
    ''' edge. For example, dx 10, cell height 20, caption width 120 and clip width 600 give a left
    ''' of 155 and a width of 440.
    ''' </summary>
    Private Sub GetMilitaryParamsRectangles(g As System.Drawing.Graphics, dx As Integer, dy As Integer, height As Integer, ByRef captionRect As Rectangle, ByRef selectorRect As Rectangle)

        ' Spans to 10 px short of the right edge, so the caption rectangle overlaps the selector.
        ' Caption text is expected to stay within the measured caption width.
        captionRect = ui_draw.uiGetRectangle(dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - ui_draw.uiSIZE_CELL_HEIGHT - 10), height)

        Dim maxCaptionWidth As Integer = GetMaxCaptionWidth(g, ui_draw.uiF_NORMAL)
        ' The left position is kept in a field, so code drawing later rows can line up with it
        ' without remeasuring.
        weaponSelectorLeft = dx + ui_draw.uiSIZE_CELL_HEIGHT + maxCaptionWidth + 5
        ' Becomes zero or negative when the captions are wider than the visible area.
        weaponSelectorWidth = CInt(g.VisibleClipBounds.Width - weaponSelectorLeft - 5)

        selectorRect = ui_draw.uiGetRectangle(weaponSelectorLeft, dy, weaponSelectorWidth, height)

    End Sub

    ''' <summary>
    ''' Returns the widest of three translated sample captions in the given font. The measurement is
    ''' rounded to an integer, so the result can be half a pixel short of the real width.
    ''' </summary>
    Private Function GetMaxCaptionWidth(g As System.Drawing.Graphics, font As Font) As Integer
        ' Measures these fixed samples rather than the actual captions, so a longer real caption
        ' will run into the selector column.
        Dim exampleTexts() As String = {module_translate.Languages.GetText("{1001,8031}:"), module_translate.Languages.GetText("{1001,66} {1001,48}00"), module_translate.Languages.GetText("{1001,48} {1001,13205}")}

        Dim maxWidth As Integer = 0
        For Each item In exampleTexts
            ' CInt rounds the float width to the nearest integer, with halves going to the even
            ' number.
            Dim w As Integer = CInt(g.MeasureString(item, font).Width)
            If w > maxWidth Then maxWidth = w
        Next

        Return maxWidth
    End Function

#End Region

#End Region

End Class
