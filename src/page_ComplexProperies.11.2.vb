' Fills and applies the equipment drop-down on a complex page, and arranges a station's military
' groups for display. SetDropListItem builds mDropListItems from an Object() holding a tag, macro
' text, connection node and default macro, filtering equipment by ware, blueprint tags and
' compatibility. DropListSelectChanged reads the four-slot mDropListObjects and either records the
' choice in mDefaultMilitarySettings for a station or writes it into the node's connections, then
' repaints. SortingMilitary merges installed connections into the military groups and names each
' group by size type and a running count.
Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

    Public Delegate Sub MilitaryChangedEventHandler(ByVal station As xml_node)
    Public Delegate Sub NameChangedEventHandler(ByVal item As Object)

    Protected Overrides Sub SetDropListItem(ByVal item As Object, ByRef selectedIndex As Integer)

        ' The list is reset on every call, so an item that fails the shape or null checks leaves
        ' it empty.
        mDropListItems = New Collection

        ' Only a four-element Object() is handled: tag, macro text, connection node and default
        ' macro. Any other shape returns with an empty list.
        If TypeOf (item) Is Object() AndAlso item.Length = 4 Then
            Dim tag As String = item(0)
            Dim macroText As String = Replace(item(1), ".", " ")
            Dim connection As xml_node = item(2)
            Dim defaultMacro As String = item(3)


            If tag Is Nothing Or macroText Is Nothing Or connection Is Nothing Then Exit Sub

            Dim root As xml_node = Nothing
            ' The tag has the form kind.group. For example, turret.x picks the node named x under
            ' Equipment("turrets"). A kind other than turret or shield leaves root Nothing, and
            ' nothing is added.
            Select Case tag.Split(".")(0)
                Case "turret"
                    Dim groups As xml_node = Equipment("turrets")
                    If groups Is Nothing Then Exit Sub
                    For Each group As xml_node In groups.Nodes
                        If group.Name = tag.Split(".")(1) Then
                            root = group
                            Exit For
                        End If
                    Next
                Case "shield"
                    Dim groups As xml_node = Equipment("shields")
                    If groups Is Nothing Then Exit Sub
                    For Each group As xml_node In groups.Nodes
                        If group.Name = tag.Split(".")(1) Then
                            root = group
                            Exit For
                        End If
                    Next
            End Select

            If root IsNot Nothing Then
                ' Nodes are walked with 1-based indices, and selectedIndex is set to that index
                ' within the group, counted before any entries are skipped.
                For index = 1 To root.Nodes.Count
                    Dim n_component As xml_node = root.Nodes(index).Clone

                    Dim macroTags As String = n_component("component.tags")
                    Dim macroRef As String = n_component("component.ref")

                    ' A component is listed only if its ref is a known ware, the ware's tags mark
                    ' it as neither noblueprint nor noplayerblueprint, and it passes the
                    ' compatibility check.
                    If macroRef Is Nothing Then Continue For

                    If Not Wares.Contains(macroRef) Then Continue For

                    Dim macroTemplate As String = CType(Wares(macroRef), xml_node)("tags")

                    If macroTemplate IsNot Nothing Then
                        If macroTemplate.Contains("noblueprint") Or macroTemplate.Contains("noplayerblueprint") Then Continue For
                    End If

                    If Not IsEquipmentCompatible(macroText, macroTags, "platformcollision component combat", False) Then Continue For

                    If n_component("name") = defaultMacro Then selectedIndex = index

                    ' Each listed node carries the tag and connection it was offered for.
                    n_component("tag") = tag
                    n_component("connection") = connection

                    mDropListItems.Add(n_component)
                Next
            End If
        End If

    End Sub

    Protected Overrides Sub DropListSelectChanged(ByVal item As Object, ByRef selectedIndex As Integer)

        ' mDropListObjects must hold four slots: index 1 is the target node, 2 the component data
        ' and 3 the connection or tag string.
        If mDropListObjects Is Nothing OrElse mDropListObjects.Length <> 4 Then Exit Sub

        Dim node As xml_node = mDropListObjects(1)
        Dim dataComponent As xml_node = mDropListObjects(2)

        If node("class") = "station" Then

            Dim connection As String = mDropListObjects(3)

            If Not item("class") = "empty" Then

                ' For a station, the choice is only recorded per connection, and the Collection is
                ' created on first use.
                If mDefaultMilitarySettings Is Nothing Then mDefaultMilitarySettings = New Collection

                ' A VB Collection rejects a duplicate key, so any earlier choice for this
                ' connection is removed before the new node is added.
                If mDefaultMilitarySettings.Contains(connection) Then mDefaultMilitarySettings.Remove(connection)

                ' The stored node is named after the item's class and keeps its macro and display
                ' name.
                Dim group As New xml_node(item("class"))
                group("macro") = item("name")
                group("name") = item("properties.identification.name")

                mDefaultMilitarySettings.Add(group, connection)

            Else

                ' Choosing the empty entry clears the saved choice for this connection, if there
                ' is one.
                If mDefaultMilitarySettings IsNot Nothing AndAlso mDefaultMilitarySettings.Contains(connection) Then
                    mDefaultMilitarySettings.Remove(connection)
                End If

            End If

        Else

            'Adding Nodes to an existing complex

            If node("connections") Is Nothing Then node.Nodes.Add(New xml_node("connections"))
            Dim connections As xml_node = node("connections")

            ' Only the part before the first dot is used, so every connection in dataComponent
            ' whose tags include that kind receives the same macro.
            Dim groupTag As String = mDropListObjects(3).Split(".")(0)

            If Not item("class") = "empty" Then

                For Each groupItem As xml_node In dataComponent.Nodes
                    If CType(groupItem("tags"), String()).Contains(groupTag) Then
                        Dim connection As String = groupItem("connection")
                        ' Connections are keyed by their connection name. An existing entry is
                        ' renamed to the new class and given the new macro; otherwise a new one is
                        ' added under that key.
                        If connections.Nodes.Contains(connection) Then
                            Dim m_item As xml_node = connections.Nodes(connection)
                            m_item("macro") = item("name")
                            m_item.Name = item("class")
                        Else
                            Dim n_item As New xml_node(item("class"))
                            n_item("macro") = item("name")
                            n_item("connection") = groupItem("connection")

                            connections.Nodes.Add(n_item, n_item("connection"))
                        End If
                    End If
                Next

            Else

                ' The empty entry removes every matching connection rather than writing an empty
                ' node.
                For Each groupItem As xml_node In dataComponent.Nodes
                    If CType(groupItem("tags"), String()).Contains(groupTag) Then
                        Dim connection As String = groupItem("connection")
                        If connections.Nodes.Contains(connection) Then connections.Nodes.Remove(connection)
                    End If
                Next

            End If

            ' Changing equipment drops the node's analyzer data and the station's analyzer loadout
            ' before MilitaryChanged is raised.
            node.RemoveSubNodes("analyzer")
            If mComponentStation IsNot Nothing Then
                If mComponentStation("analyzer.loadout") IsNot Nothing Then
                    mComponentStation("analyzer").RemoveSubNodes("loadout")
                End If
                RaiseEvent MilitaryChanged(mComponentStation)
            End If
        End If


        ' Both branches end with a repaint.
        Painting()

    End Sub

    ''' <summary>
    ''' Fills the military groups from the installed connections, then returns the groups keyed by
    ''' display name and a per-type counter collection through the ByRef arguments. Both outputs are
    ''' replaced on every call.
    ''' </summary>
    Private Sub SortingMilitary(ByVal connection As xml_node, ByVal military As xml_node, ByRef sortedGroups As Generic.SortedList(Of String, xml_node), ByRef groupsTypes As Collection)


        If connection("connections") IsNot Nothing Then

            For Each comp As xml_node In connection("connections").Nodes
                Dim Found As Boolean = False

                For Each group As xml_node In military.Nodes
                    For Each component As xml_node In group.Nodes
                        ' A match copies the installed macro onto the group's component and counts
                        ' it. For shields and turrets, the group keeps the last macro seen and an
                        ' amount incremented once per match.
                        If component("connection") = comp("connection") Then
                            component("macro") = comp("macro")
                            Select Case comp.Name
                                Case "shieldgenerator"
                                    group("shields_macro") = comp("macro")
                                    group("shields_amount") += 1
                                Case "turret", "missileturret"
                                    group("turrets_macro") = comp("macro")
                                    group("turrets_amount") += 1
                            End Select
                            Found = True
                            Exit For
                        End If
                    Next
                Next

            Next
        End If

        sortedGroups = New Generic.SortedList(Of String, xml_node)
        groupsTypes = New Collection

        For Each group As xml_node In military.Nodes
            ' The statistics node is not a group and is left out of both outputs.
            If group.Name = "statistics" Then Continue For
            Dim prefix As String = Nothing
            ' A type other than the four sizes leaves prefix Nothing, so the name is just the
            ' counter.
            Select Case group("type")
                Case "extralarge"
                    prefix = Languages.GetText("{1001,48}")
                Case "large"
                    prefix = Languages.GetText("{1001,49}")
                Case "medium"
                    prefix = Languages.GetText("{1001,50}")
                Case "small"
                    prefix = Languages.GetText("{1001,51}")
            End Select
            group("prefix") = prefix

            ' groupsTypes keeps one counter node per type: the first group of a type gets 1 and
            ' the next gets 2. So two large groups are named with the large prefix followed by 1
            ' and 2.
            If Not groupsTypes.Contains(group("type")) Then
                Dim t_group As New xml_node("group")
                t_group("index") = 0
                t_group("current") = 1
                groupsTypes.Add(t_group, group("type"))
            Else
                groupsTypes(group("type"))("current") += 1
            End If

            Dim name_group As String = prefix & groupsTypes(group("type"))("current")
            ' SortedList.Add throws if the name is already present. Keys sort as strings, so a
            ' tenth group of a type sorts before the second.
            sortedGroups.Add(name_group, group)

        Next

    End Sub


    ''' <summary>
    ''' Any update of the active complex repaints the page.
    ''' </summary>
    Private Sub mActiveComplex_Updated() Handles mActiveComplex.Updated
        Painting()
    End Sub
End Class
