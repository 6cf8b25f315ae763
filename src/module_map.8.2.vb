' Builds map search results for one sector and groups a sector's stations by owner.
' GetSectorSearchExclamation walks each zone's stations, ships and objects. It caches a localized
' display name, color and icon under each item's map.search node, marks each item enabled or
' disabled, and returns ToolTipInfoString rows headed by a total count. The finished list is
' stored on the sector, so a repeat call with the same mask and language returns it without
' walking the zones again. GetSectorStations walks the same zone layout and splits stations into
' player and non-player collections, optionally dropping stations whose owner's relation to the
' player is below -10.
Imports System.Drawing.Color
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Partial Module module_map
    ''' <summary>
    ''' The mask is either a substring matched against each item's cached name or one of two
    ''' sentinel strings that switch the search mode. Returns Nothing when the sector or the mask is
    ''' Nothing.
    ''' </summary>
    Public Function GetSectorSearchExclamation(sector As xml_node, ByVal mask As String) As Collection
        If sector Is Nothing Or mask Is Nothing Then Return Nothing
        Dim result As New Collection
        Dim tooltip As New ToolTipInfoString
        Dim isStation As Boolean = False
        ' In "*free_ships_search*" mode stations and objects are skipped, and only ships whose
        ' owner is "ownerless" are listed, regardless of name.
        If mask = "*free_ships_search*" Then isStation = True
        Dim isAgent As Boolean = False
        ' In "*free_agents_search*" mode stations are listed by their agents instead of by name.
        ' Ships and objects still go through the Contains test, using the literal mask text.
        If mask = "*free_agents_search*" Then isAgent = True
        ' Rebuilds when there is no cached search or when the cached mask or language differs.
        ' OrElse keeps the mask and language lookups from running when map.search is missing.
        If sector("map.search") Is Nothing OrElse (Not sector("map.search.mask") = mask Or Not sector("map.search.language") = Languages.Current) Then
            If sector("map") Is Nothing Then sector.Nodes.Add(New xml_node("map"))
            If sector("map.search") Is Nothing Then sector("map").Nodes.Add(New xml_node("search"))
            ' Drops the previous results before the new language, mask and count are written.
            sector("map.search").Nodes.Clear()
            sector("map.search.language") = Languages.Current
            ' Counts every match, while only the first 14 become rows. The total drives the
            ' overflow row and the header figure.
            Dim count As Integer = 0
            If sector("connections.zones") IsNot Nothing Then
                For Each zone As xml_node In sector("connections.zones").Nodes
                    If zone("connections.stations") IsNot Nothing And Not isStation Then
                        For Each station As xml_node In zone("connections.stations").Nodes
                            'search init
                            If station("map") Is Nothing Then
                                station.Nodes.Add(New xml_node("map"))
                            End If
                            If station("map.search") Is Nothing Then station("map").Nodes.Add(New xml_node("search"))
                            Dim search As xml_node = CType(station("map.search"), xml_node)
                            ' An item's name cache is refreshed only when it is absent or was
                            ' built under another language, so after a language switch each name
                            ' is rebuilt once.
                            If search("name") Is Nothing Or Not search("language") = Languages.Current Then
                                Dim stationName As String = GetStationName(station, True, True, False)
                                If station("code") IsNot Nothing Then
                                    ' The code is appended in parentheses, so the Contains test
                                    ' below also matches a mask that is part of the code.
                                    stationName &= " (" & station("code") & ")"
                                End If
                                Dim stationMapParams = GetStationMapParams(station)
                                search("name") = stationName
                                search("nameColor") = uiGetFactionColor(CStr(station("owner")), True)
                                search("svg") = stationMapParams(1)
                                search("language") = Languages.Current
                            End If
                            ' In agent mode each agent counts once but contributes three rows: a
                            ' group caption with the name and optional rank, then negotiation and
                            ' espionage experience lines. At most 14 agents therefore yield 42
                            ' rows.
                            If isAgent Then
                                If station("agents") IsNot Nothing Then
                                    For Each agent As xml_node In station("agents").nodes
                                        count += 1
                                        tooltip = New ToolTipInfoString
                                        Dim agentParams As Object() = GetAgentRankParams(agent)
                                        tooltip.IsGroupCaption = True
                                        tooltip.Caption = Languages.GetText(CStr(agent("name")))
                                        ' The rank name is appended only when GetAgentRankParams
                                        ' returns a rank node at index 1. Index 2 supplies the
                                        ' icon.
                                        If agentParams(1) IsNot Nothing Then tooltip.Caption &= " (" & Languages.GetText(agentParams(1)("name")) & ")"
                                        tooltip.CaptionColor = uiGetFactionColor(agent("owner"), True)
                                        tooltip.SvgParams = {agentParams(2), tooltip.CaptionColor}
                                        tooltip.SignState = -1
                                        tooltip.StatusColor = tooltip.CaptionColor
                                        tooltip.Status = GetFactionName(agent("owner"), Nothing)
                                        ' count < 15 admits the first 14 matches. Later matches
                                        ' still raise count for the totals.
                                        If count < 15 Then result.Add(tooltip,)
                                        search("enabled") = 1

                                        tooltip.IsGroupCaption = False
                                        tooltip.Caption = Languages.GetText("{1001,12820}")
                                        tooltip.CaptionColor = Color.Black
                                        tooltip.SignState = -1
                                        tooltip.StatusColor = tooltip.CaptionColor
                                        tooltip.Status = GetAgentExperienceInfo(agent("diplomacy_exp_negotiation"), True)
                                        tooltip.SvgParams = Nothing
                                        If count < 15 Then result.Add(tooltip,)

                                        tooltip.IsGroupCaption = False
                                        tooltip.Caption = Languages.GetText("{1001,12821}")
                                        tooltip.CaptionColor = Color.Black
                                        tooltip.SignState = -1
                                        tooltip.StatusColor = tooltip.CaptionColor
                                        tooltip.Status = GetAgentExperienceInfo(agent("diplomacy_exp_espionage"), True)
                                        tooltip.SvgParams = Nothing
                                        If count < 15 Then result.Add(tooltip,)

                                    Next
                                Else
                                    ' A station with no agents node is disabled in agent mode.
                                    search("enabled") = 0
                                End If
                            Else
                                ' The mask is tested as a substring of the cached localized name,
                                ' including the appended code. A station is enabled only when it
                                ' matches.
                                If search("name").Contains(mask) Then
                                    count += 1
                                    tooltip = New ToolTipInfoString
                                    tooltip.IsGroupCaption = False
                                    tooltip.Caption = search("name")
                                    tooltip.CaptionColor = search("nameColor")
                                    tooltip.SvgParams = {search("svg"), tooltip.CaptionColor}
                                    tooltip.SignState = -1
                                    If count < 15 Then result.Add(tooltip,)
                                    search("enabled") = 1
                                Else
                                    search("enabled") = 0
                                End If
                            End If
                        Next
                    End If
                    ' Ships are scanned in every mode. Only the matching rule differs.
                    If zone("connections.ships") IsNot Nothing Then
                        For Each ship As xml_node In zone("connections.ships").Nodes
                            'search init
                            If ship("map") Is Nothing Then
                                ship.Nodes.Add(New xml_node("map"))
                            End If
                            If ship("map.search") Is Nothing Then ship("map").Nodes.Add(New xml_node("search"))
                            Dim search As xml_node = CType(ship("map.search"), xml_node)
                            If search("name") Is Nothing Or Not search("language") = Languages.Current Then
                                ' Uses the parameter array by position: index 0 is the name text
                                ' key, index 2 the color and index 4 the icon.
                                Dim stationName As Object = GetShipNameParams(ship, True)
                                Dim name As String = Languages.GetText(CStr(stationName(0)))
                                If ship("code") IsNot Nothing Then
                                    name &= " (" & ship("code") & ")"
                                End If
                                search("name") = name
                                search("nameColor") = stationName(2)
                                search("svg") = stationName(4)
                                search("language") = Languages.Current
                            End If
                            If isStation Then
                                ' Free-ship mode ignores the mask and enables only ships owned by
                                ' "ownerless".
                                If ship("owner") = "ownerless" Then
                                    count += 1
                                    tooltip = New ToolTipInfoString
                                    tooltip.IsGroupCaption = False
                                    tooltip.Caption = search("name")
                                    tooltip.CaptionColor = search("nameColor")
                                    tooltip.SvgParams = {search("svg"), tooltip.CaptionColor}
                                    tooltip.SignState = -1
                                    If count < 15 Then result.Add(tooltip,)
                                    search("enabled") = 1
                                Else
                                    search("enabled") = 0
                                End If
                            Else
                                If search("name").Contains(mask) Then
                                    count += 1
                                    tooltip = New ToolTipInfoString
                                    tooltip.IsGroupCaption = False
                                    tooltip.Caption = search("name")
                                    tooltip.CaptionColor = search("nameColor")
                                    tooltip.SvgParams = {search("svg"), tooltip.CaptionColor}
                                    tooltip.SignState = -1
                                    If count < 15 Then result.Add(tooltip,)
                                    search("enabled") = 1
                                Else
                                    search("enabled") = 0
                                End If
                            End If
                        Next
                    End If
                    If zone("connections.objects") IsNot Nothing And Not isStation Then
                        For Each gate As xml_node In zone("connections.objects").Nodes
                            'search init
                            If gate("map") Is Nothing Then
                                gate.Nodes.Add(New xml_node("map"))
                            End If
                            If gate("map.search") Is Nothing Then gate("map").Nodes.Add(New xml_node("search"))
                            Dim search As xml_node = CType(gate("map.search"), xml_node)
                            If search("name") Is Nothing Or Not search("language") = Languages.Current Then
                                Dim gateName As String() = GetObjectParams(gate)
                                Dim name As String = Languages.GetText(gateName(1))
                                If gate("code") IsNot Nothing Then
                                    name &= " (" & gate("code") & ")"
                                End If
                                search("name") = name
                                ' Objects use the default relation color, except owned objects of
                                ' type "datavault", which take their owner's faction color.
                                If gate("owner") Is Nothing Or gateName(0) <> "datavault" Then
                                    search("nameColor") = ui_GetRelationColor(Nothing, Nothing)
                                Else
                                    search("nameColor") = uiGetFactionColor(gate("owner"), False)
                                End If
                                ' Falls back to the "unknown" icon when SVGImages has no entry for
                                ' the object type.
                                If SVGImages.Contains(gateName(0)) Then
                                    search("svg") = gateName(0)
                                Else
                                    search("svg") = "unknown"
                                End If
                                search("language") = Languages.Current
                            End If
                            If search("name").Contains(mask) Then
                                tooltip = New ToolTipInfoString
                                tooltip.IsGroupCaption = False
                                tooltip.Caption = search("name")
                                tooltip.CaptionColor = search("nameColor")
                                tooltip.SvgParams = {search("svg"), tooltip.CaptionColor}
                                tooltip.SignState = -1
                                count += 1
                                If count < 15 Then result.Add(tooltip,)
                                search("enabled") = 1
                            Else
                                search("enabled") = 0
                            End If
                        Next
                    End If
                Next
            End If
            ' Records the mask and total so that the check at the top can compare them on the next
            ' call.
            sector("map.search.mask") = mask
            sector("map.search.count") = count
            ' Adds one overflow row for the matches beyond the 14 shown. For example, 20 matches
            ' give 14 rows plus a row whose status is "6".
            If count > 14 Then
                tooltip = New ToolTipInfoString
                tooltip.IsGroupCaption = False
                tooltip.Caption = Languages.GetText("{1002,16008}")
                ' The pattern groups digits in threes with spaces. Trim removes the blanks left by
                ' unused # positions, so 1234567 becomes "1 234 567".
                tooltip.Status = CStr(Format(count - 14, "### ### ### ### ##0")).Trim
                tooltip.StatusColor = Color.Black
                tooltip.SignState = -1
                result.Add(tooltip,)
            End If
            ' The header caption depends on the mode: free ships, agents, or a plain name search.
            tooltip = New ToolTipInfoString
            tooltip.IsGroupCaption = True
            If isStation Then
                tooltip.Caption = Languages.GetText("{30139,2}:")
            ElseIf isAgent Then
                tooltip.Caption = Languages.GetText("{1001,12817}:")
            Else
                tooltip.Caption = Languages.GetText("{1001,3223}:")
            End If
            tooltip.Status = CStr(Format(count, "### ### ### ### ##0")).Trim
            tooltip.StatusColor = Color.Black
            tooltip.SignState = 17
            ' Collection is 1-based, so inserting before index 1 puts the header ahead of every
            ' existing row. An empty collection has no index 1, so a plain Add is used instead.
            If result.Count = 0 Then result.Add(tooltip) Else result.Add(tooltip,, 1)
            ' The result is stored as the search node's children. The Else branch returns that
            ' same collection object, so callers on a cache hit share it rather than getting a
            ' copy.
            sector("map.search").Nodes = result
        Else
            result = sector("map.search").Nodes
        End If
        Return result
    End Function
    ''' <summary>
    ''' Walks every zone's stations and adds each kept station to playerStations when its owner is
    ''' "player", or to npcStations otherwise. Returns how many stations were kept.
    ''' </summary>
    Private Function GetSectorStations(sector As xml_node, ByRef npcStations As Collection, ByRef playerStations As Collection, checkRelation As Boolean, relations As Collection) As Long
        ' In a Long function, Nothing converts to 0.
        If sector Is Nothing Then Return Nothing
        Dim count As Long = 0
        If sector("connections.zones") IsNot Nothing Then
            For Each zone As xml_node In sector("connections.zones").Nodes
                If zone("connections.stations") IsNot Nothing Then
                    For Each station As xml_node In zone("connections.stations").Nodes
                        ' Relation filtering applies only when checkRelation is set and a
                        ' relations collection is supplied. Stations with no owner are never
                        ' filtered.
                        If checkRelation And relations IsNot Nothing Then
                            If station("owner") IsNot Nothing Then
                                ' Relation stays 0, so the station is kept, when the owner has no
                                ' entry in relations or that entry lists no "player" faction.
                                Dim relation As Single = 0
                                If relations.Contains(station("owner")) Then
                                    ' Looks up the owner's relations node list by faction key and
                                    ' stops at the first entry for "player".
                                    For Each n As xml_node In relations(station("owner"))("relations").Nodes
                                        If n("faction") = "player" Then
                                            relation = ui_GetRelation(n("relation"))
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' Continue For resumes the station loop, skipping the station. A
                                ' relation of -15 is dropped, while -10 is kept.
                                If relation < -10 Then Continue For
                            End If
                        End If
                        ' count grows only for kept stations, so it equals the number of stations
                        ' added to the two collections.
                        count += 1
                        If station("owner") = "player" Then
                            ' Collections are created only when first needed, and ByRef hands the
                            ' new instance back to the caller. Collections the caller passes in
                            ' are appended to, not replaced.
                            If playerStations Is Nothing Then playerStations = New Collection
                            playerStations.Add(station)
                        Else
                            If npcStations Is Nothing Then npcStations = New Collection
                            npcStations.Add(station)
                        End If
                    Next
                End If
            Next
        End If
        Return count
    End Function

End Module
