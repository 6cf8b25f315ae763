' Builds the military summary of a station module from its saved connection. Each installed
' turret, missile turret and shield generator is counted against the slots the module declares.
' Identical macros are merged into one entry. Destruction, damage and missing missile ammunition
' become sign states and tooltip entries, and a stored or default turret order is attached.
' GetComponentMilitaryInfo is the only entry point: it fills the caller's statistics node as a
' side output and returns a militaryinfo node with one child group per installed category. It
' relies on GetMacro, GetComponentMilitary, GetMilitaryGroupByConnnection and
' GetMilitaryConnectionID to resolve macros and slots, and reads order names from
' Military_Defaults under mSyncLock.
Imports System.Xml
Imports System.IO.Compression
Imports X4Builder.ui_draw

Partial Module module_Station

    ''' <summary>
    ''' Returns Nothing when the connection, its macro or a non-empty component cannot be resolved,
    ''' and statistics then keeps whatever the caller passed. Past those checks, statistics is
    ''' always replaced by a fresh node, so any earlier value the caller held is discarded.
    ''' </summary>
    Public Function GetComponentMilitaryInfo(ByVal connection As xml_node, ByVal ammunitionTags As String, Optional ByRef statistics As xml_node = Nothing) As Object
        If connection Is Nothing Then Return Nothing

        'get macro and loadout
        Dim essentialsInfo As xml_node = Nothing

        'get xml
        Dim connectionMacro = connection("macro")
        Dim essentialsMacro = GetMacro(connectionMacro)
        If essentialsMacro Is Nothing Then Return Nothing

        Dim essentialsComponent = GetComponentMilitary(essentialsMacro("component.ref"))
        If essentialsComponent Is Nothing OrElse essentialsComponent.Nodes.Count = 0 Then Return Nothing

        Dim essentialConnections As xml_node = connection("connections")
        If Not essentialConnections Is Nothing Then
            'remove stubs
            Dim temp As New Collection
            ' Re-keys the installed connections by their connection name so each slot can be
            ' addressed by key; Collection.Add throws if two entries share that name.
            For Each tempConnection As xml_node In essentialConnections.Nodes
                temp.Add(tempConnection, tempConnection("connection"))
            Next
            ' The re-keyed copy is built while the original is still being enumerated, which is
            ' why the node list is swapped afterwards instead of edited in place.
            essentialConnections.Nodes.Clear()
            essentialConnections.Nodes = temp
        End If

        essentialsInfo = New xml_node("militaryinfo")
        statistics = New xml_node("statistics")

        ' Creates one statistic per declared slot kind, starting at amount 0. The installed loop
        ' below raises the amounts, and the final check compares them with max.
        For Each childNode As xml_node In essentialsComponent.Nodes("statistics").Nodes
            Dim statisticNode As New xml_node(childNode.Name)

            Dim subKey As String = Nothing
            Dim unitTags() As String = childNode("tags")
            ' The checks run in order, so a tag list holding several of these words gets the
            ' suffix of the last match; for example, both standard and advanced yields the
            ' advanced text.
            If unitTags.Contains("boron") Then subKey = " (" + Languages.GetText("{20228,601}") + ")"
            If unitTags.Contains("standard") Then subKey = " (" + Languages.GetText("{20228,101}") + ")"
            If unitTags.Contains("advanced") Then subKey = " (" + Languages.GetText("{20228,801}") + ")"

            statisticNode("name") = Languages.GetText(childNode("name")) + subKey
            statisticNode("index") = childNode("index")
            statisticNode("max") = childNode("max")
            statisticNode("amount") = 0
            statisticNode("tags") = childNode("tags")

            Dim id = GetMilitaryConnectionID(childNode("tags"))
            statisticNode("id") = id

            ' Statistics are keyed by their connection id, which the installed loop later matches
            ' against by substring.
            statistics.Nodes.Add(statisticNode, id)
        Next

        'init
        essentialsInfo("sign") = uiSTYLES_STATE_ICON.MilitaryNone

        ' Collects the merged tooltip entries of all three groups for the module-wide summary.
        Dim exclamations As New Collection

        ' Pass 1 handles plain turrets, pass 2 missile turrets and pass 3 shield generators. The
        ' pass number also becomes the group index and decides whether a default order applies.
        For count = 1 To 3
            Dim elemType As String = Nothing
            Dim elemSubType As String = Nothing
            Dim elemCaption As String = Nothing
            Dim isMissileTurret As Boolean = False

            Select Case count
                Case 1
                    elemType = "turret"
                    elemSubType = "turret"
                    elemCaption = Languages.GetText("{1001,8397}")
                Case 2
                    elemType = "turret"
                    elemSubType = "missileturret"
                    elemCaption = Languages.GetText("{1001,9031}")
                    ' Missile turrets get ammunition checks and capacity only when the caller
                    ' passes ammunition tags that do not mention virtual.
                    If Not ammunitionTags Is Nothing AndAlso Not ammunitionTags.Contains("virtual") Then
                        isMissileTurret = True
                    End If
                Case 3
                    elemType = "shield"
                    elemSubType = "shieldgenerator"
                    elemCaption = Languages.GetText("{20215,2001}")
            End Select

            ' Highest sign reached within this group. Signs are compared with <, so a larger enum
            ' value is treated as more severe.
            Dim bestSign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            Dim group As New xml_node(elemSubType)
            group("name") = elemCaption
            group("index") = count
            group("properly") = 0

            ' temp holds one node per distinct macro, keyed by macro name; childs holds every
            ' tooltip entry raised in this pass.
            Dim temp As New Collection
            Dim childs As New Collection

            'add sign of string (drawn in list view)
            If Not essentialConnections Is Nothing Then
                For Each connectionNode As xml_node In essentialConnections.Nodes

                    ' Slots still under construction are ignored entirely, and only connections
                    ' whose node name matches this pass's subtype are counted.
                    If connectionNode("state") = "construction" Then Continue For
                    If connectionNode.Name <> elemSubType Then Continue For

                    'get macro
                    Dim essentialMacro As String = connectionNode("macro")
                    Dim child = GetMacro(essentialMacro)
                    If child Is Nothing Then Continue For

                    'get hull
                    Dim hull As Single = -1 'ignore hull
                    ' A missing hull value leaves -1, which falls through to the intact branch
                    ' below; 0 means destroyed and any positive value means damaged.
                    If Not connectionNode("hull") Is Nothing Then hull = connectionNode("hull")

                    Dim elemNode As xml_node = Nothing

                    Dim elemName As String = Languages.GetText(child("properties.identification.name"))
                    Dim elemGroup = GetMilitaryGroupByConnnection(essentialsComponent, connectionNode("connection"))
                    ' Connections that map to no slot group of the component are skipped before
                    ' they are counted anywhere.
                    If elemGroup Is Nothing Then Continue For
                    Dim elemKey As String = elemType + "." & elemGroup("type")

                    For Each statistic As xml_node In statistics.Nodes
                        ' The statistic id is matched by substring, so one installed element
                        ' raises every statistic whose id contains its type key; for example, key
                        ' turret.medium matches any id containing that text.
                        If statistic("id").Contains(elemKey) Then
                            statistic("amount") += 1
                        End If
                    Next

                    ' Identical macros share one node. A second turret of the same macro raises
                    ' only its amount and the group total, not the per-type count.
                    If temp.Contains(essentialMacro) Then
                        'dublicate
                        elemNode = temp(essentialMacro)
                        elemNode("amount") += 1
                        group("amount") += 1
                    Else
                        If elemGroup Is Nothing Then Continue For

                        'new macro
                        elemNode = New xml_node("turret")
                        elemNode("macro") = essentialMacro
                        elemNode("name") = elemName
                        elemNode("type") = elemGroup("type")

                        ' Counts distinct macros per group type, not installed units.
                        group(elemNode("type")) += 1

                        elemNode("amount") = 1
                        elemNode("properly") = 0
                        elemNode("sign") = uiSTYLES_STATE_ICON.NONE
                        temp.Add(elemNode, essentialMacro)

                        group("amount") += 1

                        'get ordersystem
                        SyncLock mSyncLock
                            ' A mode stored on the connection always overwrites the group's mode,
                            ' so the last new macro carrying a mode wins. Without one, the first
                            ' new turret macro sets attack-capital for missile turrets or
                            ' attack-enemies otherwise; shields get no order.
                            If connectionNode("mode") Is Nothing Then
                                If count < 3 And group("mode") Is Nothing Then
                                    If isMissileTurret Then
                                        Dim modeName As String = Military_Defaults("orders").Nodes("attackcapital")("name")
                                        group("mode") = Languages.GetText(modeName)
                                    Else
                                        Dim modeName As String = Military_Defaults("orders").Nodes("attackenemies")("name")
                                        group("mode") = Languages.GetText(modeName)
                                    End If
                                End If
                            Else
                                Dim modeName As String = Military_Defaults("orders").Nodes(connectionNode("mode"))("name")
                                group("mode") = Languages.GetText(modeName)
                            End If
                        End SyncLock
                    End If

                    'missile weapon
                    If isMissileTurret AndAlso Not child("properties.storage.capacity") Is Nothing Then
                        'calculate ammunition_capacity
                        essentialsInfo("ammunition_capacity") += child("properties.storage.capacity")
                    End If

                    'hull
                    Dim exclamation As Object = Nothing

                    ' Destroyed sets the module sign unconditionally, while damaged and
                    ' ammunition-out only raise a lower sign.
                    If connectionNode("state") = "wreck" OrElse hull = 0 Then
                        elemNode("sign") = uiSTYLES_STATE_ICON.MilitaryDestroyed
                        bestSign = uiSTYLES_STATE_ICON.MilitaryDestroyed
                        essentialsInfo("sign") = uiSTYLES_STATE_ICON.MilitaryDestroyed

                        'create exclamation
                        exclamation = New ui_draw.ToolTipInfoString
                        With exclamation
                            .Caption = elemName
                            .CaptionColor = Color.Black
                            .IsGroupCaption = False
                            .SignState = uiSTYLES_STATE_ICON.MilitaryDestroyed
                            .Status = Languages.GetText("{1001,1502}")
                            .StatusColor = Color.Red
                            .Tag = MilitaryExclamationTypes.Destroyed
                        End With

                    ElseIf hull > 0 Then
                        If elemNode("sign") < uiSTYLES_STATE_ICON.MilitaryWrecked Then
                            elemNode("sign") = uiSTYLES_STATE_ICON.MilitaryWrecked
                        End If

                        If essentialsInfo("sign") < uiSTYLES_STATE_ICON.MilitaryWrecked Then
                            essentialsInfo("sign") = uiSTYLES_STATE_ICON.MilitaryWrecked
                        End If

                        If bestSign < uiSTYLES_STATE_ICON.MilitaryWrecked Then
                            bestSign = uiSTYLES_STATE_ICON.MilitaryWrecked
                        End If

                        ' Fraction of the macro's maximum hull. For example, hull 150 with max
                        ' 1000 gives 0.15, shown as 15% in orange, while 100 of 1000 gives 0.1,
                        ' shown as 10% in red.
                        Dim currentHull As Single = hull / child("properties.hull.max")

                        'create exclamation
                        exclamation = New ui_draw.ToolTipInfoString
                        With exclamation
                            .Caption = elemName
                            .CaptionColor = Color.Black
                            .IsGroupCaption = False
                            .SignState = uiSTYLES_STATE_ICON.MilitaryWrecked
                            .Status = Languages.GetText("{1001,1}: ") + Format(currentHull, "##0%").Trim()
                            .StatusColor = Color.DarkOrange
                            If currentHull <= 0.1 Then .StatusColor = Color.Red
                            .Tag = MilitaryExclamationTypes.Wrecked
                        End With

                    Else

                        'ammunition
                        If isMissileTurret AndAlso Not child("properties.ammunition.tags") Is Nothing Then
                            ' The turret counts as out of ammunition when its ammunition tag text
                            ' appears nowhere in the caller's ammunitionTags string.
                            If Not ammunitionTags.Contains(child("properties.ammunition.tags")) Then
                                'missile out
                                If elemNode("sign") < uiSTYLES_STATE_ICON.MilitaryAmmunitionOut Then
                                    elemNode("sign") = uiSTYLES_STATE_ICON.MilitaryAmmunitionOut
                                End If

                                If essentialsInfo("sign") < uiSTYLES_STATE_ICON.MilitaryAmmunitionOut Then
                                    essentialsInfo("sign") = uiSTYLES_STATE_ICON.MilitaryAmmunitionOut
                                End If

                                If bestSign < uiSTYLES_STATE_ICON.MilitaryAmmunitionOut Then
                                    bestSign = uiSTYLES_STATE_ICON.MilitaryAmmunitionOut
                                End If

                                'create exclamation
                                exclamation = New ui_draw.ToolTipInfoString
                                With exclamation
                                    .Caption = elemName
                                    .CaptionColor = Color.Black
                                    .IsGroupCaption = False
                                    .SignState = uiSTYLES_STATE_ICON.MilitaryAmmunitionOut
                                    .Status = Languages.GetText("{1001,9412}")
                                    .StatusColor = Color.Red
                                    .Tag = MilitaryExclamationTypes.NoAmmunition
                                End With
                            End If
                        End If

                        ' Undamaged elements count as properly installed even when they are out of
                        ' ammunition.
                        elemNode("properly") += 1
                        group("properly") += 1
                    End If

                    If Not exclamation Is Nothing Then childs.Add(exclamation)

                    If childs.Count > 0 Then elemNode("exclamations") = childs
                Next
            End If

            ' Rebuilds temp in sorted order so the group lists its elements by type, then name.
            If temp.Count > 0 Then
                Dim orderedNodes As New SortedList(Of String, xml_node)
                For Each child As xml_node In temp
                    ' Sorts elements by type, then name. The macro keeps the key unique, as two
                    ' different macros may share the same type and name.
                    orderedNodes.Add(child("type") & " " & child("name") & " " & child("macro"), child)
                Next
                temp.Clear()

                For Each elem In orderedNodes
                    Dim child = elem.Value
                    temp.Add(child, child("macro"))
                Next
            End If

            ' bestSign stays NONE when every element in the group was undamaged and supplied.
            group("sign") = bestSign
            group.Nodes = temp

            If childs.Count > 0 Then
                'put all exclamations into parent info node (group)
                Dim orderedExclamations As New SortedList(Of String, ui_draw.ToolTipInfoString)
                Dim macroExclamation As ui_draw.ToolTipInfoString
                ' Merges entries with the same exclamation type and caption. The first one keeps
                ' its original type and caption in Ref and reuses Tag as a counter, and later ones
                ' raise that counter; for example, three destroyed turrets of one name become one
                ' entry with Tag 3.
                For Each exclamation As ui_draw.ToolTipInfoString In childs
                    Dim key As String = exclamation.Tag.ToString + "_" + exclamation.Caption
                    If orderedExclamations.ContainsKey(key) Then
                        macroExclamation = orderedExclamations(key)
                        macroExclamation.Tag += 1
                        orderedExclamations(key) = macroExclamation
                    Else
                        exclamation.Ref = {exclamation.Tag, exclamation.Caption}
                        exclamation.Tag = 1
                        orderedExclamations.Add(key, exclamation)
                    End If
                Next

                Dim groupExclamations As New Collection
                For Each elem In orderedExclamations
                    macroExclamation = elem.Value
                    Dim amount As Integer = macroExclamation.Tag
                    Dim subState As uiSTYLES_STATE_ICON = macroExclamation.SignState
                    Dim subStatus As String = Nothing

                    Select Case subState
                        Case uiSTYLES_STATE_ICON.MilitaryAmmunitionOut
                            subStatus = Languages.GetText("{1001,9412}")
                        Case uiSTYLES_STATE_ICON.MilitaryWrecked
                            subStatus = Languages.GetText("{1001,1501}")
                        Case uiSTYLES_STATE_ICON.MilitaryDestroyed
                            subStatus = Languages.GetText("{1001,1502}")
                        Case Else
                            Debugger.Break()
                    End Select

                    ' Turns the counter into the caption, for example 3 × name, and replaces
                    ' per-element status such as the hull percentage with a generic state text.
                    macroExclamation.Caption = amount.ToString + " × " + macroExclamation.Caption
                    macroExclamation.Status = subStatus

                    groupExclamations.Add(macroExclamation)
                Next

                group("exclamations") = groupExclamations

                'create essentialsInfo exclamations summary 
                For Each exclamation As ui_draw.ToolTipInfoString In groupExclamations
                    exclamations.Add(exclamation)
                Next
            End If

            ' Groups with nothing installed are left out of the result.
            If group.Nodes.Count > 0 Then
                essentialsInfo.Nodes.Add(group, elemSubType)
            End If
        Next

        If exclamations.Count > 0 Then
            'sort string exclamations
            Dim orderedExclamations As New SortedList(Of String, ui_draw.ToolTipInfoString)
            Dim macroExclamation As ui_draw.ToolTipInfoString
            For Each exclamation As ui_draw.ToolTipInfoString In exclamations
                ' Ref still holds the exclamation type and original caption, so the module-wide
                ' list is ordered by type and then caption across all groups.
                Dim key As String = exclamation.Ref(0) & "_" & exclamation.Ref(1)
                orderedExclamations.Add(key, exclamation)
            Next

            exclamations.Clear()
            For Each elem In orderedExclamations
                macroExclamation = elem.Value
                exclamations.Add(macroExclamation)
            Next

            essentialsInfo("exclamations") = exclamations
        End If

        'main sign
        If statistics.Nodes.Count > 0 Then
            'want full armed
            Dim isFullAmount As Boolean = True
            ' The module is shown as fully armed only when every declared slot kind reached its
            ' max and no element raised a warning sign; a missing amount counts as short.
            For Each statistic As xml_node In statistics.Nodes
                If statistic("amount") Is Nothing OrElse statistic("amount") < statistic("max") Then isFullAmount = False
            Next

            If isFullAmount AndAlso essentialsInfo("sign") = uiSTYLES_STATE_ICON.MilitaryNone Then
                essentialsInfo("sign") = uiSTYLES_STATE_ICON.MilitaryOK
            End If
        ElseIf essentialsInfo("sign") = uiSTYLES_STATE_ICON.MilitaryNone Then
            ' With no declared slots and no warning, the module gets no sign at all instead of the
            ' no-military sign.
            essentialsInfo("sign") = uiSTYLES_STATE_ICON.NONE
        End If

        Return essentialsInfo
    End Function

End Module
