Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports DDS
Imports X4Builder.module_ship
Imports X4Builder.module_utility
Imports X4Builder.module_xml

Partial Public Class page_ShipProperties
    Inherits ui_Page_Template



    ''' <summary>
    ''' Rebuilds the selection list for the clicked node, choosing candidates by the node's "class"
    ''' and filtering them by connection tags, maker race and any fixed loadout; selectedIndex is
    ''' changed only for engines, thrusters and shields.
    ''' </summary>
    Protected Overrides Sub SetDropListItem(objItem As Object, ByRef selectedIndex As Integer)

        ' A new collection stops entries from the previously opened list from appearing in this
        ' one.
        mDropListItems = New Collection  ' reset collection

        Dim node As xml_node = DirectCast(objItem, xml_node)

        Dim tag As String = node.val("tag")
        Dim getCompatible As Boolean = True
        ' Cleared first, so a list that sets no group leaves DropListSelectChanged with nothing to
        ' write into.
        mSelectedMilitaryGroup = Nothing

        ' A node without a "tag" gets an empty list.
        If tag IsNot Nothing Then

            ' get current selected resource
            tag = tag.ToLower.Trim
            Dim macro As String = Nothing
            ' When the tag has no equipment entry, macro stays Nothing and selected ends in the
            ' dot alone.
            If mShipEquipment(tag) IsNot Nothing Then
                macro = mShipEquipment(tag).Nodes(1).Name
            End If

            Dim selected As String = tag & "." & macro

            Dim connectionTags As String = node.val("connection_tags")
            Dim items As Collection = Nothing
            Dim makerRace As String = node.val("properties.identification.makerrace")
            Dim tp As String = node.val("class")

            Select Case tp

                ' Weapons and turrets are matched on the group's own "tags", and the maker race
                ' comes from the ship, not from the node.
                Case "weapon", "turret"

                    connectionTags = node.val("tags")
                    makerRace = mShip.val("properties.identification.makerrace")
                    ' Only xenon and khaak keep a race filter; a ship of maker race "argon", for
                    ' example, passes Nothing here.
                    If makerRace <> "xenon" And makerRace <> "khaak" Then makerRace = Nothing

                    items = GetCompatibleMilitary(connectionTags, makerRace, mShip.val("class"))
                    If items IsNot Nothing AndAlso items.Count <> 0 Then
                        For Each item As xml_node In items
                            ' A group with a "loadout" offers only the item whose id equals it; a
                            ' group without one offers every compatible item.
                            If node.val("loadout") IsNot Nothing AndAlso
                                Not item.val("id") = node.val("loadout") Then
                                Continue For
                            End If
                            Me.mDropListItems.Add(item)
                        Next

                        ' The group is remembered only when at least one compatible item exists.
                        mSelectedMilitaryGroup = node

                        ' The ship parameter and its units reference tell the list which value to
                        ' show beside the selected entry.
                        If node.val("class") = "weapon" Then
                            mDropListItemSelectedParam = mShip.val("military.weapons.param")
                            mDropListItemSelectedParamUnits = "{1001,119}"
                        ElseIf node.val("class") = "turret" Then
                            mDropListItemSelectedParam = mShip.val("military.turrets.param")
                            mDropListItemSelectedParamUnits = "{1001,119}"
                        End If
                    End If

                Case "shield"

                    ' The group is remembered before the early exits below, so a later pick is
                    ' still written to this group even when the list stays empty.
                    mSelectedMilitaryGroup = node

                    mDropListItemSelectedParam = "properties.recharge.max"
                    mDropListItemSelectedParamUnits = "{1001,118}"

                    ' Without a "shields" equipment entry the list stays empty.
                    If mShipEquipment("shields") Is Nothing Then Exit Sub

                    ' The resource key comes from the group's size, so size_tag "m" reads
                    ' ShipResources("shields.m").
                    selected = "shields." & node.val("size_tag")
                    connectionTags = node.val("tags")
                    connectionTags = node.val("tags")
                    makerRace = mShip.val("properties.identification.makerrace")
                    If makerRace <> "xenon" And makerRace <> "khaak" Then makerRace = Nothing

                    If module_ship.ShipResources(selected) Is Nothing OrElse connectionTags Is Nothing Then Exit Sub
                    For Each resource As xml_node In module_ship.ShipResources(selected).Nodes
                        Dim itemTags As String = resource.val("component.tags")
                        Dim itemMakerRace As String = resource.val("properties.identification.makerrace")
                        ' A xenon or khaak ship offers only resources of its own race; every other
                        ' ship skips xenon, khaak and race-less resources.
                        If makerRace IsNot Nothing Then
                            If itemMakerRace <> makerRace Then
                                Continue For
                            End If
                        Else
                            If itemMakerRace = "xenon" Or itemMakerRace = "khaak" Or itemMakerRace = Nothing Then
                                Continue For
                            End If
                        End If
                        ' A resource stays only if IsEquipmentCompatible accepts its component
                        ' tags against the group's tags, and, as for weapons, only if it matches
                        ' any "loadout" the group has.
                        If module_ship.IsEquipmentCompatible(connectionTags, itemTags, "platformcollision component hittable", True) Then
                            If node.val("loadout") IsNot Nothing AndAlso
                            resource.val("name") <> node.val("loadout") Then Continue For
                            Me.mDropListItems.Add(resource)
                        End If
                    Next

                ' Launchers are matched on the node's "ammunition" value, and the maker race here
                ' is the node's own identification value.
                Case "launcher"

                    connectionTags = node.val("ammunition")
                    items = GetCompatibleMilitary(connectionTags, makerRace, mShip.val("class"))
                    If items IsNot Nothing AndAlso items.Count <> 0 Then
                        For Each item As xml_node In items
                            If node.val("loadout") IsNot Nothing AndAlso
                                Not item.val("id") = node.val("loadout") Then
                                Continue For
                            End If
                            Me.mDropListItems.Add(item)
                        Next
                        ' Unlike weapons, the group written to is the node's "group" value, not
                        ' the node itself.
                        mSelectedMilitaryGroup = DirectCast(node.val("group"), xml_node)
                    End If

                ' Each preset parameter entry is stamped with the clicked node's "group", which
                ' DropListSelectChanged later uses as the ship path to write into.
                Case "list_item_param"

                    For Each param As xml_node In mDropListItemParams
                        Dim p As xml_node = param.Clone(True, True)
                        p.val("group") = node.val("group")
                        mDropListItems.Add(p)
                    Next

                Case Else

                    ' Default branch: connection slots such as engines, thrusters and shields,
                    ' listed from the resource set of the current equipment entry.
                    Dim items1 As Collection
                    If ShipResources(selected) IsNot Nothing Then

                        items1 = ShipResources(selected).Nodes
                        ' Thruster connections skip race resolution; for the others the race comes
                        ' from the node, then the ship, then the connection tags, and it is kept
                        ' only when it is xenon or khaak.
                        If Not connectionTags.Contains("thruster") Then
                            getCompatible = False
                            If makerRace Is Nothing Then
                                makerRace = mShip.val("properties.identification.makerrace")
                            End If
                            If makerRace Is Nothing Then
                                If node.val("connection_tags").Contains("xenon") Then makerRace = "xenon"
                                If node.val("connection_tags").Contains("khaak") Then makerRace = "khaak"
                            End If
                            If makerRace <> "xenon" And makerRace <> "khaak" Then makerRace = Nothing
                        End If

                        ' selectedIndex receives i, the position within items1, counted over all
                        ' resources, including those skipped by the filters.
                        For i = 1 To items1.Count
                            ' Each resource is cloned before tag and connection attributes are
                            ' written onto it.
                            Dim item As xml_node = items1(i).Clone
                            Dim itemTags As String = item.val("component.tags")
                            Dim itemMakerRace As String = item.val("properties.identification.makerrace")
                            If makerRace IsNot Nothing Then
                                If itemMakerRace <> makerRace Then
                                    Continue For
                                End If
                            Else
                                ' macros without makerrace can also be xenon alike
                                ' only ware included when resource selection conpatible with all macros  (thrusters, ...)
                                If itemMakerRace = "xenon" Or itemMakerRace = "khaak" Or itemMakerRace = Nothing And
                            Not getCompatible Then Continue For
                            End If
                            If module_ship.IsEquipmentCompatible(connectionTags, itemTags, "platformcollision component hittable unhittable", True) Then
                                Select Case tag
                                    Case "engines"
                                        ' set selected engine
                                        If item.val("name") = mSelectedEngine Then selectedIndex = i
                                    Case "thrusters"
                                        ' set selected thruster
                                        If item.val("name") = mSelectedThruster Then selectedIndex = i
                                    Case "shields"
                                        ' set selected shield
                                        If item.val("name") = mSelectedShield Then selectedIndex = i
                                End Select
                                ' Tag and connection are written onto the entry, so
                                ' DropListSelectChanged knows which equipment and which connection
                                ' the pick belongs to.
                                item("tag") = tag
                                item("connection") = node.val("connection")
                                Me.mDropListItems.Add(item)
                            End If
                        Next
                    End If

            End Select
        End If

    End Sub


    ''' <summary>
    ''' Applies the chosen entry by one of four paths, decided by its class and tag: a ship
    ''' connection, the remembered military group's macro, that group's launched missile, or a
    ''' preset parameter written into the ship; each path repaints and returns.
    ''' </summary>
    Protected Overrides Sub DropListSelectChanged(objItem As Object, ByRef selectedIndex As Integer)

        Dim node As xml_node = DirectCast(objItem, xml_node)
        Dim tag As String = node.val("tag")
        Dim connection As String = node.val("connection")

        Dim shield As Boolean = False
        Dim missile As Boolean = False
        Dim tp As String = Nothing

        If TypeOf objItem Is xml_node Then
            tp = DirectCast(objItem, xml_node).val("class")
            If tp IsNot Nothing Then
                Select Case tp
                    ' The shield flag marks any pick that writes a macro into the military group,
                    ' so weapons, turrets and launchers set it too.
                    Case "weapon", "turret", "missilelauncher", "missileturret"
                        shield = True
                    Case "shieldgenerator"
                        ' A shield generator picked while no group is remembered is treated as a
                        ' connection item.
                        If mSelectedMilitaryGroup Is Nothing Then Exit Select
                        shield = True
                    Case "missile"
                        missile = True
                    ' An "empty" entry is routed by its tag, so clearing a weapon or turret slot
                    ' clears the group, while clearing missiles clears only the launched missile.
                    Case "empty"
                        Select Case DirectCast(objItem, xml_node).val("tag")
                            Case "weapons", "turrets"
                                shield = True
                            Case "missiles"
                                missile = True
                            Case Else
                                If mSelectedMilitaryGroup IsNot Nothing Then
                                    shield = True
                                End If
                        End Select
                End Select
            End If
        End If

        ' Connection path: items built in the default branch of SetDropListItem carry tag and
        ' connection.
        If tag IsNot Nothing And Not shield And Not missile Then

            tag = tag.ToLower.Trim
            Select Case tag
                Case "engines"
                    ' Every connection tagged "engine" is cleared and given the same macro, so all
                    ' engine slots always hold one engine type.
                    For Each con As xml_node In mShip("connections").Nodes
                        If Not con("tags").Contains("engine") Then Continue For
                        con.Nodes.Clear()
                        If Not node("class") = "empty" Then
                            ' The chosen item is looked up by name in the current equipment's
                            ' resource set; an "empty" pick leaves the connections cleared.
                            Dim item As xml_node = ShipResources(tag & "." & mShipEquipment(tag).Nodes(1).Name).Nodes(node("name"))
                            Dim macro As New xml_node("macro")
                            macro("ref") = item("name")
                            con.Nodes.Add(macro)
                        End If
                    Next

                Case Else
                    For Each con As xml_node In mShip("connections").Nodes
                        ' Other tags change only the connection whose name matches the one stamped
                        ' on the item.
                        If Not con("name") = connection Then Continue For
                        con.Nodes.Clear()
                        If Not node("class") = "empty" Then
                            Dim item As xml_node = ShipResources(tag & "." & mShipEquipment(tag).Nodes(1).Name).Nodes(node("name"))

                            Dim macro As New xml_node("macro")
                            macro("ref") = item("name")
                            con.Nodes.Add(macro)
                        End If
                    Next
            End Select
            Painting()
            Exit Sub
        End If


        If shield And mSelectedMilitaryGroup IsNot Nothing Then
            Dim nodeSelected As xml_node = DirectCast(objItem, xml_node)
            Dim macro As String = nodeSelected.val("id")
            ' Shield generators are identified by "name", while weapons and launchers are
            ' identified by "id".
            If tp = "shieldgenerator" Then macro = nodeSelected("name")
            ' With no macro, meaning an empty pick, the group loses its macro and launched
            ' missile, and its mounted count drops to zero.
            If macro Is Nothing Then
                mSelectedMilitaryGroup.RemoveAttributes("macro", "launched")
                mSelectedMilitaryGroup("exist") = 0
            Else
                mSelectedMilitaryGroup("macro") = macro
                ' A new macro resets the mounted count to the full amount, so amount 4 gives exist
                ' 4.
                mSelectedMilitaryGroup("exist") = mSelectedMilitaryGroup.val("amount")
                ' A launcher whose properties name a bullet also records that bullet as the
                ' launched missile.
                If nodeSelected.val("properties.bullet.id") IsNot Nothing Then
                    mSelectedMilitaryGroup("launched") = nodeSelected.val("properties.bullet.id")
                End If
            End If

            Painting()
            Exit Sub
        End If

        If missile Then
            Dim nodeSelected As xml_node = DirectCast(objItem, xml_node)
            Dim macro As String = nodeSelected.val("id")
            If macro Is Nothing Then
                ' Picking the empty missile entry removes the launched missile but keeps the
                ' launcher.
                mSelectedMilitaryGroup.RemoveAttributes("launched")
            Else
                mSelectedMilitaryGroup("launched") = nodeSelected.val("id")
            End If
            Painting()
            Exit Sub
        End If

        If TypeOf objItem Is xml_node Then
            Dim nd As xml_node = DirectCast(objItem, xml_node)
            Select Case nd.Name
                Case "list_item_param"
                    ' The parameter entry's "node" value is stored in the ship at the path held in
                    ' its "group".
                    mShip(CStr(nd("group"))) = nd("node")
                    Painting()
            End Select
        End If

    End Sub


    ''' <summary>
    ''' obj(0) is the group node and obj(1) the attribute to change; only "exist", the mounted
    ''' count, is handled.
    ''' </summary>
    Public Overrides Sub GroupButtonClicked(buttonId As String, obj() As Object)
        If buttonId Is Nothing Or obj Is Nothing Then Exit Sub
        If obj.Length >= 2 Then
            If obj(1) = "exist" Then
                Dim node As xml_node = DirectCast(obj(0), xml_node)
                Select Case buttonId
                    Case "button_increase"
                        ' The count never exceeds "amount": with amount 4 and exist 4 the click
                        ' does nothing, and with exist 2 it becomes 3.
                        If CInt(node.val("exist")) >= CInt(node.val("amount")) Then Exit Select
                        node.val("exist") += 1
                        Painting()
                        Exit Sub
                    Case "button_decrease"
                        ' The decrease stops at 1, so a count of 0 comes only from selecting the
                        ' empty entry.
                        If node.val("exist") > 1 Then
                            node.val("exist") -= 1
                            Painting()
                        End If
                End Select
            End If
        End If
    End Sub


    ''' <summary>
    ''' Tooltip popups are handed to the shared ui_draw drawing routine.
    ''' </summary>
    Private Sub ToolTip_Popup(sender As Object, e As PopupEventArgs)
        ui_draw.SignToolTip_Popup(sender, e)
    End Sub


    ''' <summary>
    ''' Drawing of the tooltip is likewise left to ui_draw.
    ''' </summary>
    Private Sub ToolTip_Draw(sender As Object, e As DrawToolTipEventArgs)
        ui_draw.SignToolTip_Draw(sender, e)
    End Sub


    ''' <summary>
    ''' Draws the collapsible equipment caption at dy, registers its clickable parts, and, when
    ''' expanded, draws each equipment entry below it; dy is advanced so later sections follow.
    ''' </summary>
    Private Sub Paint_Equipment(g As Graphics, dx As Integer, ByRef dy As Integer)

        Dim r As Rectangle = New Rectangle
        Dim tracked_items() As uiTRACKED_ITEM
        Dim item As uiTRACKED_ITEM

        ' With no equipment nothing is drawn and dy stays unchanged.
        If IsEquipmentEmpty() Then Exit Sub
        r = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
        Dim groupId As String = "equipment"

        ' The group is registered before mGroups(groupId) is read for its collapsed state.
        SetGroup(groupId, Nothing, True)

        ' The caption is drawn only when it meets the visible clip area, but dy is advanced either
        ' way, so the layout below stays the same while scrolling.
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            tracked_items = uiDraw_GroupCaption(True, module_translate.Languages.GetText("{1001,7935}"),
             Nothing, mGroups(groupId).Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            ' The collapser item carries its group so a click can toggle it; text and column items
            ' are tracked only when they have tooltip text.
            For i = 0 To tracked_items.Length - 1
                item = tracked_items(i)
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        item.Tag = mGroups(groupId)
                        Me.mTrackedItems.Add(item)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If item.Tip.Length Then
                            item.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(item)
                        End If
                End Select
            Next
        End If
        ' end group
        dy += r.Height

        'items -------------------------------------

        If Not mGroups(groupId).Collapsed Then
            For Each item1 As xml_node In mShipEquipment.Nodes
                ' Each entry is drawn indented 5 pixels from the caption, and "engines_shields" is
                ' never drawn here.
                If item1.Name <> "engines_shields" Then Paint_EquipmentNode(g, dx + 5, dy, item1, groupId)
            Next
        End If

    End Sub


End Class
