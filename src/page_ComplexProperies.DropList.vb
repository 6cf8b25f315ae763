Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

    Public Delegate Sub MilitaryChangedEventHandler(ByVal station As xml_node)

    ''' <summary>
    ''' Gives a tracked item an owner-drawn tooltip built from the modification's caption
    ''' collection, and then registers the item; exits without changes when there is no modification
    ''' or no caption.
    ''' </summary>
    Private Sub AddShipModificationToolTip(ByVal modification As xml_node, ByVal trackedItem As ui_draw.uiTRACKED_ITEM)
        If modification Is Nothing Then Exit Sub
        Dim id As String = modification.Name
        Dim caption As Collection = module_equipment_mods.GetModificationExclamation(modification, id)
        If caption Is Nothing Then Exit Sub

        trackedItem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Modification
        ' The plain tip text is the first caption entry, while the whole collection rides on the
        ' tooltip's Tag for the shared draw routine.
        trackedItem.Tip = caption(1).Caption
        trackedItem.Tag = modification

        trackedItem.ToolTip = New ToolTip()
        trackedItem.ToolTip.OwnerDraw = True
        trackedItem.ToolTip.Tag = caption
        ' The shared popup routine runs once here with a zero-size argument before the Popup and
        ' Draw handlers are attached, so it also sees the tooltip before any real popup event.
        Dim e As PopupEventArgs = New PopupEventArgs(Form_Main, Me.Container, False, New Size(0, 0))
        ui_draw.SignToolTip_Popup(trackedItem.ToolTip, e)
        AddHandler trackedItem.ToolTip.Popup, AddressOf ToolTip_Popup
        AddHandler trackedItem.ToolTip.Draw, AddressOf ToolTip_Draw

        mTrackedItems.Add(trackedItem)
    End Sub

    Private Sub ToolTip_Popup(ByVal sender As Object, ByVal e As System.Windows.Forms.PopupEventArgs)
        ui_draw.SignToolTip_Popup(sender, e)
    End Sub

    Private Sub ToolTip_Draw(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawToolTipEventArgs)
        ui_draw.SignToolTip_Draw(sender, e)
    End Sub

    ''' <summary>
    ''' Opens the equipment drop-down for one defence layer: it loads the compatible macros through
    ''' SetDropListItem, adds an empty entry, and shows the list under the clicked item.
    ''' </summary>
    Protected Overrides Sub DropList_Activate(ByVal trackitem As ui_draw.uiTRACKED_ITEM, ByVal tag As Object())

        ' Cleared first so that DropListSelectChanged ignores selections from a list that failed
        ' to load.
        mDropListObjects = Nothing
        If TypeOf tag Is Object() Then
            If tag.Length = 4 Then
                'Id: [group 1-x].[group id].[layer id]
                '       7.sensor.back
                'tag(0) id: [group id].[layer id] (sensor.back)
                'tag(1) Station
                'tag(2) Sorted military 
                'tag(3) type: [layer name].[layer index].[layer id]
                '       tag.1.back, tag is optional

                Dim id As String = CType(tag(0), String)
                Dim station As xml_node = CType(tag(1), xml_node)
                Dim militarySort As xml_node = CType(tag(2), xml_node)
                Dim type As String = CType(tag(3), String)

                'Connect component type with sort
                Dim itemSelected As Integer = -1
                Dim connID As String = Nothing
                ' The first segment of the layer type picks which sorted group list gives the
                ' connection tags.
                Select Case type.Split(".")(0)
                    Case "turret"
                        ' A group may hold several turret or shield entries as a Collection or a
                        ' single node; only the first entry's tags are used to find the connection
                        ' ID.
                        Dim elem As Object = militarySort("turrets")
                        If TypeOf elem Is Collection Then
                            connID = module_military.GetMilitaryConnectionID(elem(1)("tags"))
                        ElseIf TypeOf elem Is xml_node Then
                            connID = module_military.GetMilitaryConnectionID(elem("tags"))
                        End If

                    Case "shield"
                        Dim elem As Object = militarySort("shields")
                        If TypeOf elem Is Collection Then
                            connID = module_military.GetMilitaryConnectionID(elem(1)("tags"))
                        ElseIf TypeOf elem Is xml_node Then
                            connID = module_military.GetMilitaryConnectionID(elem("tags"))
                        End If

                    Case Else
                        If type Is Nothing Then Exit Sub
                End Select

                ' When no group gives an ID, the type segments are joined with spaces, for example
                ' "turret.1.back" becomes " turret 1 back".
                If connID Is Nothing Then
                    For Each element As String In type.Split(".")
                        connID &= " " & element
                    Next
                End If
                ' The layer type goes in the first slot, so SetDropListItem switches on its first
                ' segment and matches its second against equipment rule names.
                SetDropListItem(New Object() {type, connID, station, id}, itemSelected)
                If mDropListItems Is Nothing Then Exit Sub

                ' Kept only after items loaded, so the selection handler can read the station,
                ' sorted group and type of the open list.
                mDropListObjects = tag

                Dim itemList As Collection = New Collection
                Dim item As Form_DropList.DropListItem
                ' Collection indices are 1-based, and each item's key is its index as a string.
                For value As Integer = 1 To mDropListItems.Count
                    item = New Form_DropList.DropListItem
                    With item
                        .Name = Languages.GetText(CType(mDropListItems(value)("properties.identification.name"), String))
                        .Index = value
                        .ForeColor = mForeColor
                        .Tag = mDropListItems(value)
                    End With
                    itemList.Add(item, CStr(value))
                Next

                ' An extra entry of class "empty" is added after the real items; selecting it
                ' removes the fitted equipment or the stored default.
                item = New Form_DropList.DropListItem
                Dim macroEmpty As xml_node = New xml_node("macro")
                macroEmpty("tag") = tag
                macroEmpty("class") = "empty"
                item.Name = Languages.GetText("{1001,7906}")
                item.Index = mDropListItems.Count + 1
                item.ForeColor = Color.Gray
                item.Tag = macroEmpty
                itemList.Add(item, CStr(mDropListItems.Count + 1))

                mDropList = New Form_DropList
                mDropList.SetList(itemList, itemSelected, tag, Nothing, Nothing)
                ' The list opens at the tracked rectangle's width, on screen, one pixel up from
                ' its bottom edge.
                Dim rect As Rectangle = Container.RectangleToScreen(trackitem.TrackRect)
                mDropList.ShowDropList(rect.Width, rect.X, rect.Y + trackitem.TrackRect.Height - 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills mDropListItems with cloned equipment macros that may be fitted to the given
    ''' connection, and sets selectedIndex to the rule-node index whose name equals the last
    ''' element.
    ''' </summary>
    Protected Overrides Sub SetDropListItem(ByVal item As Object, ByRef selectedIndex As Integer)

        ' Reset on every call, so an early exit leaves an empty list.
        mDropListItems = New Collection
        If TypeOf item Is Object() Then
            'Id: [group 1-x].[group id].[layer id]
            '       7.sensor.back
            'tag(0) id: [group id].[layer id] (sensor.back)
            'tag(1) Connection: [type].[id].[tag optional] (sensor.back)
            'tag(2) Station
            'tag(3) type: [layer name].[layer index].[layer id]
            '       tag.1.back, tag is optional
            If item.Length = 4 Then
                Dim id As String = CType(item(0), String)
                ' Dots become spaces so the connection ID has the same word form as the tag
                ' strings it is compared with.
                Dim connectionID As String = Replace(CType(item(1), String), ".", " ")
                Dim station As xml_node = CType(item(2), xml_node)
                Dim type As String = CType(item(3), String)
                If id Is Nothing Then Exit Sub
                If connectionID Is Nothing Then Exit Sub
                If station Is Nothing Then Exit Sub

                Dim connectionRule As xml_node = Nothing
                Select Case id.Split(".")(0)
                    Case "turret"
                        Dim eqTurrets As xml_node = module_complex.Equipment("turrets")
                        If eqTurrets Is Nothing Then Exit Sub

                        For Each turret As xml_node In eqTurrets.Nodes
                            If turret.Name = id.Split(".")(1) Then
                                connectionRule = turret
                                Exit For
                            End If
                        Next

                    Case "shield"
                        Dim eqShields As xml_node = module_complex.Equipment("shields")
                        If eqShields Is Nothing Then Exit Sub

                        For Each shield As xml_node In eqShields.Nodes
                            If shield.Name = id.Split(".")(1) Then
                                connectionRule = shield
                                Exit For
                            End If
                        Next
                End Select
                If connectionRule Is Nothing Then Exit Sub

                ' Each child of the rule is a candidate; clones are used so that the tags added
                ' below stay off the shared equipment data.
                For index As Integer = 1 To connectionRule.Nodes.Count
                    Dim equippable As xml_node = connectionRule.Nodes(index).Clone

                    Dim idTags As String = CType(equippable("component.tags"), String)
                    Dim idRef As String = CType(equippable("component.ref"), String)
                    ' Candidates whose reference is missing from Wares are skipped.
                    If idRef Is Nothing OrElse Not Wares.Contains(idRef) Then Continue For

                    Dim noPlayerBlueprint As String = CType(CType(Wares(idRef), xml_node)("tags"), String)
                    If noPlayerBlueprint IsNot Nothing Then
                        ' Wares tagged for no blueprint or no player blueprint are left out of the
                        ' list.
                        If noPlayerBlueprint.Contains("noblueprint") Or noPlayerBlueprint.Contains("noplayerblueprint") Then Continue For
                    End If

                    ' Only candidates whose tags match the connection under the "platformcollision
                    ' component combat" filter stay.
                    If IsEquipmentCompatible(connectionID, idTags, "platformcollision component combat", False) = False Then Continue For
                    If equippable("name") = type Then selectedIndex = index

                    ' Each listed clone carries the first element and the station.
                    equippable("tag") = id
                    equippable("connection") = station
                    mDropListItems.Add(equippable)
                Next
            End If
        End If
    End Sub

    Public Delegate Sub NameChangedEventHandler(ByVal item As Object)

    ''' <summary>
    ''' Applies a drop-down choice: for a station tag it stores a default loadout, otherwise it
    ''' writes or removes connection macros on the tagged node, then repaints.
    ''' </summary>
    Protected Overrides Sub DropListSelectChanged(ByVal item As Object, ByRef selectedIndex As Integer)

        ' Runs only while a four-element list context from DropList_Activate exists.
        If mDropListObjects Is Nothing OrElse Not mDropListObjects.Length = 4 Then Exit Sub
        'tag(0) [analyze, offence (undefined), sheid (undefined)]
        'tag(1) station, to refresh the list, optional
        'tag(2) sory of military, group type index
        'tag(3) type of military layer [layer name].[layer index]

        Dim tag As xml_node = mDropListObjects(1)
        Dim militarySort As xml_node = mDropListObjects(2)
        If tag("class") = "station" Then
            Dim type As String = CType(mDropListObjects(3), String)
            If Not item("class") = "empty" Then
                If mDefaultMilitarySettings Is Nothing Then mDefaultMilitarySettings = New Collection
                ' Collection.Add throws on a duplicate key, so an existing default for this type
                ' is removed before the new one is added.
                If mDefaultMilitarySettings.Contains(type) Then mDefaultMilitarySettings.Remove(type)
                Dim macro As xml_node = New xml_node(CType(item("class"), String))
                macro("macro") = item("name")
                macro("name") = item("properties.identification.name")
                mDefaultMilitarySettings.Add(macro, type)
            Else
                If mDefaultMilitarySettings IsNot Nothing AndAlso mDefaultMilitarySettings.Contains(type) Then mDefaultMilitarySettings.Remove(type)
            End If
        Else
            ' A connections node is created when missing, so the loop below always has a
            ' container.
            If tag("connections") Is Nothing Then tag.Nodes.Add(New xml_node("connections"))
            Dim connectionsElement As xml_node = tag("connections")
            Dim type As String = mDropListObjects(3).Split(".")(0)

            If Not item("class") = "empty" Then
                ' Every connection in the sorted group whose tag array holds the layer name gets
                ' the chosen macro, so one choice fits all mounts of that layer.
                For Each connection As xml_node In militarySort.Nodes
                    If CType(connection("tags"), String()).Contains(type) Then
                        Dim id As String = CType(connection("connection"), String)
                        ' Existing entries are keyed by connection ID; changing the node's name
                        ' switches its equipment class in place, and a new node is added under the
                        ' connection ID key.
                        If connectionsElement.Nodes.Contains(id) Then
                            Dim macroExisting As xml_node = CType(connectionsElement.Nodes(id), xml_node)
                            macroExisting("macro") = item("name")
                            macroExisting.Name = CType(item("class"), String)
                        Else
                            Dim macro As xml_node = New xml_node(CType(item("class"), String))
                            macro("macro") = item("name")
                            macro("connection") = connection("connection")
                            connectionsElement.Nodes.Add(macro, CType(macro("connection"), String))
                        End If
                    End If
                Next
            Else
                ' The empty choice removes the matching connections, and IDs that are not present
                ' are skipped.
                For Each connection As xml_node In militarySort.Nodes
                    If CType(connection("tags"), String()).Contains(type) Then
                        Dim id As String = CType(connection("connection"), String)
                        If connectionsElement.Nodes.Contains(id) Then connectionsElement.Nodes.Remove(id)
                    End If
                Next
            End If

            ' Analyzer sub-nodes are removed from the tagged node after each edit, together with
            ' any stored analyzer loadout of the component station.
            tag.RemoveSubNodes("analyzer")

            If mComponentStation IsNot Nothing Then
                If mComponentStation("analyzer.loadout") IsNot Nothing Then
                    mComponentStation("analyzer").RemoveSubNodes(New String() {"loadout"})
                End If
                RaiseEvent MilitaryChanged(mComponentStation)
            End If
        End If
        Painting()

    End Sub

    ''' <summary>
    ''' Copies fitted macros from the station's connections into the military configuration groups,
    ''' counts turrets and shields per group, and returns the groups keyed by localized size label
    ''' plus a running number.
    ''' </summary>
    Private Sub SortingMilitary(ByVal connection As xml_node, ByVal military As xml_node, ByRef sortedGroups As SortedList(Of String, xml_node), ByRef groupsTypes As Collection)

        'define group of connections
        If connection("connections") IsNot Nothing Then
            For Each connectionGroup As xml_node In connection("connections").Nodes
                Dim found As Boolean = False

                For Each configurationGroup As xml_node In military.Nodes
                    For Each connectionItem As xml_node In configurationGroup.Nodes
                        ' The matching connection item gets the fitted macro; the count is added
                        ' to the group that holds it.
                        If connectionItem("connection") = connectionGroup("connection") Then
                            connectionItem("macro") = connectionGroup("macro")

                            Select Case connectionGroup.Name
                                Case "shieldgenerator"
                                    configurationGroup("shields_macro") = connectionGroup("macro")
                                    ' The amount starts unset, and late-bound addition treats
                                    ' Nothing as zero, so the first match gives 1; with several
                                    ' macros in one group the last one seen is kept.
                                    configurationGroup("shields_amount") = configurationGroup("shields_amount") + 1
                                Case "turret", "missileturret"
                                    configurationGroup("turrets_macro") = connectionGroup("macro")
                                    configurationGroup("turrets_amount") = configurationGroup("turrets_amount") + 1
                            End Select

                            found = True
                            ' This leaves only the inner loop, so the other configuration groups
                            ' are still searched for the same connection.
                            Exit For
                        End If
                    Next
                Next
            Next
        End If

        'Sort list
        sortedGroups = New SortedList(Of String, xml_node)
        groupsTypes = New Collection
        For Each group As xml_node In military.Nodes
            ' The statistics node is not a mounting group and is left out of the sorting.
            If group.Name <> "statistics" Then

                'Determine type category
                Dim type As String = Nothing
                ' An unknown size leaves the prefix Nothing, so the sort key is only the running
                ' number.
                Select Case group("type")
                    Case "extralarge" : type = Languages.GetText("{1001,48}")
                    Case "large" : type = Languages.GetText("{1001,49}")
                    Case "medium" : type = Languages.GetText("{1001,50}")
                    Case "small" : type = Languages.GetText("{1001,51}")
                End Select
                group("prefix") = type

                'Sort in group types
                If groupsTypes.Contains(CType(group("type"), String)) = False Then
                    Dim groupType As xml_node = New xml_node("group")
                    groupType("index") = 0
                    groupType("current") = 1
                    groupsTypes.Add(groupType, CType(group("type"), String))
                Else
                    groupsTypes(group("type"))("current") += 1
                End If

                ' For example, two large groups get the keys "<large label>1" and "<large
                ' label>2".
                Dim sort As String = type & groupsTypes(group("type"))("current")
                sortedGroups.Add(sort, group)
            End If
        Next


    End Sub

    ''' <summary>
    ''' The page repaints every time the active complex reports an update.
    ''' </summary>
    Private Sub mActiveComplex_Updated() Handles mActiveComplex.Updated
        Painting()
    End Sub
End Class
