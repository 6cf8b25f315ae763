Partial Public Class page_ShipProperties
    Inherits ui_Page_Template

    ''' <summary>
    ''' Draws up to three collapsible groups (chassis, shields, engines) starting at (dx, dy), and
    ''' leaves dy just below the last drawn row because it is passed ByRef. Each caption and row is
    ''' drawn only when its rectangle meets g.VisibleClipBounds, but dy still advances, so
    ''' off-screen parts keep their place in the layout. Visible collapsers and rows with tooltip
    ''' text are appended to mTrackedItems.
    ''' </summary>
    Private Sub Paint_Properties(g As Graphics, dx As Integer, ByRef dy As Integer)
        Dim rect As Rectangle = Nothing
        ' Declared As Object because it holds strings, numbers and products in turn. The
        ' arithmetic and comparisons on it below are resolved by late binding at run time.
        Dim caption As Object
        Dim groupname$
        Dim rparam As Rectangle = Nothing
        Dim rvalue As Rectangle = Nothing
        Dim param_node As xml_node = Nothing
        Dim cell As uiGROUP_COLUMN
        Dim cells() As uiGROUP_COLUMN
        Dim items() As uiTRACKED_ITEM
        Dim item As uiTRACKED_ITEM
        Dim itemBackColor As Color

        ' With no equipment node the method draws nothing and leaves dy unchanged.
        If Not mShipEquipment Is Nothing Then
            ' Properties
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            ' Group key. mGroups is indexed with it right after SetGroup, to read the Collapsed
            ' state and to tag the collapser.
            groupname = "chassis"
            SetGroup(groupname, Nothing, True)
            ' Each group restarts the stripe. The first row gets mBackColor, then rows alternate
            ' with mEvenBackColor as mNextItemIsOdd flips.
            mNextItemIsOdd = True
            ' Clip culling: nothing is drawn or tracked for a caption outside the visible region,
            ' but its height is still added to dy.
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                ' draw group caption
                items = uiDraw_GroupCaption(True, Languages.GetText("{1001,8008}"), Nothing, mGroups(groupname).Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                ' Indexes items(0) directly, so the caption call must return at least one item.
                ' The collapser found in the loop is tagged with the same group as well.
                items(0).Tag = mGroups(groupname)
                For Each item In items
                    Select Case item.Style
                        ' The collapser is always tracked, carrying its group in Tag. Text and
                        ' column items are tracked only when they have tip text.
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            item.Tag = mGroups(groupname)
                            mTrackedItems.Add(item)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            ' An item with an empty Tip gets no ToolTip and is not tracked.
                            If item.Tip.Length <> 0 Then
                                item.ToolTip = New ToolTip()
                                mTrackedItems.Add(item)
                            End If
                    End Select
                Next item
            End If
            ' Added even when the caption was culled, so rows below land at the same y as in a
            ' full paint.
            dy += rect.Height

            ' A collapsed group contributes only its caption height to dy.
            If Not mGroups(groupname).Collapsed Then
                ' прорисовка параметров корабля
                rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' The ship modification block is drawn only when a modification exists and its
                ' first row is visible. Otherwise it is skipped entirely, with no delimiter and no
                ' extra 3 pixels.
                If Not mShip("modification.ship") Is Nothing And Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                    ' get rectangles for military param
                    GetMilitaryParamsRectangles(g, dx, dy, uiSIZE_CELL_HEIGHT, rparam, rvalue)
                    ' get corp param
                    param_node = GetShipModificationParams(mShip("modification.ship"), "ship", True)
                    ' draw item
                    Paint_Ship_military_Modification(g, dx, dy, param_node, rparam, rvalue)
                    ' finalise
                    mNextItemIsOdd = Not mNextItemIsOdd
                    ' draw delimiter
                    Dim delimiterPen As New Pen(Color.LightGray, 1)
                    ' The line runs from the indented x to rect.Width + 5, which equals the clip
                    ' width minus dx. With a clip width of 400 and dx 10, rect.Width is 385 and
                    ' the line ends at x = 390.
                    g.DrawLine(delimiterPen, dx + uiSIZE_CELL_HEIGHT, dy, rect.Width + 5, dy)
                    delimiterPen.Dispose()
                    ' Leaves a 3-pixel gap under the delimiter before the next row.
                    dy += 3
                End If
                ' конструкция
                cell = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                ' The single cell created above is reused for every row. Only BackColor, Text and
                ' ForeColor are changed per row, and the type, prestige and crew rows keep the
                ' constructor's colours because they come before any ForeColor assignment.
                cells = Nothing
                ' Rows are indented by one cell height under the caption. The indent is undone
                ' once the last chassis row is drawn.
                dx += uiSIZE_CELL_HEIGHT
                ' A row is emitted only when the value is present. A missing value takes no height
                ' and does not flip the stripe.
                caption = Ship("properties.ship.type")
                If Not caption Is Nothing Then
                    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                        ' Picks the stripe colour: mBackColor on odd rows, mEvenBackColor on even
                        ' rows.
                        itemBackColor = mBackColor : If Not mNextItemIsOdd Then itemBackColor = mEvenBackColor
                        cell.BackColor = itemBackColor
                        ' The type value is turned into the resource key "classes.<type>.name",
                        ' which is then translated; a type X looks up "classes.X.name".
                        cell.Text = Languages.GetText(ShipResources("classes." & caption & ".name"))
                        cells = New uiGROUP_COLUMN() {cell}
                        items = uiDraw_GroupItem(True, Languages.GetText("{1001,9051}").Trim, cells, g, rect, uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each item In items
                            Select Case item.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If item.Tip.Length <> 0 Then
                                        item.ToolTip = New ToolTip()
                                        mTrackedItems.Add(item)
                                    End If
                            End Select
                        Next item
                    End If
                    ' Advances dy and flips the stripe whether or not the row was visible, so the
                    ' striping stays the same while scrolling.
                    dy += rect.Height
                    mNextItemIsOdd = Not mNextItemIsOdd
                End If
                ' престиж
                caption = GetShipPrestige(Ship("macro"), True)
                ' GetShipPrestige's result is cast with DirectCast below, so any non-Nothing
                ' result must already be a String or the cast throws InvalidCastException.
                If Not caption Is Nothing Then
                    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                        itemBackColor = mBackColor : If Not mNextItemIsOdd Then itemBackColor = mEvenBackColor
                        cell.BackColor = itemBackColor
                        cell.Text = DirectCast(caption, String)
                        cells = New uiGROUP_COLUMN() {cell}
                        items = uiDraw_GroupItem(True, Languages.GetText("{1001,12920}").Trim, cells, g, rect, uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each item In items
                            Select Case item.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If item.Tip.Length <> 0 Then
                                        item.ToolTip = New ToolTip()
                                        mTrackedItems.Add(item)
                                    End If
                            End Select
                        Next item
                    End If
                    dy += rect.Height
                    mNextItemIsOdd = Not mNextItemIsOdd
                End If
                ' Crew capacity row.
                caption = Ship("properties.people.capacity")
                If Not caption Is Nothing Then
                    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                        itemBackColor = mBackColor : If Not mNextItemIsOdd Then itemBackColor = mEvenBackColor
                        cell.BackColor = itemBackColor
                        ' Shows the stored capacity plus one, so a stored 24 displays as 25. The
                        ' format groups digits in threes with spaces and Trim drops the leading
                        ' spaces left by unused placeholder groups, so 1234567 becomes "1 234
                        ' 567".
                        cell.Text = Format(caption + 1, "### ### ### ##0").Trim()
                        cells = New uiGROUP_COLUMN() {cell}
                        items = uiDraw_GroupItem(True, Languages.GetText("{1001,9078}").Trim, cells, g, rect, uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each item In items
                            Select Case item.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If item.Tip.Length <> 0 Then
                                        item.ToolTip = New ToolTip()
                                        mTrackedItems.Add(item)
                                    End If
                            End Select
                        Next item
                    End If
                    dy += rect.Height
                    mNextItemIsOdd = Not mNextItemIsOdd
                End If
                ' дальность сканирования
                caption = Ship("properties.radar.range") * GetModificationValue("radarrange")
                mShip("statistics.radar_range_max") = caption
                If Not caption Is Nothing Then
                    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                        itemBackColor = mBackColor : If Not mNextItemIsOdd Then itemBackColor = mEvenBackColor
                        ' Colour reflects the radar modification. Because the cell is shared, this
                        ' ForeColor carries into the later rows until mass and hull set their own.
                        cell.ForeColor = GetModificationColor("radarrange")
                        cell.BackColor = itemBackColor
                        ' Displayed in thousands with a localized unit suffix; 45000 shows as "45"
                        ' followed by the unit.
                        cell.Text = Format(caption / 1000, "### ### ### ##0").Trim() & Languages.GetText(" {1001,108}")
                        cells = New uiGROUP_COLUMN() {cell}
                        items = uiDraw_GroupItem(True, Languages.GetText("{1001,2426}").Trim, cells, g, rect, uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each item In items
                            Select Case item.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If item.Tip.Length <> 0 Then
                                        item.ToolTip = New ToolTip()
                                        mTrackedItems.Add(item)
                                    End If
                            End Select
                        Next item
                    End If
                    dy += rect.Height
                    mNextItemIsOdd = Not mNextItemIsOdd
                End If
                ' масса
                caption = Ship("properties.physics.mass") * GetModificationValue("mass")
                If Not caption Is Nothing Then
                    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                        itemBackColor = mBackColor : If Not mNextItemIsOdd Then itemBackColor = mEvenBackColor
                        cell.ForeColor = GetModificationColor("mass")
                        cell.BackColor = itemBackColor
                        ' Masses above 1 are truncated toward zero by Fix and grouped, so 12345.8
                        ' shows "12 345". Values of 1 or less are printed with plain ToString, so
                        ' 0.75 stays "0.75" in the current culture instead of being rounded to a
                        ' whole number.
                        If caption > 1 Then
                            cell.Text = Format(Fix(caption), "### ### ### ##0").Trim() & Languages.GetText(" {1001,116}")
                        Else
                            cell.Text = caption.ToString() & Languages.GetText(" {1001,116}")
                        End If
                        cells = New uiGROUP_COLUMN() {cell}
                        items = uiDraw_GroupItem(True, Languages.GetText("{1001,9052}").Trim, cells, g, rect, uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each item In items
                            Select Case item.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If item.Tip.Length <> 0 Then
                                        item.ToolTip = New ToolTip()
                                        mTrackedItems.Add(item)
                                    End If
                            End Select
                        Next item
                    End If
                    dy += rect.Height
                    mNextItemIsOdd = Not mNextItemIsOdd
                End If
                ' максимальный корпус
                caption = Ship("properties.hull.max") * GetModificationValue("maxhull")
                mShip("statistics.hull_max") = caption
                If Not caption Is Nothing Then
                    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                        itemBackColor = mBackColor : If Not mNextItemIsOdd Then itemBackColor = mEvenBackColor
                        cell.ForeColor = GetModificationColor("maxhull")
                        cell.BackColor = itemBackColor
                        ' Unlike mass, the hull value is not truncated first. The format rounds it
                        ' to a whole number, so 4999.6 shows "5 000".
                        cell.Text = Format(caption, "### ### ### ##0").Trim() & Languages.GetText(" {1001,118}")
                        cells = New uiGROUP_COLUMN() {cell}
                        items = uiDraw_GroupItem(True, Languages.GetText("{1001,9083}").Trim, cells, g, rect, uiF_NORMAL, itemBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each item In items
                            Select Case item.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If item.Tip.Length <> 0 Then
                                        item.ToolTip = New ToolTip()
                                        mTrackedItems.Add(item)
                                    End If
                            End Select
                        Next item
                    End If
                    dy += rect.Height
                    mNextItemIsOdd = Not mNextItemIsOdd
                End If

                ' Restores the group-level x so the shields and engines captions line up with the
                ' chassis caption.
                dx -= uiSIZE_CELL_HEIGHT
            End If

            ' shields
            If Not mShipEquipment("shields") Is Nothing And Not IsSpecialShip() Then
                ' The shields group exists only when the equipment lists shields and IsSpecialShip
                ' is false. Otherwise no caption is drawn and no height is added.
                rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                groupname = "shields"
                SetGroup(groupname, Nothing, True)
                ' The shields group restarts the row striping.
                mNextItemIsOdd = True
                If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                    ' draw group caption
                    items = uiDraw_GroupCaption(True, Languages.GetText("{1001,13205}"), Nothing, mGroups(groupname).Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    items(0).Tag = mGroups(groupname)
                    For Each item In items
                        Select Case item.Style
                            Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                                item.Tag = mGroups(groupname)
                                mTrackedItems.Add(item)
                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                If item.Tip.Length <> 0 Then
                                    item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(item)
                                End If
                        End Select
                    Next item
                End If
                dy += rect.Height

                ' An expanded shields group draws the optional modification block and then the
                ' shield rows.
                If Not mGroups(groupname).Collapsed Then
                    rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                        ' The shield group modification for the ship. If there is none, no
                        ' parameter block or delimiter is drawn.
                        Dim shieldname As xml_node = GetShipShieldGroupModification(mShip, Nothing)
                        If Not shieldname Is Nothing Then
                            ' prepare shield parameters
                            Dim shieldParams As xml_node = GetShipModificationParams(shieldname, "shield", True)
                            ' get rectangles for military param
                            GetMilitaryParamsRectangles(g, dx, dy, uiSIZE_CELL_HEIGHT, rparam, rvalue)
                            ' draw item
                            Paint_Ship_military_Modification(g, dx, dy, shieldParams, rparam, rvalue)
                            ' finalise
                            mNextItemIsOdd = Not mNextItemIsOdd
                            ' draw delimiter
                            Dim delimiterPen As New Pen(Color.LightGray, 1)
                            ' Same delimiter geometry as in the chassis group.
                            g.DrawLine(delimiterPen, dx + uiSIZE_CELL_HEIGHT, dy, rect.Width + 5, dy)
                            delimiterPen.Dispose()
                            dy += 3
                        End If
                    End If
                    ' Called whenever the group is expanded, even when the modification row was
                    ' culled, with x indented by one cell height. Its own drawing starts at the
                    ' current dy.
                    Paint_PropertiesShield(g, dx + uiSIZE_CELL_HEIGHT, dy)
                End If
            End If

            ' The engines group has no condition beyond the equipment check, so its caption always
            ' takes space.
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            groupname = "engines"
            SetGroup(groupname, Nothing, True)
            mNextItemIsOdd = True
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                ' draw group caption
                items = uiDraw_GroupCaption(True, Languages.GetText("{1001,1103}"), Nothing, mGroups(groupname).Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                items(0).Tag = mGroups(groupname)
                For Each item In items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            item.Tag = mGroups(groupname)
                            mTrackedItems.Add(item)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If item.Tip.Length <> 0 Then
                                item.ToolTip = New ToolTip()
                                mTrackedItems.Add(item)
                            End If
                    End Select
                Next item
            End If
            dy += rect.Height

            If Not mGroups(groupname).Collapsed Then

                rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' The engine modification block follows the same rule as the chassis one: it is
                ' drawn only when present and visible.
                If Not mShip("modification.engine") Is Nothing And Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                    ' get rectangles for military param
                    GetMilitaryParamsRectangles(g, dx, dy, uiSIZE_CELL_HEIGHT, rparam, rvalue)
                    ' get corp param
                    param_node = GetShipModificationParams(mShip("modification.engine"), "engine", True)
                    ' draw item
                    Paint_Ship_military_Modification(g, dx, dy, param_node, rparam, rvalue)
                    ' finalise
                    mNextItemIsOdd = Not mNextItemIsOdd
                    ' draw delimiter
                    Dim delimiterPen As New Pen(Color.LightGray, 1)
                    g.DrawLine(delimiterPen, dx + uiSIZE_CELL_HEIGHT, dy, rect.Width + 5, dy)
                    delimiterPen.Dispose()
                    dy += 3
                End If

                ' Engine rows are drawn first and thruster rows after them, both indented one cell
                ' and both starting from the current dy.
                Paint_PropertiesEngine(g, dx + uiSIZE_CELL_HEIGHT, dy)
                Paint_PropertiesThruster(g, dx + uiSIZE_CELL_HEIGHT, dy)

                ' военное оборудование
                rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' The fitted engine item is considered only when the row at the current dy is
                ' visible.
                If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                    ' get military equipment list
                    Dim militaryNode As xml_node = mShip("military.shields")
                    If Not militaryNode Is Nothing Then
                        Dim itemname As Object = Nothing
                        ' The element at index 1 of the engines list is used when the list is
                        ' non-empty; Count converts to True when it is not zero. Its "group" value
                        ' becomes the lookup key.
                        If Not Ship("equipments.engines") Is Nothing AndAlso Ship("equipments.engines").Nodes.Count Then itemname = Ship("equipments.engines").Nodes(1)("group")
                        ' The item is drawn only when that key exists in the node. Otherwise
                        ' nothing is drawn and the counters and shield fields are left untouched.
                        If Not itemname Is Nothing AndAlso militaryNode.Nodes.Contains(itemname) Then
                            ' init signs count
                            weaponItemSignsCount = 0
                            ' init shield capacity/modifier
                            shieldCapacity = 0 : shieldCapacityModifier = 1
                            ' get rectangles for military param
                            GetMilitaryParamsRectangles(g, dx, dy, uiSIZE_CELL_HEIGHT, rparam, rvalue)
                            ' get corp param
                            Dim equipmentNode As xml_node = militaryNode.Nodes(itemname)
                            ' draw item
                            Paint_Ship_Military_Item(g, dx + uiSIZE_CELL_HEIGHT, dy, equipmentNode, equipmentNode("name"))
                            ' Flips the stripe after the item so any row added later keeps
                            ' alternating.
                            mNextItemIsOdd = Not mNextItemIsOdd
                        End If
                    End If
                End If

            End If
        End If

    End Sub

End Class
