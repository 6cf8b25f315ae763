' Builds a loadout analysis node for a station connection and caches it under the connection's
' "analyzer" subtree. The node is rebuilt only when it is missing or was made for a different
' language. It takes the military info from GetComponentMilitaryInfo and collects that info's
' exclamation tooltips plus a group caption. It then reorders the missing-goods nodes by "index"
' and turns each into an "amount / max" tooltip line. The result is always read back from the
' "analyzer.loadout" path.
Partial Module module_Station

    Public Function GetBuildmoduleLoadoutInfo(connection As xml_node, Optional station As xml_node = Nothing, Optional ammunitionsTags As String = Nothing) As xml_node

        ' And binds tighter than Or, so this exits when there is no connection, or when neither a
        ' station nor ammunition tags were given.
        If connection Is Nothing Or station Is Nothing And ammunitionsTags Is Nothing Then Return Nothing
        If station IsNot Nothing AndAlso Not GetExclamationTrigger(station, exclamationParameter.Loadout) Then Return Nothing
        If Not connection("enabled") Then Return Nothing

        If connection("analyzer.loadout") Is Nothing Or Not connection("analyzer.loadout.language") = Languages.Current Then
            If connection("analyzer") Is Nothing Then connection.Nodes.Add(New xml_node("analyzer"))
            ' Dropping the stale loadout first leaves exactly one loadout child after the add at
            ' the end.
            connection("analyzer").RemoveSubNodes({"loadout"})

            Dim loadoutInfo As New xml_node("loadout")
            loadoutInfo("sign") = ui_draw.uiSTYLES_STATE_ICON.NONE
            loadoutInfo("language") = Languages.Current

            ' Tags come from the station only when the caller passed none; the guard above ensures
            ' at least one of them exists.
            If ammunitionsTags Is Nothing Then ammunitionsTags = GetStationAmmunitionTags(station, Nothing)

            Dim exclamationNode As xml_node = Nothing
            Dim tooltipInfo As ui_draw.ToolTipInfoString = Nothing
            ' The call may set exclamationNode, which the steps below read.
            Dim militaryLoadoutInfo As xml_node = GetComponentMilitaryInfo(connection, ammunitionsTags, exclamationNode)

            If militaryLoadoutInfo IsNot Nothing Then

                loadoutInfo("sign") = militaryLoadoutInfo("sign")

                Dim allExclamations As New Collection

                If militaryLoadoutInfo.Nodes.Count Then

                    If militaryLoadoutInfo("exclamations") IsNot Nothing Then
                        For Each exclamationInfo As ui_draw.ToolTipInfoString In militaryLoadoutInfo("exclamations")
                            allExclamations.Add(exclamationInfo)
                        Next
                    End If

                    tooltipInfo = New ui_draw.ToolTipInfoString With {.Caption = Languages.GetText("{1001,7935}:"), .CaptionColor = Color.Black, .IsGroupCaption = True, .SignState = ui_draw.uiSTYLES_STATE_ICON.ICON_EXCLAMATION_1}

                    ' The status line is added only when an exclamation node exists but lists no
                    ' goods.
                    If exclamationNode IsNot Nothing AndAlso exclamationNode.Nodes.Count = 0 Then
                        tooltipInfo.Status = Languages.GetText("{1001,7936}")
                        tooltipInfo.StatusColor = Color.Black
                    End If

                    allExclamations.Add(tooltipInfo)
                End If

                loadoutInfo.Nodes.Add(militaryLoadoutInfo)

                If (exclamationNode IsNot Nothing) AndAlso exclamationNode.Nodes.Count > 0 Then

                    Dim orderedExclamationNodes As New SortedList(Of Integer, xml_node)
                    For Each exclamationSubNode As xml_node In exclamationNode.Nodes
                        ' SortedList.Add throws on a duplicate key, so each "index" must be
                        ' unique; indices 3, 1, 2 come out as 1, 2, 3.
                        orderedExclamationNodes.Add(exclamationSubNode("index"), exclamationSubNode)
                    Next

                    ' Clearing and re-adding rebuilds the children in ascending index order.
                    exclamationNode.Nodes.Clear()

                    For Each orderedNode As KeyValuePair(Of Integer, xml_node) In orderedExclamationNodes
                        exclamationNode.Nodes.Add(orderedNode.Value)
                    Next

                    For Each missingGoods As xml_node In exclamationNode.Nodes

                        ' For example, amount 4 and max 10 give the status "4 / 10".
                        tooltipInfo = New ui_draw.ToolTipInfoString With {.Caption = missingGoods("name"), .CaptionColor = Color.Black, .IsGroupCaption = False, .SignState = ui_draw.uiSTYLES_STATE_ICON.NONE, .Status = missingGoods("amount") & " / " & missingGoods("max"), .StatusColor = Color.Black}

                        allExclamations.Add(tooltipInfo)
                    Next

                    loadoutInfo.Nodes.Add(exclamationNode)
                End If

                If allExclamations.Count > 0 Then loadoutInfo("exclamations") = allExclamations

            End If

            ' The node is stored even without military info, so that case is cached with sign
            ' NONE.
            connection("analyzer").Nodes.Add(loadoutInfo)
        End If

        Return connection("analyzer.loadout")
    End Function
End Module
