Partial Public Class page_ShipProperties
    Inherits ui_Page_Template

    ''' <summary>
    ''' Draws one equipment node as a collapsible group: a caption with its total count, then one
    ''' row per child unless the group is collapsed. dy is ByRef and grows by every caption and row
    ''' height, drawn or not, so the caller's next node starts below this one. A node without
    ''' children draws nothing and leaves dy unchanged.
    ''' </summary>
    Private Sub Paint_EquipmentNode(ByVal g As Graphics,
                           ByVal dx As Integer,
                           ByRef dy As Integer,
                           ByVal node As xml_node,
                           ByVal parentId As String)

        Dim r0 As Rectangle = ui_draw.uiGetRectangle(dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - ui_draw.uiSIZE_CELL_HEIGHT, ui_draw.uiSIZE_GROUP_HEIGHT)
        If node.Nodes.Count <> 0 Then

            ' The id joins the parent id and the node name, so nodes with the same name under
            ' different parents keep separate collapse state.
            Dim id_group As String = parentId & "." & node.Name
            ' Called before mGroups(id_group) is read below for the collapsed flag.
            SetGroup(id_group, Nothing, True)

            r0 = ui_draw.uiGetRectangle(dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - ui_draw.uiSIZE_CELL_HEIGHT, ui_draw.uiSIZE_GROUP_HEIGHT)

            Dim c1 As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim c2 As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim gcX() As ui_draw.uiGROUP_COLUMN = Nothing
            Dim nUC As Integer = 0
            If node.Item("column_names") IsNot Nothing Then nUC = node.Item("column_names").Split("|").Length
            ' Drawing is skipped when the caption lies outside the visible clip, but dy still
            ' advances below.
            If Not RectangleF.Intersect(g.VisibleClipBounds, r0).IsEmpty Then
                If node.Item("column_names") IsNot Nothing Then

                    ' Column headers come as one "|"-separated string. One entry gives a single
                    ' value column; two give a count column followed by a value column.
                    Dim list As IList(Of String) = node.Item("column_names").Split("|")

                    c1.Text = Languages.GetText(list(0)).Trim
                    gcX = {c1}
                    If list.Count = 2 Then
                        c2.Text = Languages.GetText(list(1)).Trim
                        gcX = {c1, c2}
                    End If
                End If

                ' The caption reads as the name followed by getSubNodesCount in parentheses, so
                ' children with counts 2 and 3 show "(5)".
                Dim aiX() = ui_draw.uiDraw_GroupCaption(True,
                                                        Languages.GetText(node("name")).Trim & " (" & getSubNodesCount(node) & ")",
                                                        gcX,
                                                        mGroups(id_group).Collapsed,
                                                        g,
                                                        r0,
                                                        ui_draw.uiF_BOLD,
                                                        mGroupBackColor,
                                                        mForeColor,
                                                        False, True, Nothing, False, False, False,
                                                        ui_draw.uiSTYLES_STATE_ICON.NONE,
                                                        Nothing, Nothing)
                For Each ai In aiX
                    Select Case ai.Style
                        ' The collapser carries its group object as Tag, so a click on it can
                        ' reach that group's Collapsed flag.
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ai.Tag = mGroups(id_group)
                            mTrackedItems.Add(ai)
                        ' Columns and text are tracked only when they have a tip, each with its
                        ' own new ToolTip.
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn, ui_draw.uiSTYLES_TRACKED_ITEM.Text
                            If ai.Tip.Length <> 0 Then
                                ai.ToolTip = New ToolTip
                                mTrackedItems.Add(ai)
                            End If
                    End Select
                Next
            End If

            dy += r0.Height
            ' Reset so the first row of every group uses mBackColor and the rows alternate from
            ' there.
            mNextItemIsOdd = True

            If Not mGroups(id_group).Collapsed Then
                ' The header column objects are reused for the rows, switched to bold,
                ' right-aligned text.
                c2.Font = ui_draw.uiF_BOLD : c2.BackColor = mBackColor : c2.Format = ui_draw.uiSF_RIGHT
                c1.Font = ui_draw.uiF_BOLD : c1.Format = ui_draw.uiSF_RIGHT : c1.BackColor = mBackColor

                ' Rows are indented one cell height beyond the caption.
                dx += ui_draw.uiSIZE_CELL_HEIGHT
                For Each ns As xml_node In node.Nodes
                    r0 = ui_draw.uiGetRectangle(dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - ui_draw.uiSIZE_CELL_HEIGHT, ui_draw.uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, r0).IsEmpty Then
                        Dim bc As Color = mBackColor
                        If Not mNextItemIsOdd Then
                            bc = mEvenBackColor
                        End If
                        c1.BackColor = bc
                        c2.BackColor = bc

                        ' Text values go through Languages.GetText. Anything else is formatted
                        ' with digits grouped in threes separated by spaces, so 1234567 shows as 1
                        ' 234 567.
                        If TypeOf ns.Item("value") Is String Then
                            c2.Text = Languages.GetText(ns("value"))
                        Else
                            c2.Text = Format(ns.Item("value"), "### ### ###")
                        End If

                        gcX = {c2}
                        ' The count column is added only when the caption declared two column
                        ' names.
                        If nUC = 2 Then
                            c1.Text = Format(ns.Item("count"), "### ### ###")
                            gcX = {c1, c2}
                        End If

                        Dim valueColor As Color = mForeColor
                        ' A row's own valueColor overrides mForeColor for both value columns.
                        If ns("valueColor") IsNot Nothing Then valueColor = ns.Item("valueColor")
                        c1.ForeColor = valueColor
                        c2.ForeColor = valueColor

                        Dim aiX() = ui_draw.uiDraw_GroupItem(True,
                                        Languages.GetText(ns("name")).Trim,
                                        gcX,
                                        g,
                                        r0,
                                        ui_draw.uiF_NORMAL,
                                        bc,
                                        mForeColor,
                                        False, False, False, False,
                                        Nothing,
                                        Nothing,
                                        ui_draw.uiSTYLES_STATE_ICON.NONE,
                                        Nothing, Nothing, True)

                        For Each ai In aiX
                            Select Case ai.Style
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn, ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                    If ai.Tip.Length <> 0 Then
                                        ai.ToolTip = New ToolTip
                                        mTrackedItems.Add(ai)
                                    End If
                            End Select
                        Next
                    End If
                    ' Position and striping advance for hidden rows too, so a row's place and
                    ' color do not shift as the view scrolls.
                    dy += r0.Height
                    mNextItemIsOdd = Not mNextItemIsOdd
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sums the children's "count" values and falls back to the number of children when that sum is
    ''' zero. Counts 2 and 3 give 5, three children without counts give 3, and a childless node
    ''' gives 0.
    ''' </summary>
    Private Function getSubNodesCount(ByVal node As xml_node) As Long
        Dim lResult As Long = 0
        If node.Nodes.Count = 0 Then Return 0
        For Each ns As xml_node In node.Nodes
            If ns.Item("count") IsNot Nothing Then lResult += ns.Item("count")
        Next
        If lResult = 0 Then lResult = node.Nodes.Count

        Return lResult
    End Function
    ''' <summary>
    ''' getSubNodesCount is non-zero for any node with children, so this returns True only when
    ''' mShipEquipment is unset or none of its categories has child nodes.
    ''' </summary>
    Private Function IsEquipmentEmpty() As Boolean
        If mShipEquipment Is Nothing Then Return True
        Dim lResult As Boolean = True

        For Each ns As xml_node In mShipEquipment.Nodes
            If getSubNodesCount(ns) <> 0 Then lResult = False : Exit For
        Next

        Return lResult
    End Function
    ''' <summary>
    ''' The types listed here, and a missing type, keep CreateShip from adding default equipment.
    ''' </summary>
    Private Function IsSpecialShip() As Boolean
        Select Case CStr(mShip("properties.ship.type"))
            Case "xsdrone", "smalldrone", "distressdrone", "escapepod", "police", "personalvehicle", "lasertower", Nothing
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Takes the selected macro for the category and searches its resource groups in the order
    ''' special, small, medium, large, extralarge. The first group holding the macro wins. An
    ''' unknown category, no selection or no match returns Nothing.
    ''' </summary>
    Private Function GetSelectedEquipment(ByVal equipment As String) As xml_node
        Dim macro As String = Nothing
        Select Case equipment
            Case "engine"
                macro = mSelectedEngine
            Case "thruster"
                macro = mSelectedThruster
            Case "shield"
                macro = mSelectedShield
        End Select
        If macro Is Nothing Then Return Nothing
        If module_ship.ShipResources(equipment & ".special").Nodes.Contains(macro) Then
            Return module_ship.ShipResources(equipment & ".special").Nodes(macro)
        Else
            If module_ship.ShipResources(equipment & ".small").Nodes.Contains(macro) Then
                Return module_ship.ShipResources(equipment & ".small").Nodes(macro)
            Else
                If module_ship.ShipResources(equipment & ".medium").Nodes.Contains(macro) Then
                    Return module_ship.ShipResources(equipment & ".medium").Nodes(macro)
                Else
                    If module_ship.ShipResources(equipment & ".large").Nodes.Contains(macro) Then
                        Return module_ship.ShipResources(equipment & ".large").Nodes(macro)
                    Else
                        If module_ship.ShipResources(equipment & ".extralarge").Nodes.Contains(macro) Then
                            Return module_ship.ShipResources(equipment & ".extralarge").Nodes(macro)
                        End If
                    End If
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Repaints without recomputing equipment or statistics.
    ''' </summary>
    Public Sub Update()
        Call Painting()

    End Sub
    Public Sub RemoveComparisonShip(ByVal ship As xml_node)
        If ship Is Nothing Then Exit Sub
        ' Acts only when the given ship has the same key as the shown ship; otherwise nothing
        ' changes and no repaint happens.
        If mShip("key") = ship("key") Then
            mShip("comparison") = Nothing
            Call Painting()
        End If
    End Sub
    Public Sub AddComparisonShip(ByVal ship As xml_node)
        If ship Is Nothing Then Exit Sub
        If mShip("key") = ship("key") Then
            ' Marks the shown ship with comparison set to 1 and repaints. RemoveComparisonShip
            ' clears the same value.
            mShip("comparison") = 1
            Call Painting()
        End If
    End Sub
    ''' <summary>
    ''' Adopts the saved ship node itself, then rebuilds its equipment and statistics and returns
    ''' the view to the top.
    ''' </summary>
    Public Sub RestoreShip(ByVal ship As xml_node)
        If ship Is Nothing Then Exit Sub
        mShip = ship


        ' Equipment is derived from a clone of the catalog ship for the saved macro plus a clone
        ' of the saved modification, so nodes are added only to the clone. The temporary clone is
        ' disposed once the equipment has been read.
        Dim tmp_Ship As xml_node = module_ship.Ships(mShip.Item("macro")).Clone
        If mShip.Item("modification") IsNot Nothing Then tmp_Ship.Nodes.Add(mShip.Item("modification").Clone)
        mShipEquipment = module_ship.GetShipEquipment(tmp_Ship)
        module_xml.DisposeNode(tmp_Ship)

        ' Old statistics are dropped and replaced by an empty node before ApplyShipStatistics
        ' fills it.
        mShip.RemoveSubNodes({"statistics"})
        mShip.Nodes.Add(New xml_node("statistics"))


        ApplyShipStatistics()

        ' The scroll position is reset while mEventEnabled is False, so the change happens with
        ' events switched off.
        mEventEnabled = False
        If Scroll IsNot Nothing Then Scroll.Value = 0
        mEventEnabled = True

        Call Painting()
    End Sub

    ''' <summary>
    ''' Only stores the ship; equipment, statistics and the view stay as they are.
    ''' </summary>
    Public Sub SetShip(ByVal ship As xml_node)
        If ship Is Nothing Then Exit Sub
        mShip = ship
    End Sub

    ''' <summary>
    ''' Builds mShip from a prepared, cloned copy of the source ship and fills empty shield, engine
    ''' and thruster connections with default equipment, then recomputes statistics. It reads
    ''' mShipEquipment but never sets it, so that field must already describe this ship.
    ''' </summary>
    Private Sub CreateShip(ByVal sourceShip As xml_node)
        mShip = module_ship.PrepareShip(sourceShip).Clone(True, True)

        If mShip IsNot Nothing Then

            ' Ensures a statistics child exists for ApplyShipStatistics.
            If mShip("statistics") Is Nothing Then mShip.Nodes.Add(New xml_node("statistics"))

            Dim sShipMakerRace As String = sourceShip.Item("properties.identification.makerrace")

            ' Special ships keep their connections untouched.
            If Not IsSpecialShip() Then

                If mShipEquipment("shields") IsNot Nothing Then

                    ' The size name comes from the child at index 1 of the shields category. Only
                    ' connections whose tags contain both "shield" and that name are considered.
                    Dim sShield As String = mShipEquipment("shields").Nodes(1).Name

                    For Each np As xml_node In mShip("connections").Nodes
                        If np("tags") IsNot Nothing AndAlso (np("tags").Contains("shield") And np("tags").Contains(sShield)) Then
                            ' Only empty connections are filled, and a connection that already
                            ' holds a child keeps it. The chosen shield is added as a "macro"
                            ' child whose "ref" is the shield's name.
                            If np.Nodes.Count = 0 Then
                                Dim findShield = GetBestShield(sShield, np("tags"), sShipMakerRace)
                                If findShield IsNot Nothing Then
                                    Dim proplist As New xml_node("macro")
                                    proplist("ref") = findShield("name")
                                    np.Nodes.Add(proplist)
                                End If
                            End If
                        End If
                    Next
                End If
                If mShipEquipment("engines") IsNot Nothing Then

                    Dim sEngine As String = mShipEquipment("engines").Nodes(1).Name

                    For Each np As xml_node In mShip("connections").Nodes
                        If np("tags") IsNot Nothing AndAlso (np("tags").Contains("engine") And np("tags").Contains(sEngine)) Then
                            If np.Nodes.Count = 0 Then
                                Dim findEngine = GetBestEngine(sEngine, np("tags"), sShipMakerRace)
                                If findEngine IsNot Nothing Then
                                    Dim proplist As New xml_node("macro")
                                    proplist("ref") = findEngine("name")
                                    np.Nodes.Add(proplist)
                                End If
                            End If
                        End If
                    Next
                End If
                If mShipEquipment("thrusters") IsNot Nothing Then

                    Dim sThruster As String = mShipEquipment("thrusters").Nodes(1).Name


                    For Each np As xml_node In mShip("connections").Nodes
                        If np("tags") IsNot Nothing AndAlso (np("tags").Contains("thruster") And np("tags").Contains(sThruster)) Then
                            If np.Nodes.Count = 0 Then
                                ' Unlike the shield and engine lookups, the thruster lookup does
                                ' not take the maker race.
                                Dim findT = GetBestThruster(sThruster, np("tags"))
                                If findT IsNot Nothing Then
                                    Dim proplist As New xml_node("macro")
                                    proplist("ref") = findT("name")
                                    np.Nodes.Add(proplist)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If


        ' Statistics are recomputed after all slots are filled, and the item event is raised only
        ' while mEventEnabled is True.
        Call ApplyShipStatistics()
        If mEventEnabled Then RaiseEvent_ItemClicked(Ship)
    End Sub


End Class
