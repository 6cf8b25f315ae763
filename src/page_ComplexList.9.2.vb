' Builds a nested tree of ui_draw.uiGROUP objects from a complex's xml_node data, filtered by an
' optional text mask. SetSubGroup is recursive: category cases such as fleets or lasertowers call
' it again with "ship" for each child node, and each ship or subordinated node calls it for its
' "subordinated" and "docked" children, so the tree nests as deep as the data does. Finished
' category groups and per-station groups are cached back into the xml nodes along with the mask
' and the current language, and are reused until either of those changes. Group open/closed state
' is read from mGroupsState and written through SetGroup under mSyncLock, and FilterMaskChecked
' decides which names or ids pass the mask.
Imports System.ComponentModel
Imports System.Threading

Partial Public Class page_ComplexList
    Inherits ui_Page_Template

    ''' <summary>
    ''' Builds the group for one groupId under parentGroup and attaches it only if it ends up with
    ''' children or the item itself passes the mask. For the category cases, item is only checked
    ''' for Nothing; the data comes from analyzer.* keys on complex.
    ''' </summary>
    Private Sub SetSubGroup(complex As xml_node, item As xml_node, parentGroup As ui_draw.uiGROUP, groupId As String, mask As String)
        ' Any missing argument except mask skips the node silently, so a Nothing child prunes that
        ' branch. A Nothing mask means no filter is applied.
        If complex Is Nothing Or item Is Nothing Or parentGroup Is Nothing Or groupId Is Nothing Then
            Return
        End If
        ' Group ids chain the ids of their parents, e.g. parent "list" with groupId "fleets" gives
        ' "list_fleets".
        Dim groupName As String = parentGroup.Id + "_" + groupId
        ' Default open state is open when unfiltered and closed when filtered, unless mGroupsState
        ' holds a state for this name.
        Dim groupState As Boolean = (mask Is Nothing)
        Dim itemId As String = item.Item("id")

        ' Ship groups add the item id to stay unique among siblings, e.g. "list_fleets_ship_S7".
        If groupId = "ship" Then
            groupName = groupName + "_" + itemId
        End If

        SyncLock mSyncLock
            If mGroupsState.Contains(groupName) Then
                groupState = mGroupsState(groupName).State
            End If
        End SyncLock

        Dim group As New ui_draw.uiGROUP(groupName, groupState)
        group.Tag = groupId

        ' Ship groups carry their xml node as Tag, and other groups carry the groupId string.
        If groupId = "ship" Then
            group.Tag = item
        End If

        Dim itemName As String = Nothing
        Dim itemId2 As String = Nothing

        Select Case groupId
            Case "lasertowers"
                If complex.Item("analyzer.lasertowers") IsNot Nothing Then
                    ' Rebuilds when there is no cached group, or the cached mask or language
                    ' differs from the current one; otherwise the cached group replaces the new
                    ' one built above.
                    If complex.Item("analyzer.lasertowers.group") Is Nothing OrElse Not complex.Item("analyzer.lasertowers.mask") = mask Or Not complex.Item("analyzer.lasertowers.language") = Languages.Current Then
                        For Each ship As xml_node In complex.Item("analyzer.lasertowers").Nodes
                            SetSubGroup(complex, ship, group, "ship", mask)
                        Next
                        complex.Item("analyzer.lasertowers.group") = group
                        complex.Item("analyzer.lasertowers.mask") = mask
                        ' Exclamations are computed from the ship groups just added, so this must
                        ' come after the loop.
                        complex.Item("analyzer.lasertowers.exclamations") = module_ship.GetShipsGroupExclamations(group.Items, Languages.GetText("{20221,1041}"), 0)
                        complex.Item("analyzer.lasertowers.language") = Languages.Current
                    Else
                        group = complex.Item("analyzer.lasertowers.group")
                    End If
                End If
            Case "buildtasks"
                If item.Item("buildtasks") IsNot Nothing Then
                    ' Task ids prefer the component value over the task's own id, and names get
                    ' the code appended, so the mask's "id=" form matches on component when one
                    ' exists.
                    Dim tasks As xml_node = module_Station.Analyzer_Buildtasks(item, complex, True)
                    If tasks IsNot Nothing Then

                        For Each task As xml_node In tasks.Nodes
                            Dim taskName As String = Languages.GetText(task.Item("name"))
                            If task.Item("code") IsNot Nothing Then
                                taskName = taskName & " (" & task.Item("code") & ")"
                            End If
                            Dim taskId As String = task.Item("id")
                            If task.Item("component") IsNot Nothing Then
                                taskId = task.Item("component")
                            End If
                            ' Only tasks that pass the filter are added, as deep clones, so the
                            ' task nodes returned by Analyzer_Buildtasks are not placed in the UI
                            ' tree themselves.
                            If FilterMaskChecked(taskName, taskId, mask) Then
                                SyncLock mSyncLock
                                    group.Items.Add(task.Clone(True, True))
                                End SyncLock
                            End If
                        Next

                    End If
                End If
            Case "diplomacyships"
                If complex.Item("analyzer.diplomacyships") IsNot Nothing Then
                    ' Same cache check and rebuild as lasertowers, with its own
                    ' analyzer.diplomacyships.* keys.
                    If complex.Item("analyzer.diplomacyships.group") Is Nothing OrElse Not complex.Item("analyzer.diplomacyships.mask") = mask Or Not complex.Item("analyzer.diplomacyships.language") = Languages.Current Then
                        For Each diplo As xml_node In complex.Item("analyzer.diplomacyships").Nodes
                            SetSubGroup(complex, diplo, group, "ship", mask)
                        Next
                        complex.Item("analyzer.diplomacyships.group") = group
                        complex.Item("analyzer.diplomacyships.mask") = mask
                        complex.Item("analyzer.diplomacyships.exclamations") = module_ship.GetShipsGroupExclamations(group.Items, Languages.GetText("{1001,12918}: {1001,12817}"), 0)
                        complex.Item("analyzer.diplomacyships.language") = Languages.Current
                    Else
                        group = complex.Item("analyzer.diplomacyships.group")
                    End If
                End If
            Case "fleets"
                If complex.Item("analyzer.fleets") IsNot Nothing Then
                    ' Same cache check and rebuild as lasertowers, with the fleets keys.
                    If complex.Item("analyzer.fleets.group") Is Nothing OrElse Not complex.Item("analyzer.fleets.mask") = mask Or Not complex.Item("analyzer.fleets.language") = Languages.Current Then
                        For Each fleet As xml_node In complex.Item("analyzer.fleets").Nodes
                            SetSubGroup(complex, fleet, group, "ship", mask)
                        Next
                        complex.Item("analyzer.fleets.group") = group
                        complex.Item("analyzer.fleets.mask") = mask
                        complex.Item("analyzer.fleets.exclamations") = module_ship.GetShipsGroupExclamations(group.Items, Languages.GetText("{1001,8326}"), 0)
                        complex.Item("analyzer.fleets.language") = Languages.Current
                    Else
                        group = complex.Item("analyzer.fleets.group")
                    End If
                End If
            Case "unassigned"
                If complex.Item("analyzer.unassigned") IsNot Nothing Then
                    ' Same cache check and rebuild as lasertowers, with the unassigned keys.
                    If complex.Item("analyzer.unassigned.group") Is Nothing OrElse Not complex.Item("analyzer.unassigned.mask") = mask Or Not complex.Item("analyzer.unassigned.language") = Languages.Current Then
                        For Each unassigned As xml_node In complex.Item("analyzer.unassigned").Nodes
                            SetSubGroup(complex, unassigned, group, "ship", mask)
                        Next
                        complex.Item("analyzer.unassigned.group") = group
                        complex.Item("analyzer.unassigned.mask") = mask
                        complex.Item("analyzer.unassigned.exclamations") = module_ship.GetShipsGroupExclamations(group.Items, Languages.GetText("{1001,8327}"), 0)
                        complex.Item("analyzer.unassigned.language") = Languages.Current
                    Else
                        group = complex.Item("analyzer.unassigned.group")
                    End If
                End If
            Case "constructed"
                If complex.Item("analyzer.constructed") IsNot Nothing Then
                    ' Same cache check and rebuild as the other categories; this branch stores no
                    ' exclamations key.
                    If complex.Item("analyzer.constructed.group") Is Nothing OrElse Not complex.Item("analyzer.constructed.mask") = mask Or Not complex.Item("analyzer.constructed.language") = Languages.Current Then
                        For Each constructed As xml_node In complex.Item("analyzer.constructed").Nodes
                            SetSubGroup(complex, constructed, group, "ship", mask)
                        Next
                        complex.Item("analyzer.constructed.group") = group
                        complex.Item("analyzer.constructed.mask") = mask

                        complex.Item("analyzer.constructed.language") = Languages.Current
                    Else
                        group = complex.Item("analyzer.constructed.group")
                    End If
                End If

            ' The display name comes from the node's name, or from GetShipNameParams when the node
            ' has none, with the code appended in parentheses; together with the id it feeds the
            ' filter at the end.
            Case "ship"
                If item.Item("name") Is Nothing Then
                    Dim xparams As Object = module_ship.GetShipNameParams(item, True)
                    itemName = Languages.GetText(xparams(0))
                Else
                    itemName = Languages.GetText(item.Item("name"))
                End If
                If item.Item("code") IsNot Nothing Then
                    itemName = itemName & " (" & item.Item("code") & ")"
                End If

                If item.Item("id") IsNot Nothing Then
                    itemId2 = item.Item("id")
                End If

                ' Ship and subordinated nodes may wrap an inner "ship" node, and the stale
                ' subordinatedExclamations are cleared on that inner node before the children are
                ' rebuilt.
                If item.Name = "ship" Or item.Name = "subordinated" Then
                    Dim subnode As xml_node = item
                    If subnode.Item("ship") IsNot Nothing Then
                        subnode = subnode.Item("ship")
                    End If
                    If subnode.Item("analyzer.subordinatedExclamations") IsNot Nothing Then
                        subnode.Item("analyzer").RemoveSubNodes({"subordinatedExclamations"})
                    End If
                    ' Both child groups are built from the same item, so their names become this
                    ' ship's name plus "_subordinated" and "_docked".
                    SetSubGroup(complex, item, group, "subordinated", mask)
                    SetSubGroup(complex, item, group, "docked", mask)
                End If
            Case "docked"
                Dim tasks As xml_node = module_Station.Analyzer_Docked_Ships(item, complex)
                If tasks IsNot Nothing Then
                    ' The docked cache lives on the item itself rather than on the complex.
                    If item.Item("analyzer.docked.group") Is Nothing OrElse Not item.Item("analyzer.docked.mask") = mask Or Not item.Item("analyzer.docked.language") = Languages.Current Then
                        For Each task As xml_node In tasks.Nodes
                            SetSubGroup(complex, task, group, "ship", mask)
                        Next
                        ' Only station items store the docked cache, so other items rebuild their
                        ' docked group on every call.
                        If item.Item("class") = "station" Then
                            item.Item("analyzer.docked.group") = group
                            item.Item("analyzer.docked.mask") = mask
                            item.Item("analyzer.docked.language") = Languages.Current
                        End If
                    Else
                        group = item.Item("analyzer.docked.group")
                    End If
                End If

            Case "subordinated"
                Dim analyzerSub As xml_node = module_Station.Analyzer_Subordinates_Ships(item, complex)
                If analyzerSub IsNot Nothing Then
                    For Each sub_group As xml_node In analyzerSub.Nodes
                        ' Empty subordinate sets are skipped. A nonzero Count converts to True.
                        If sub_group.Nodes.Count Then
                            ' Each index has its own cached group and mask, but all indices share
                            ' one language key.
                            If item.Item("analyzer.subordinates.group_" & sub_group.Item("index")) Is Nothing OrElse Not item.Item("analyzer.subordinates.group_" & sub_group.Item("index") & "_mask") = mask Or Not item.Item("analyzer.subordinates.language") = Languages.Current Then

                                ' Sub-group names append the index to this group's name, e.g.
                                ' "..._subordinated_2", and their open state is looked up in the
                                ' same way as the main group's.
                                Dim subGroupName As String = groupName + "_" & sub_group.Item("index")
                                Dim subGroupState As Boolean = (mask Is Nothing)

                                SyncLock mSyncLock
                                    If mGroupsState.Contains(subGroupName) Then
                                        subGroupState = mGroupsState(subGroupName).State
                                    End If
                                End SyncLock

                                Dim subGroup As New ui_draw.uiGROUP(subGroupName, subGroupState)
                                subGroup.Tag = sub_group

                                For Each subItem As xml_node In sub_group.Nodes
                                    SetSubGroup(complex, subItem, subGroup, "ship", mask)
                                Next

                                ' Only non-empty sub-groups are added, but the cache below stores
                                ' empty ones too.
                                If subGroup.Items.Count > 0 Then
                                    groupState = (mask Is Nothing)
                                    group.Items.Add(subGroup, subGroupName)
                                End If

                                If item.Item("class") = "station" Then
                                    item.Item("analyzer.subordinates.group_" & sub_group.Item("index")) = subGroup
                                    item.Item("analyzer.subordinates.group_" & sub_group.Item("index") & "_mask") = mask
                                    item.Item("analyzer.subordinates.language") = Languages.Current
                                End If
                            Else
                                ' A cached empty sub-group is skipped here in the same way as a
                                ' freshly built one.
                                Dim cachedSubGroup As ui_draw.uiGROUP = item.Item("analyzer.subordinates.group_" & sub_group.Item("index"))
                                If cachedSubGroup.Items.Count > 0 Then
                                    group.Items.Add(cachedSubGroup, groupName + "_" & sub_group.Item("index"))
                                End If
                            End If
                        End If
                    Next
                End If
        End Select

        ' itemName and itemId2 stay Nothing outside the "ship" case, so FilterMaskChecked returns
        ' False there and category groups are attached only when they have items.
        If group.Items.Count > 0 Or FilterMaskChecked(itemName, itemId2, mask) Then
            parentGroup.Items.Add(group, groupName)
            ' The state passed to SetGroup is reset to the mask default here, so it does not keep
            ' the value read from mGroupsState.
            groupState = (mask Is Nothing)
            SyncLock mSyncLock
                SetGroup(groupName, groupState, True)
            End SyncLock

        End If
    End Sub

    ''' <summary>
    ''' Returns True when the item passes the mask. The "id=" form matches ids, and any other mask
    ''' does a case-sensitive substring match on the name.
    ''' </summary>
    Private Function FilterMaskChecked(itemName As String, itemId As String, mask As String) As Boolean
        If mask IsNot Nothing Then
            If Left(mask, 3) = "id=" Then
                ' The text after the first "=" is trimmed, so "id= 12" matches the id "A123". A
                ' bare "id=" yields an empty key, which any non-Nothing id contains.
                Dim maskid As String = mask.Split("="c)(1).Trim
                If itemId IsNot Nothing Then
                    If itemId.Contains(maskid) Then
                        Return True
                    End If
                End If
            ElseIf itemName IsNot Nothing Then
                If itemName.Contains(mask) Then
                    Return True
                End If
            End If
            Return False
        End If
        ' With no mask, an item passes only if it has a name.
        Return (Not itemName Is Nothing)
    End Function

End Class
