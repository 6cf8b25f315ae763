Partial Public Class page_ComplexList
    Inherits ui_Page_Template

    ''' <summary>
    ''' Builds one collapsible group of kind groupId for item and fills it, often by calling itself
    ''' for each child ship. It attaches the group to parentGroup only when it has children or its
    ''' own name or id passes the mask. Ids chain down the tree, so a parent "c1" with a ship of id
    ''' "A7" gives "c1_ship_A7".
    ''' </summary>
    Private Sub SetSubGroup(complex As xml_node, item As xml_node, parentGroup As ui_draw.uiGROUP, groupId As String, mask As String)

        ' Missing inputs end the call with nothing added. A Nothing mask is allowed and means no
        ' filtering.
        If complex Is Nothing Or item Is Nothing Or parentGroup Is Nothing Or groupId Is Nothing Then Return

        Dim cID As String = parentGroup.Id & "_" & groupId
        ' The starting state is True only when no mask is set. A state already stored in
        ' mGroupsState for the same id replaces it below.
        Dim isVisible As Boolean = mask Is Nothing
        Dim id As String = item("id")

        ' Only ship groups carry the item id, so each ship keeps its own stored state, while other
        ' kinds have one key per parent.
        If groupId = "ship" Then
            cID &= "_" & id
        End If

        SyncLock mSyncLock
            If mGroupsState.Contains(cID) Then
                isVisible = mGroupsState(cID).State
            End If
        End SyncLock

        ' Tag holds the kind string, except for ship groups, where it holds the ship node itself.
        Dim cGroup As New ui_draw.uiGROUP(cID, isVisible, Nothing, Nothing)
        cGroup.Tag = groupId
        If groupId = "ship" Then cGroup.Tag = item

        ' These stay Nothing for every kind except "ship", so FilterMaskChecked fails for those
        ' kinds and they attach only when they have items.
        Dim itemName As String = Nothing
        Dim itemId As String = Nothing


        Select Case groupId

            Case "lasertowers"

                ' Each complex-level list is cached on the complex node together with the mask and
                ' language it was built for. It is rebuilt when the group is missing or either
                ' value changed; otherwise the stored group replaces the new empty one.
                If complex("analyzer.lasertowers") Is Nothing Then Exit Select

                If complex("analyzer.lasertowers.group") Is Nothing OrElse
                    Not complex("analyzer.lasertowers.mask") = mask Or
                    Not complex("analyzer.lasertowers.language") = Languages.Current Then

                    ' Each tower goes through the "ship" case, which applies the mask and adds
                    ' nested subordinate and docked groups.
                    For Each lt As xml_node In complex("analyzer.lasertowers").Nodes
                        SetSubGroup(complex, lt, cGroup, "ship", mask)
                    Next
                    complex("analyzer.lasertowers.group") = cGroup
                    complex("analyzer.lasertowers.mask") = mask
                    ' Exclamations are computed from the freshly built items and stored beside the
                    ' group, so a cached group reuses them too.
                    complex("analyzer.lasertowers.exclamations") = GetShipsGroupExclamations(cGroup.Items, Languages.GetText("{20221,1041}"), 0)
                    complex("analyzer.lasertowers.language") = Languages.Current
                Else
                    cGroup = complex("analyzer.lasertowers.group")
                End If

            Case "buildtasks"

                ' Build tasks have no cache and are recomputed through Analyzer_Buildtasks on
                ' every call.
                If item("buildtasks") Is Nothing Then Exit Select

                Dim bt As xml_node = Analyzer_Buildtasks(item, complex, True)

                If bt Is Nothing Then Exit Select

                For Each ship As xml_node In bt.Nodes
                    Dim name As String = Languages.GetText(ship("name"))
                    ' The shown name is the translated name, followed by the code in parentheses
                    ' when a code exists. The component, when present, takes the place of the id
                    ' for id= filtering.
                    If ship("code") IsNot Nothing Then name &= " (" & ship("code") & ")"

                    Dim shipId As String = ship("id")
                    If ship("component") IsNot Nothing Then shipId = ship("component")

                    If FilterMaskChecked(name, shipId, mask) Then
                        SyncLock mSyncLock
                            ' Tasks are added as clones of the task nodes, under the lock,
                            ' directly as group items rather than as nested groups.
                            cGroup.Items.Add(ship.Clone(True, True), Nothing, Nothing, Nothing)
                        End SyncLock
                    End If
                Next

            Case "diplomacyships"

                If complex("analyzer.diplomacyships") Is Nothing Then Exit Select

                If complex("analyzer.diplomacyships.group") Is Nothing OrElse
                    Not complex("analyzer.diplomacyships.mask") = mask Or
                    Not complex("analyzer.diplomacyships.language") = Languages.Current Then

                    For Each ship As xml_node In complex("analyzer.diplomacyships").Nodes
                        SetSubGroup(complex, ship, cGroup, "ship", mask)
                    Next
                    complex("analyzer.diplomacyships.group") = cGroup
                    complex("analyzer.diplomacyships.mask") = mask
                    complex("analyzer.diplomacyships.exclamations") = GetShipsGroupExclamations(cGroup.Items, Languages.GetText("{1001,12918}: {1001,12817}"), 0)
                    complex("analyzer.diplomacyships.language") = Languages.Current
                Else
                    cGroup = complex("analyzer.diplomacyships.group")
                End If

            Case "fleets"

                If complex("analyzer.fleets") Is Nothing Then Exit Select

                If complex("analyzer.fleets.group") Is Nothing OrElse
                    Not complex("analyzer.fleets.mask") = mask Or
                    Not complex("analyzer.fleets.language") = Languages.Current Then

                    For Each fleet As xml_node In complex("analyzer.fleets").Nodes
                        SetSubGroup(complex, fleet, cGroup, "ship", mask)
                    Next
                    complex("analyzer.fleets.group") = cGroup
                    complex("analyzer.fleets.mask") = mask
                    complex("analyzer.fleets.exclamations") = GetShipsGroupExclamations(cGroup.Items, Languages.GetText("{1001,8326}"), 0)
                    complex("analyzer.fleets.language") = Languages.Current
                Else
                    cGroup = complex("analyzer.fleets.group")
                End If

            Case "unassigned"

                If complex("analyzer.unassigned") Is Nothing Then Exit Select

                If complex("analyzer.unassigned.group") Is Nothing OrElse
                    Not complex("analyzer.unassigned.mask") = mask Or
                    Not complex("analyzer.unassigned.language") = Languages.Current Then

                    For Each ship As xml_node In complex("analyzer.unassigned").Nodes
                        SetSubGroup(complex, ship, cGroup, "ship", mask)
                    Next
                    complex("analyzer.unassigned.group") = cGroup
                    complex("analyzer.unassigned.mask") = mask
                    complex("analyzer.unassigned.exclamations") = GetShipsGroupExclamations(cGroup.Items, Languages.GetText("{1001,8327}"), 0)
                    complex("analyzer.unassigned.language") = Languages.Current
                Else
                    cGroup = complex("analyzer.unassigned.group")
                End If

            ' Unlike the other cached lists, this one stores no exclamations value.
            Case "constructed"

                If complex("analyzer.constructed") Is Nothing Then Exit Select

                If complex("analyzer.constructed.group") Is Nothing OrElse
                    Not complex("analyzer.constructed.mask") = mask Or
                    Not complex("analyzer.constructed.language") = Languages.Current Then

                    For Each ship As xml_node In complex("analyzer.constructed").Nodes
                        SetSubGroup(complex, ship, cGroup, "ship", mask)
                    Next
                    complex("analyzer.constructed.group") = cGroup
                    complex("analyzer.constructed.mask") = mask
                    complex("analyzer.constructed.language") = Languages.Current
                Else
                    cGroup = complex("analyzer.constructed.group")
                End If

            Case "ship"

                ' Without a name attribute, the first value returned by GetShipNameParams is
                ' translated instead.
                If item("name") Is Nothing Then
                    Dim npar = GetShipNameParams(item, True)
                    itemName = Languages.GetText(npar(0))

                Else
                    itemName = Languages.GetText(item("name"))
                End If

                If item("code") IsNot Nothing Then itemName &= " (" & item("code") & ")"
                If item("id") IsNot Nothing Then itemId = item("id")

                ' Any other element name leaves the ship group without nested children, so it
                ' attaches only by its own mask match.
                If Not (item.Name = "ship" Or item.Name = "subordinated") Then Exit Select

                Dim shipNode As xml_node = item
                ' Some items wrap their ship in a "ship" child, and the analyzer data is then read
                ' from that child.
                If shipNode("ship") IsNot Nothing Then shipNode = shipNode("ship")

                ' Any earlier subordinatedExclamations entry is removed before the subordinate and
                ' docked groups are added again.
                If shipNode("analyzer.subordinatedExclamations") IsNot Nothing Then
                    shipNode("analyzer").RemoveSubNodes({"subordinatedExclamations"})
                End If

                ' Subordinates are added before docked ships, so they appear first inside the
                ' ship's group.
                SetSubGroup(complex, item, cGroup, "subordinated", mask)
                SetSubGroup(complex, item, cGroup, "docked", mask)

            Case "docked"

                Dim dockedships As xml_node = Analyzer_Docked_Ships(item, complex)

                If dockedships Is Nothing Then Exit Select

                ' Docked results are cached on the item itself, keyed by mask and language as for
                ' the complex-level lists.
                If item("analyzer.docked.group") Is Nothing OrElse
                    Not item("analyzer.docked.mask") = mask Or
                    Not item("analyzer.docked.language") = Languages.Current Then

                    For Each ship As xml_node In dockedships.Nodes
                        SetSubGroup(complex, ship, cGroup, "ship", mask)
                    Next

                    ' Only stations store the docked cache; for other classes Exit Select skips
                    ' the stores, so their docked list is rebuilt on every call.
                    If Not item("class") = "station" Then Exit Select

                    item("analyzer.docked.group") = cGroup
                    item("analyzer.docked.mask") = mask
                    item("analyzer.docked.language") = Languages.Current
                Else
                    cGroup = item("analyzer.docked.group")
                End If

            Case "subordinated"

                Dim subordinatedships As xml_node = Analyzer_Subordinates_Ships(item, complex)

                If subordinatedships IsNot Nothing Then

                    For Each ship As xml_node In subordinatedships.Nodes

                        ' Subordinate entries without child ships produce no nested group.
                        If ship.Nodes.Count = 0 Then Continue For

                        ' Each subordinate index has its own cached group and mask
                        ' ("group_<index>" and "group_<index>_mask"), while one language value
                        ' serves all indices.
                        If item("analyzer.subordinates.group_" & ship("index")) Is Nothing OrElse
                            Not item("analyzer.subordinates.group_" & ship("index") & "_mask") = mask Or
                            Not item("analyzer.subordinates.language") = Languages.Current Then

                            ' A nested id such as "c1_subordinated" with index 2 becomes
                            ' "c1_subordinated_2", and it takes its stored state from mGroupsState
                            ' like any other group.
                            Dim cID1 As String = cID & "_" & ship("index")

                            Dim cVisible As Boolean = mask Is Nothing

                            SyncLock mSyncLock
                                If mGroupsState.Contains(cID1) Then
                                    cVisible = mGroupsState(cID1).State
                                End If
                            End SyncLock

                            Dim cGroup1 As New ui_draw.uiGROUP(cID1, cVisible, Nothing, Nothing)
                            cGroup1.Tag = ship
                            For Each s As xml_node In ship.Nodes
                                SetSubGroup(complex, s, cGroup1, "ship", mask)
                            Next

                            ' A nested group is added only when at least one ship in it passed the
                            ' mask.
                            If cGroup1.Items.Count > 0 Then
                                isVisible = mask Is Nothing
                                cGroup.Items.Add(cGroup1, cID1, Nothing, Nothing)
                            End If

                            ' As with docked ships, only stations write the subordinate cache.
                            If Not item("class") = "station" Then Continue For
                            item("analyzer.subordinates.group_" & ship("index")) = cGroup1
                            item("analyzer.subordinates.group_" & ship("index") & "_mask") = mask
                            item("analyzer.subordinates.language") = Languages.Current

                        Else
                            Dim cGroup1 As ui_draw.uiGROUP = item("analyzer.subordinates.group_" & ship("index"))
                            If cGroup1.Items.Count > 0 Then cGroup.Items.Add(cGroup1, cGroup1.Id, Nothing, Nothing)
                        End If

                    Next

                End If

        End Select

        ' After filling, the state recorded through SetGroup is True with no mask and False with a
        ' mask, whatever state was read from mGroupsState earlier.
        If cGroup.Items.Count > 0 Or FilterMaskChecked(itemName, itemId, mask) Then
            parentGroup.Items.Add(cGroup, cID, Nothing, Nothing)
            isVisible = mask Is Nothing
            SyncLock mSyncLock
                SetGroup(cID, isVisible, True)
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' Returns whether an item passes the filter. With no mask, any item that has a name passes. A
    ''' mask starting with "id=" matches a substring of the id, and any other mask matches a
    ''' substring of the name. String.Contains compares case-sensitively.
    ''' </summary>
    Private Function FilterMaskChecked(itemName As String, itemId As String, mask As String) As Boolean

        If mask Is Nothing Then Return Not itemName Is Nothing

        If Left(mask, 3) = "id=" Then
            ' Only the text between the first and second "=" is used, after trimming, so "id= A7"
            ' searches for "A7" and passes an id such as "XA7-1".
            Dim findId As String = mask.Split("="c)(1).Trim

            If Not itemId Is Nothing AndAlso itemId.Contains(findId) Then Return True
            Return False
        End If

        If Not itemName Is Nothing AndAlso itemName.Contains(mask) Then Return True
        Return False

    End Function

End Class
