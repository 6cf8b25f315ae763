Imports System.Drawing.Drawing2D


Partial Public Class page_ShipProperties
    Inherits ui_Page_Template

    ' ##################################################
    ' private definitions
    ' ##################################################

    ' ##################################################
    ' ##################################################

    Private Sub Paint_PropertiesEngine(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)
        Dim z_rectangle As Rectangle = New Rectangle()
        Dim z_tracked_item As ui_draw.uiTRACKED_ITEM = Nothing
        Dim z_value1 As Single = 0
        Dim z_value2 As Single = 0

        ' One column object is reused for every statistic row below; each row overwrites its text
        ' and colours before drawing, so nothing carries over from the previous row.
        Dim z_columns As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH, ui_draw.uiSTYLES_STATE_ICON.NONE)
        Dim z_columnsArray() As ui_draw.uiGROUP_COLUMN = Nothing
        Dim z_engine1 As xml_node
        Dim z_engine2 As xml_node

        ' The whole engine section is skipped when the equipment has no engines entry, so dy and
        ' the row shading stay unchanged.
        If (IsNothing(mShipEquipment("engines")) = False) Then

            ' Starting engine is the selected part; it is replaced by the last engine found in the
            ' resources in the loop below and is later the source of the boost and travel
            ' multipliers.
            z_engine1 = GetSelectedPart("engines")
            z_engine2 = Nothing
            Dim z_engine2connection As String = Nothing
            Dim z_engineCount As Integer = 0
            Dim z_engineThrust As Double = 0
            Dim z_engineSize As String = Nothing

            ' The name of the engines child at index 1 becomes the size key, so lookups go to
            ' "engines.<name>"; with no children the "special" bucket is used.
            If (mShipEquipment("engines").Nodes.Count > 0) Then z_engineSize = mShipEquipment("engines").Nodes(1).Name Else z_engineSize = "special"

            Dim z_default_allowing As Boolean = True
            ' Every connection whose tags contain the text "engine" counts as one engine slot. The
            ' tags, the virtual flag and the drawing rectangle all come from the last such
            ' connection, while thrust is summed across all slots whose ref resolves to a known
            ' engine.
            For Each z_connection As xml_node In mShip("connections").Nodes
                If (IsNothing(z_connection("tags")) = False) Then
                    If (z_connection("tags").Contains("engine")) Then
                        z_engine2connection = z_connection("tags")
                        z_engineCount = z_engineCount + 1

                        ' A virtual connection turns the engine choice into plain text below
                        ' instead of a drop-list.
                        z_default_allowing = Not CBool(z_connection("virtual"))

                        z_rectangle = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
                        If (z_connection.Nodes.Count > 0 AndAlso IsNothing(z_connection.Nodes(1)("ref")) = False) Then
                            ' The size-specific bucket is searched first, then the special bucket;
                            ' a ref found in neither adds no thrust and leaves z_engine2 as it
                            ' was.
                            If (ShipResources("engines." & z_engineSize).Nodes.Contains(z_connection.Nodes(1)("ref"))) Then
                                z_engine2 = ShipResources("engines." & z_engineSize).Nodes(z_connection.Nodes(1)("ref"))
                                z_engineThrust = z_engineThrust + z_engine2("properties.thrust.forward")
                                z_engine1 = z_engine2
                            Else
                                If (ShipResources("engines.special").Nodes.Contains(z_connection.Nodes(1)("ref"))) Then
                                    z_engine2 = ShipResources("engines.special").Nodes(z_connection.Nodes(1)("ref"))
                                    z_engineThrust = z_engineThrust + z_engine2("properties.thrust.forward")
                                    z_engine1 = z_engine2
                                End If
                            End If

                        Else
                            ' A slot with no ref shows the empty item, but a later slot with a
                            ' resolved ref replaces it.
                            z_engine2 = GetEmptyItem("engine")
                        End If

                    End If
                End If
            Next

            ' With no engine connections at all z_engine2 stays Nothing and no rows are drawn.
            If (IsNothing(z_engine2) = False) Then
                Dim z_name As String = Languages.GetText(z_engine2("properties.identification.name"))

                ' The connection tags are written on the node returned by Clone rather than
                ' directly on the node taken from ShipResources.
                z_engine2 = z_engine2.Clone(True, True)
                z_engine2("connection_tags") = z_engine2connection

                ' The count and drop-list row is drawn only when it intersects the visible clip
                ' area and the ship is not special.
                If (RectangleF.Intersect(g.VisibleClipBounds, z_rectangle).IsEmpty = False And IsSpecialShip() = False) Then
                    Dim z_color As Color = mBackColor
                    If (mNextItemIsOdd = False) Then z_color = mEvenBackColor

                    ' The row label ends with the engine count followed by "x", for example "...:
                    ' 2 x", and the drop-list is placed after it.
                    Dim z_count_text As String = Languages.GetText("{1001,8071}: ") & z_engineCount.ToString & " x"
                    Dim z_dx As Integer
                    Dim z_array() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, z_count_text, Nothing, g, z_rectangle, ui_draw.uiF_NORMAL, z_color, mForeColor)
                    ' Only group columns and text items that carry tooltip text are kept in
                    ' mTrackedItems; the other returned items are dropped.
                    For Each z_tracked_item In z_array
                        If (z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn Or z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Text) Then
                            If (z_tracked_item.Tip.Length <> 0) Then
                                z_tracked_item.ToolTip = New ToolTip()
                                mTrackedItems.Add(z_tracked_item)
                            End If
                        End If
                    Next

                    ' The extra "_" in the measured string leaves a gap of one character between
                    ' the count text and the drop-list.
                    z_dx = dx + g.MeasureString(z_count_text & "_", ui_draw.uiF_NORMAL).Width
                    z_rectangle = ui_draw.uiGetRectangle(z_dx, dy, g.VisibleClipBounds.Width - 5 - z_dx, ui_draw.uiSIZE_CELL_HEIGHT)

                    ' z_tracked_item still holds the last element of z_array here, so the
                    ' drop-list is drawn only if the group item call returned at least one item.
                    If (IsNothing(z_tracked_item) = False) Then
                        z_tracked_item = ui_draw.uiDRAW_DropList(z_name, g, z_rectangle, mForeColor, z_color, False, z_default_allowing)
                        If (z_default_allowing) Then
                            ' When the engine can be changed, the drop-list keeps the cloned
                            ' engine node in Tag; otherwise the item is restyled as plain text and
                            ' carries no node.
                            z_tracked_item.Tag = z_engine2 ' store equipment data
                        Else
                            z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Text
                        End If

                        If (z_tracked_item.Tip.Length <> 0) Then z_tracked_item.ToolTip = New ToolTip()
                        mTrackedItems.Add(z_tracked_item)
                    End If
                End If
                ' For special ships the count row takes up no height and does not flip the
                ' shading, so the statistics start directly at dy.
                If (IsSpecialShip() = False) Then
                    dy = dy + ui_draw.uiSIZE_GROUP_HEIGHT
                    mNextItemIsOdd = Not mNextItemIsOdd
                End If

                If (IsNothing(z_engine1) = False) Then
                    ' The unmodified thrust sum is kept so each speed can be compared against its
                    ' value without modifications.
                    Dim z_thrust_real As Single = z_engineThrust
                    z_engineThrust = z_engineThrust * GetModificationValue("forwardthrust")

                    ' speed
                    z_rectangle = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
                    ' Speed is thrust divided by forward drag, for example thrust 1000 and drag 4
                    ' give 250 m/s unmodified; with a forwardthrust factor of 1.1 and a drag
                    ' factor of 1.0 the result is 1100 / 4 = 275.
                    Dim z_drag As Single = mShip("properties.physics.drag.forward")
                    Dim z_speed As Single = 0
                    Dim z_speedOld As Single = 0
                    ' Zero drag leaves both speeds at 0 rather than dividing by zero.
                    If (z_drag <> 0) Then

                        ' real speed, without drive and upgrades
                        z_speedOld = z_thrust_real / z_drag

                        ' speed
                        z_speed = z_engineThrust / (z_drag * GetModificationValue("drag"))

                    End If
                    ' The statistic is stored on the ship node whether or not the row is visible,
                    ' so the stored values are refreshed on every paint.
                    mShip("statistics.speed") = CInt(z_speed)

                    If (RectangleF.Intersect(g.VisibleClipBounds, z_rectangle).IsEmpty = False) Then
                        Dim z_color As Color = mBackColor
                        If (mNextItemIsOdd = False) Then z_color = mEvenBackColor
                        z_columns.ForeColor = mForeColor
                        ' Green marks a modified speed above the unmodified one and dark red marks
                        ' one below it, so in the example 275 versus 250 shows green.
                        If (z_speed > z_speedOld) Then z_columns.ForeColor = Color.Green Else If (z_speed < z_speedOld) Then z_columns.ForeColor = Color.DarkRed
                        z_columns.BackColor = z_color
                        z_value1 = z_speed
                        ' The custom format groups digits with literal spaces, so 1234567 becomes
                        ' "1 234 567"; small values leave leading spaces from the unused
                        ' placeholders, which Trim removes.
                        z_columns.Text = Format(CInt(z_value1), "### ### ### ##0").Trim() & Languages.GetText(" {1001,113}").TrimEnd() ' m/s
                        z_columnsArray = New ui_draw.uiGROUP_COLUMN() {z_columns}
                        Dim z_array() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, Languages.GetText("{1001,9054}").Trim(), z_columnsArray, g, z_rectangle, ui_draw.uiF_NORMAL, z_color, mForeColor)
                        For Each z_tracked_item In z_array
                            If (z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn Or z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Text) Then
                                If (z_tracked_item.Tip.Length <> 0) Then
                                    z_tracked_item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(z_tracked_item)
                                End If
                            End If
                        Next
                    End If
                    ' Every statistic row advances dy and flips the shading even when it was not
                    ' drawn, so off-screen rows still take up their space and the alternation
                    ' stays stable while scrolling.
                    dy = dy + z_rectangle.Height
                    mNextItemIsOdd = Not mNextItemIsOdd


                    ' acceleration
                    Dim z_mass As Object = mShip("properties.physics.mass") * GetModificationValue("mass")
                    z_value1 = 0
                    ' Acceleration is the modified thrust divided by the modified mass, for
                    ' example 1100 / 50 gives 22.
                    If (Not IsNothing(z_mass)) Then z_value1 = z_engineThrust / z_mass

                    mShip("statistics.acceleration") = CInt(z_value1)

                    z_rectangle = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
                    If (RectangleF.Intersect(g.VisibleClipBounds, z_rectangle).IsEmpty = False) Then
                        Dim z_color As Color = mBackColor
                        If (mNextItemIsOdd = False) Then z_color = mEvenBackColor
                        ' Unlike the speed rows, the colour here comes from GetModificationColor
                        ' for forward thrust rather than from a comparison with the unmodified
                        ' value.
                        z_columns.ForeColor = GetModificationColor("forwardthrust")
                        z_columns.BackColor = z_color
                        z_columns.Text = Format(CInt(z_value1), "### ### ### ##0").Trim() & Languages.GetText(" {1001,111}").TrimEnd()
                        z_columnsArray = New ui_draw.uiGROUP_COLUMN() {z_columns}
                        Dim z_array() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, Languages.GetText("{1001,9053}").Trim(), z_columnsArray, g, z_rectangle, ui_draw.uiF_NORMAL, z_color, mForeColor)
                        For Each z_tracked_item In z_array
                            If (z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn Or z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Text) Then
                                If (z_tracked_item.Tip.Length <> 0) Then
                                    z_tracked_item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(z_tracked_item)
                                End If
                            End If
                        Next
                    End If
                    dy = dy + z_rectangle.Height
                    mNextItemIsOdd = Not mNextItemIsOdd

                    ' boost
                    z_rectangle = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
                    ' The boost multiplier comes from z_engine1, the last engine found, or the
                    ' selected part if no slot resolved.
                    Dim z_boost As Object = z_engine1("properties.boost.thrust")
                    ' The unmodified boost is the unmodified speed times the multiplier, and the
                    ' modified boost also applies the boostthrust factor; with a multiplier of 8
                    ' the example gives 250 * 8 = 2000 against 275 * 8 = 2200, shown in green.
                    z_value2 = z_speedOld * z_boost
                    z_value1 = z_speed * z_boost * GetModificationValue("boostthrust")
                    mShip("statistics.boost") = CInt(z_value1)
                    If (RectangleF.Intersect(g.VisibleClipBounds, z_rectangle).IsEmpty = False) Then
                        Dim z_color As Color = mBackColor
                        If (mNextItemIsOdd = False) Then z_color = mEvenBackColor
                        z_columns.ForeColor = mForeColor
                        If (z_value1 > z_value2) Then z_columns.ForeColor = Color.Green Else If (z_value1 < z_value2) Then z_columns.ForeColor = Color.DarkRed
                        z_columns.BackColor = z_color
                        z_columns.Text = Format(CInt(z_value1), "### ### ### ##0").Trim() & Languages.GetText(" {1001,113}").TrimEnd() ' m/s
                        z_columnsArray = New ui_draw.uiGROUP_COLUMN() {z_columns}
                        Dim z_array() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, Languages.GetText("{1001,8052}").Trim(), z_columnsArray, g, z_rectangle, ui_draw.uiF_NORMAL, z_color, mForeColor)
                        For Each z_tracked_item In z_array
                            If (z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn Or z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Text) Then
                                If (z_tracked_item.Tip.Length <> 0) Then
                                    z_tracked_item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(z_tracked_item)
                                End If
                            End If
                        Next
                    End If
                    dy = dy + z_rectangle.Height
                    mNextItemIsOdd = Not mNextItemIsOdd

                    ' travel
                    z_rectangle = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
                    ' Travel speed follows the boost pattern, using the engine's travel multiplier
                    ' and the travelthrust modification factor.
                    Dim z_travel As Object = z_engine1("properties.travel.thrust")
                    z_value2 = z_speedOld * z_travel
                    z_value1 = z_speed * z_travel * GetModificationValue("travelthrust")
                    mShip("statistics.travel") = CInt(z_value1)
                    If (RectangleF.Intersect(g.VisibleClipBounds, z_rectangle).IsEmpty = False) Then
                        Dim z_color As Color = mBackColor
                        If (mNextItemIsOdd = False) Then z_color = mEvenBackColor
                        z_columns.ForeColor = mForeColor
                        If (z_value1 > z_value2) Then z_columns.ForeColor = Color.Green Else If (z_value1 < z_value2) Then z_columns.ForeColor = Color.DarkRed
                        z_columns.BackColor = z_color
                        z_columns.Text = Format(CInt(z_value1), "### ### ### ##0").Trim() & Languages.GetText(" {1001,113}").TrimEnd() ' m/s
                        z_columnsArray = New ui_draw.uiGROUP_COLUMN() {z_columns}
                        Dim z_array() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, Languages.GetText("{1001,8053}").Trim(), z_columnsArray, g, z_rectangle, ui_draw.uiF_NORMAL, z_color, mForeColor)
                        For Each z_tracked_item In z_array
                            If (z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn Or z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Text) Then
                                If (z_tracked_item.Tip.Length <> 0) Then
                                    z_tracked_item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(z_tracked_item)
                                End If
                            End If
                        Next
                    End If
                    dy = dy + z_rectangle.Height
                    mNextItemIsOdd = Not mNextItemIsOdd

                    ' stability
                    z_rectangle = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
                    ' Drive stability is read straight from the ship properties; engines and
                    ' modifications do not affect it, so it always uses the normal foreground
                    ' colour.
                    Dim z_stability As Object = mShip("properties.traveldrivestability.maxvalue")
                    If (RectangleF.Intersect(g.VisibleClipBounds, z_rectangle).IsEmpty = False) Then
                        Dim z_color As Color = mBackColor
                        If (mNextItemIsOdd = False) Then z_color = mEvenBackColor
                        z_columns.ForeColor = mForeColor
                        z_columns.BackColor = z_color
                        z_columns.Text = Format(CInt(z_stability), "### ### ### ##0").Trim() & Languages.GetText(" {1001,119}").TrimEnd() ' m
                        z_columnsArray = New ui_draw.uiGROUP_COLUMN() {z_columns}
                        Dim z_array() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, Languages.GetText("{1001,13227}").Trim(), z_columnsArray, g, z_rectangle, ui_draw.uiF_NORMAL, z_color, mForeColor)
                        For Each z_tracked_item In z_array
                            If (z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn Or z_tracked_item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Text) Then
                                If (z_tracked_item.Tip.Length <> 0) Then
                                    z_tracked_item.ToolTip = New ToolTip()
                                    mTrackedItems.Add(z_tracked_item)
                                End If
                            End If
                        Next
                    End If
                    ' The final advance leaves dy below the stability row, and because dy is
                    ' passed ByRef the caller continues laying out from there.
                    dy = dy + z_rectangle.Height
                    mNextItemIsOdd = Not mNextItemIsOdd

                End If

            End If

        End If

    End Sub

End Class
