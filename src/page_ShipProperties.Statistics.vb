Partial Public Class page_ShipProperties
    Inherits ui_Page_Template

#Region "Members"

#End Region

#Region "Statistics"

    Private Sub Paint_Ship_Military_Value(g As Graphics, dx As Integer, ByRef dy As Integer, caption As String, value As Single, units As String)
        Dim r As New Rectangle

        Dim content As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim cells() As uiGROUP_COLUMN = Nothing

        ' The row runs from dx to 5 pixels short of the visible right edge, at the fixed group
        ' height.
        r = uiGetRectangle(dx, dy,
                           g.VisibleClipBounds.Width - dx - 5,
                           uiSIZE_GROUP_HEIGHT)

        ' Rows outside the clip area are not drawn, but dy still advances below, so the rows after
        ' them keep their positions.
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            Dim backColor As Color = mBackColor
            ' mNextItemIsOdd picks the alternating row colour; it is not changed here.
            If mNextItemIsOdd = False Then backColor = mEvenBackColor

            content.BackColor = backColor
            ' CInt rounds to the nearest integer, with halves going to even. For example, 12345.6
            ' becomes 12346 and formats as "12 346". The format's literal spaces can leave leading
            ' blanks on small values such as 42, which Trim removes before the units are appended.
            content.Text = Format(CInt(value), "### ### ##0").Trim & " " & units.Trim
            cells = {content}

            Dim items() As uiTRACKED_ITEM

            items = uiDraw_GroupItem(True, caption.Trim, cells, g, r,
                                     uiF_NORMAL, backColor, mForeColor)

            ' Only column and text items with a non-empty tip get a ToolTip and are added to
            ' mTrackedItems for later hover handling.
            For Each i In items
                Select Case i.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If i.Tip.Length Then
                            i.ToolTip = New ToolTip
                            mTrackedItems.Add(i)
                        End If
                End Select
            Next

        End If

        ' dy advances by the full row height even when nothing was drawn.
        dy += r.Height
    End Sub

    Private Function GetSelectedPart(nodeName As String) As xml_node

        ' A Nothing name, or any name other than the three cases, returns Nothing.
        If nodeName Is Nothing Then Return Nothing

        Dim part As xml_node = Nothing
        Dim name As String
        Dim path As String

        Select Case nodeName
            Case "engines"

                ' A special ship's default loadout fixes the engine by macro name, overriding any
                ' remembered choice.
                If IsSpecialShip() AndAlso mShip.Item("properties.loadouts.loadout.id") = "default" AndAlso mShip.Item("properties.loadouts.loadout.macros.engine") IsNot Nothing Then

                    Dim node As xml_node = mShip.Item("properties.loadouts.loadout.macros.engine")
                    Dim part_name As String = mShip.Item("properties.loadouts.loadout.macros.engine.macro")
                    path = "special"
                    ' The "special" group is searched first; if the macro isn't there, the group
                    ' named by the ship's first equipment entry is tried.
                    Dim src_part_node As Object = module_ship.ShipResources(nodeName & "." & path)

                    If src_part_node Is Nothing OrElse Not src_part_node.nodes.contains(part_name) Then
                        path = mShipEquipment.Item(nodeName).Nodes(1).Name
                        src_part_node = module_ship.ShipResources(nodeName & "." & path)
                    End If

                    ' If neither group holds the macro, part stays Nothing and mSelectedEngine
                    ' keeps its earlier value.
                    If src_part_node IsNot Nothing AndAlso src_part_node.nodes.contains(part_name) Then
                        part = src_part_node.nodes(part_name)
                        mSelectedEngine = part("name")
                    End If
                Else
                    If mShipEquipment.Item(nodeName) IsNot Nothing AndAlso mShipEquipment.Item(nodeName).Nodes.Count > 0 Then
                        path = mShipEquipment.Item(nodeName).Nodes(1).Name

                        If module_ship.ShipResources(nodeName & "." & path) Is Nothing Then
                            Return Nothing
                        End If

                        ' The remembered engine is kept only if the current group still contains
                        ' it; otherwise the entry at index 1 becomes the new choice.
                        If mSelectedEngine Is Nothing OrElse Not module_ship.ShipResources(nodeName & "." & path).Nodes.Contains(mSelectedEngine) Then
                            part = module_ship.ShipResources(nodeName & "." & path).Nodes(1)
                            mSelectedEngine = part("name")
                        Else
                            part = module_ship.ShipResources(nodeName & "." & path).Nodes(mSelectedEngine)
                        End If
                    End If
                End If

            Case "thrusters"

                If IsSpecialShip() AndAlso mShip.Item("properties.loadouts.loadout.id") = "default" AndAlso mShip.Item("properties.loadouts.loadout.virtualmacros.thruster") IsNot Nothing Then
                    Dim node As xml_node = mShip.Item("properties.loadouts.loadout.virtualmacros.thruster")
                    name = mShip.Item("properties.loadouts.loadout.virtualmacros.thruster.macro")

                    ' Thrusters use the opposite order from engines: the equipment group is
                    ' searched first, then the ".special" group.
                    Dim src_node As Object = Nothing
                    If mShipEquipment.Item(nodeName) IsNot Nothing AndAlso mShipEquipment.Item(nodeName).Nodes.Count > 0 Then
                        path = mShipEquipment.Item(nodeName).Nodes(1).Name
                        src_node = module_ship.ShipResources(nodeName & "." & path)
                    End If

                    If src_node IsNot Nothing AndAlso src_node.nodes.contains(name) Then
                        part = src_node.nodes(name)
                        mSelectedThruster = part("name")
                    Else
                        src_node = module_ship.ShipResources(nodeName & ".special")
                        If src_node IsNot Nothing AndAlso src_node.nodes.contains(name) Then
                            part = src_node.nodes(name)
                            mSelectedThruster = part("name")
                        End If
                    End If

                Else
                    If mShipEquipment.Item(nodeName) IsNot Nothing AndAlso Not mShipEquipment.Item(nodeName).Nodes.Count = 0 Then
                        path = mShipEquipment.Item(nodeName).Nodes(1).Name
                        If module_ship.ShipResources(nodeName & "." & path) Is Nothing Then
                            Return Nothing
                        End If

                        ' Same keep-or-fall-back rule as for engines, applied to
                        ' mSelectedThruster.
                        If mSelectedThruster Is Nothing OrElse Not module_ship.ShipResources(nodeName & "." & path).Nodes.Contains(mSelectedThruster) Then
                            part = module_ship.ShipResources(nodeName & "." & path).Nodes(1)
                            mSelectedThruster = part("name")
                        Else
                            part = module_ship.ShipResources(nodeName & "." & path).Nodes(mSelectedThruster)
                        End If
                    End If
                End If

            Case "shields"
                ' Shields have no special-loadout branch; they always use the remembered-or-first
                ' rule.
                If mShipEquipment.Item(nodeName) IsNot Nothing AndAlso mShipEquipment.Item(nodeName).Nodes.Count > 0 Then
                    path = mShipEquipment.Item(nodeName).Nodes(1).Name
                    If module_ship.ShipResources(nodeName & "." & path) Is Nothing Then
                        Return Nothing
                    End If

                    If mSelectedShield Is Nothing OrElse Not module_ship.ShipResources(nodeName & "." & path).Nodes.Contains(mSelectedShield) Then
                        part = module_ship.ShipResources(nodeName & "." & path).Nodes(1)
                        mSelectedShield = part("name")
                    Else
                        part = module_ship.ShipResources(nodeName & "." & path).Nodes(mSelectedShield)
                    End If
                End If
        End Select

        ' Nothing is returned when no matching part was found.
        Return part

    End Function

#End Region

End Class
