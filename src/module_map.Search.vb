Partial Module module_map

    ''' <summary>
    ''' Builds tooltip rows for one sector's map search and caches them on the sector node.
    ''' Stations, ships and objects are matched by their cached display name, or by agents or
    ''' ownerless ships in the two special modes. The returned collection holds a header row with
    ''' the total first, then at most 14 matches, then a row counting the rest.
    ''' </summary>
    Public Function GetSectorSearchExclamation(sector As xml_node, mask As String) As Collection
        ' A missing sector or mask gives Nothing rather than an empty collection, so callers must
        ' check for it.
        If sector Is Nothing Or mask Is Nothing Then Return Nothing

        Dim exclList As New Collection
        Dim exclInfo As New ui_draw.ToolTipInfoString
        ' These two exact mask values switch the search into special modes instead of being
        ' matched as text.
        Dim filterFreeShips As Boolean = False
        If mask = "*free_ships_search*" Then filterFreeShips = True

        Dim filterFreeAgents As Boolean = False
        If mask = "*free_agents_search*" Then filterFreeAgents = True

        ' The list is rebuilt only when there is no cached search, or when the mask or the current
        ' language differs from the cached one. Otherwise the stored rows are returned as they
        ' are.
        If sector("map.search") Is Nothing OrElse
           (Not sector("map.search.mask") = mask Or
           Not sector("map.search.language") = Languages.Current) Then

            If sector("map") Is Nothing Then sector.Nodes.Add(New xml_node("map"))
            If sector("map.search") Is Nothing Then sector("map").Nodes.Add(New xml_node("search"))
            ' Old rows are removed before rebuilding, so results from an earlier mask never mix
            ' with the new ones.
            sector("map.search").Nodes.Clear()
            sector("map.search.language") = Languages.Current

            ' Counts matches: stations, ships, objects, or agents in agent mode. A matching agent
            ' counts once even though it produces three rows.
            Dim count As Integer = 0

            If sector("connections.zones") IsNot Nothing Then
                For Each zone As xml_node In sector("connections.zones").Nodes

                    ' In free-ships mode stations are skipped entirely; only ships are considered.
                    If zone("connections.stations") IsNot Nothing And Not filterFreeShips Then
                        For Each station As xml_node In zone("connections.stations").Nodes

                            ' Each station gets its own map/search node on demand, where its
                            ' display name, colour and icon are cached.
                            If station("map") Is Nothing Then station.Nodes.Add(New xml_node("map"))
                            If station("map.search") Is Nothing Then station("map").Nodes.Add(New xml_node("search"))
                            Dim mapSearch As xml_node = station("map.search")

                            ' The name is recomputed only when it is missing or was built for
                            ' another language, so a language switch refreshes every entry.
                            If mapSearch("name") Is Nothing Or
                                   Not mapSearch("language") = Languages.Current Then
                                Dim name = GetStationName(station, True, True, False)
                                ' The code is appended to the cached name, so a search for the
                                ' code text also matches.
                                If Not station("code") Is Nothing Then name &= " (" & station("code") & ")"
                                Dim params = GetStationMapParams(station)

                                mapSearch("name") = name
                                mapSearch("nameColor") = uiGetFactionColor(station("owner"), True)
                                mapSearch("svg") = params(1)
                                mapSearch("language") = Languages.Current
                            End If

                            ' In agent mode the station's name is ignored; the station is enabled
                            ' only when it carries an agents node.
                            If filterFreeAgents Then
                                If station("agents") IsNot Nothing Then
                                    For Each node As xml_node In station("agents").nodes
                                        count += 1
                                        ' The fields are set straight after assigning Nothing, so
                                        ' ToolTipInfoString is a structure. Each Add stores a
                                        ' copy, so reusing the variable for the next row leaves
                                        ' rows already added unchanged.
                                        exclInfo = Nothing

                                        Dim params = GetAgentRankParams(node)
                                        exclInfo.IsGroupCaption = True
                                        exclInfo.Caption = Languages.GetText(node("name"))
                                        If params(1) IsNot Nothing Then exclInfo.Caption &= " (" & Languages.GetText(params(1)("name")) & ")"
                                        exclInfo.CaptionColor = uiGetFactionColor(node("owner"), True)
                                        exclInfo.SvgParams = {params(2), exclInfo.CaptionColor}
                                        exclInfo.SignState = uiSTYLES_STATE_ICON.NONE
                                        exclInfo.StatusColor = exclInfo.CaptionColor
                                        exclInfo.Status = GetFactionName(node("owner"), Nothing)
                                        ' All three rows of one agent test the same count, so an
                                        ' agent is listed whole or not at all. Up to 14 agents
                                        ' give 42 rows.
                                        If count < 15 Then exclList.Add(exclInfo)
                                        mapSearch("enabled") = 1

                                        exclInfo.IsGroupCaption = False
                                        exclInfo.Caption = Languages.GetText("{1001,12820}")
                                        exclInfo.CaptionColor = Color.Black
                                        exclInfo.SignState = uiSTYLES_STATE_ICON.NONE
                                        exclInfo.StatusColor = exclInfo.CaptionColor
                                        exclInfo.Status = GetAgentExperienceInfo(node("diplomacy_exp_negotiation"), True)
                                        exclInfo.SvgParams = Nothing
                                        If count < 15 Then exclList.Add(exclInfo)


                                        exclInfo.IsGroupCaption = False
                                        exclInfo.Caption = Languages.GetText("{1001,12821}")
                                        exclInfo.CaptionColor = Color.Black
                                        exclInfo.SignState = uiSTYLES_STATE_ICON.NONE
                                        exclInfo.StatusColor = exclInfo.CaptionColor
                                        exclInfo.Status = GetAgentExperienceInfo(node("diplomacy_exp_espionage"), True)
                                        exclInfo.SvgParams = Nothing
                                        If count < 15 Then exclList.Add(exclInfo)
                                    Next
                                Else
                                    mapSearch("enabled") = 0
                                End If
                            Else
                                ' String.Contains is ordinal and case-sensitive, so "Wharf" does
                                ' not match "wharf".
                                If mapSearch("name").Contains(mask) Then
                                    count += 1
                                    exclInfo = Nothing
                                    exclInfo.IsGroupCaption = False
                                    exclInfo.Caption = mapSearch("name")
                                    exclInfo.CaptionColor = mapSearch("nameColor")
                                    exclInfo.SvgParams = {mapSearch("svg"), exclInfo.CaptionColor}
                                    exclInfo.SignState = uiSTYLES_STATE_ICON.NONE
                                    If count < 15 Then exclList.Add(exclInfo)
                                    mapSearch("enabled") = 1
                                Else
                                    mapSearch("enabled") = 0
                                End If
                            End If
                        Next
                    End If
                    If zone("connections.ships") IsNot Nothing Then
                        For Each ship As xml_node In zone("connections.ships").Nodes

                            If ship("map") Is Nothing Then ship.Nodes.Add(New xml_node("map"))
                            If ship("map.search") Is Nothing Then ship("map").Nodes.Add(New xml_node("search"))
                            Dim mapSearch As xml_node = ship("map.search")

                            If mapSearch("name") Is Nothing Or
                                   Not mapSearch("language") = Languages.Current Then
                                ' From the returned array, index 0 is used as the name text, index
                                ' 2 as the colour and index 4 as the icon.
                                Dim nameParams = GetShipNameParams(ship, True)
                                Dim name As String = Languages.GetText(nameParams(0))
                                If Not ship("code") Is Nothing Then name &= " (" & ship("code") & ")"

                                mapSearch("name") = name
                                mapSearch("nameColor") = nameParams(2)
                                mapSearch("svg") = nameParams(4)
                                mapSearch("language") = Languages.Current
                            End If

                            If filterFreeShips Then
                                ' Free-ships mode accepts only ships whose owner is exactly
                                ' "ownerless", whatever their name.
                                If ship("owner") = "ownerless" Then
                                    count += 1
                                    exclInfo = Nothing
                                    exclInfo.IsGroupCaption = False
                                    exclInfo.Caption = mapSearch("name")
                                    exclInfo.CaptionColor = mapSearch("nameColor")
                                    exclInfo.SvgParams = {mapSearch("svg"), exclInfo.CaptionColor}
                                    exclInfo.SignState = uiSTYLES_STATE_ICON.NONE
                                    If count < 15 Then exclList.Add(exclInfo)
                                    mapSearch("enabled") = 1
                                Else
                                    mapSearch("enabled") = 0
                                End If
                            Else
                                If mapSearch("name").Contains(mask) Then
                                    count += 1
                                    exclInfo = Nothing
                                    exclInfo.IsGroupCaption = False
                                    exclInfo.Caption = mapSearch("name")
                                    exclInfo.CaptionColor = mapSearch("nameColor")
                                    exclInfo.SvgParams = {mapSearch("svg"), exclInfo.CaptionColor}
                                    exclInfo.SignState = uiSTYLES_STATE_ICON.NONE
                                    If count < 15 Then exclList.Add(exclInfo)
                                    mapSearch("enabled") = 1
                                Else
                                    mapSearch("enabled") = 0
                                End If
                            End If
                        Next
                    End If
                    ' Objects are also skipped in free-ships mode. In every other mode they are
                    ' matched by name against the mask.
                    If zone("connections.objects") IsNot Nothing And Not filterFreeShips Then
                        For Each obj As xml_node In zone("connections.objects").Nodes
                            If obj("map") Is Nothing Then obj.Nodes.Add(New xml_node("map"))
                            If obj("map.search") Is Nothing Then obj("map").Nodes.Add(New xml_node("search"))
                            Dim mapSearch As xml_node = obj("map.search")

                            If mapSearch("name") Is Nothing Or
                                   Not mapSearch("language") = Languages.Current Then
                                Dim info As String() = GetObjectParams(obj)
                                Dim name = Languages.GetText(info(1))
                                If Not obj("code") Is Nothing Then name &= " (" & obj("code") & ")"

                                mapSearch("name") = name
                                ' Objects get the neutral relation colour unless they are owned
                                ' datavaults, which take their owner's faction colour.
                                If obj("owner") Is Nothing Or Not info(0) = "datavault" Then
                                    mapSearch("nameColor") = ui_GetRelationColor(Nothing, Nothing)
                                Else
                                    mapSearch("nameColor") = uiGetFactionColor(obj("owner"), False)
                                End If
                                ' Types without a known SVG image fall back to the "unknown" icon.
                                If SVGImages.Contains(info(0)) Then mapSearch("svg") = info(0) Else mapSearch("svg") = "unknown"
                                mapSearch("language") = Languages.Current
                            End If

                            If Not mapSearch("name").Contains(mask) Then
                                mapSearch("enabled") = 0
                            Else
                                exclInfo = Nothing
                                exclInfo.IsGroupCaption = False
                                exclInfo.Caption = mapSearch("name")
                                exclInfo.CaptionColor = mapSearch("nameColor")
                                exclInfo.SvgParams = {mapSearch("svg"), exclInfo.CaptionColor}
                                exclInfo.SignState = uiSTYLES_STATE_ICON.NONE
                                ' As in the other branches, the count rises before the cap test,
                                ' so the 15th match is counted but not listed.
                                count += 1
                                If count < 15 Then exclList.Add(exclInfo)
                                mapSearch("enabled") = 1
                            End If
                        Next
                    End If
                Next
            End If

            sector("map.search.mask") = mask
            sector("map.search.count") = count

            ' For example, 20 matches give 14 listed rows plus this row showing 6.
            If count > 14 Then
                exclInfo = Nothing
                exclInfo.IsGroupCaption = False
                exclInfo.Caption = Languages.GetText("{1002,16008}")
                ' The spaced pattern groups digits in threes and Trim drops the leading padding,
                ' so 1234 reads "1 234".
                exclInfo.Status = Format((count - 14), "### ### ### ### ##0").Trim
                exclInfo.StatusColor = Color.Black
                exclInfo.SignState = uiSTYLES_STATE_ICON.NONE
                exclList.Add(exclInfo)
            End If

            ' The header row names the search mode and shows the full count, not only the listed
            ' rows.
            exclInfo = Nothing
            exclInfo.IsGroupCaption = True
            If filterFreeShips Then
                exclInfo.Caption = Languages.GetText("{30139,2}:")
            ElseIf filterFreeAgents Then
                exclInfo.Caption = Languages.GetText("{1001,12817}:")
            Else
                exclInfo.Caption = Languages.GetText("{1001,3223}:")
            End If
            exclInfo.Status = Format(count, "### ### ### ### ##0").Trim
            exclInfo.StatusColor = Color.Black
            exclInfo.SignState = 19
            ' Passing 1 as the Before argument inserts the header at the front of the list, ahead
            ' of the match rows.
            If exclList.Count = 0 Then exclList.Add(exclInfo) Else exclList.Add(exclInfo, , 1)

            ' The finished list becomes the sector's cached search result, which the Else branch
            ' hands back on the next call with the same mask and language.
            sector("map.search").Nodes = exclList
        Else
            ' Cached calls return the stored collection object itself, not a new copy.
            exclList = sector("map.search").Nodes
        End If
        Return exclList
    End Function

    ''' <summary>
    ''' Refreshes the map search of every sector for the mask, so each station, ship and object
    ''' carries its map.search.enabled flag and each sector its match count. An empty mask matches
    ''' every name, which clears a search.
    ''' </summary>
    Public Sub GalaxyUpdateSearchParams(galaxy As xml_node, mask As String)
        If galaxy Is Nothing OrElse galaxy("connections.clusters") Is Nothing Then Return
        For Each cluster As xml_node In galaxy("connections.clusters").Nodes
            If cluster("connections.sectors") Is Nothing Then Continue For
            For Each sector As xml_node In cluster("connections.sectors").Nodes
                GetSectorSearchExclamation(sector, mask)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Galaxy counterpart of GetSectorSearchExclamation: a header with the total number of
    ''' matches, then one row per sector of a visible cluster that has matches (its name and count),
    ''' at most 14, then a row counting the sectors left out.
    ''' </summary>
    Public Function GetGalaxySearchExclamation(galaxy As xml_node, mask As String) As Collection
        If galaxy Is Nothing Or mask Is Nothing Then Return Nothing

        Dim exclList As New Collection
        Dim exclInfo As New ui_draw.ToolTipInfoString
        Dim total As Integer = 0
        Dim sectors As Integer = 0

        If galaxy("connections.clusters") IsNot Nothing Then
            For Each cluster As xml_node In galaxy("connections.clusters").Nodes
                If cluster("hidden") OrElse cluster("connections.sectors") Is Nothing Then Continue For
                For Each sector As xml_node In cluster("connections.sectors").Nodes
                    GetSectorSearchExclamation(sector, mask)
                    Dim count As Integer = Val(sector("map.search.count"))
                    If count = 0 Then Continue For
                    total += count
                    sectors += 1
                    exclInfo = Nothing
                    exclInfo.IsGroupCaption = False
                    exclInfo.Caption = GetSectorName(sector)
                    exclInfo.CaptionColor = Color.Black
                    exclInfo.Status = Format(count, "### ### ### ### ##0").Trim
                    exclInfo.StatusColor = Color.Black
                    exclInfo.SignState = uiSTYLES_STATE_ICON.NONE
                    If sectors < 15 Then exclList.Add(exclInfo)
                Next
            Next
        End If

        If sectors > 14 Then
            exclInfo = Nothing
            exclInfo.IsGroupCaption = False
            exclInfo.Caption = Languages.GetText("{1002,16008}")
            exclInfo.Status = Format((sectors - 14), "### ### ### ### ##0").Trim
            exclInfo.StatusColor = Color.Black
            exclInfo.SignState = uiSTYLES_STATE_ICON.NONE
            exclList.Add(exclInfo)
        End If

        exclInfo = Nothing
        exclInfo.IsGroupCaption = True
        If mask = "*free_ships_search*" Then
            exclInfo.Caption = Languages.GetText("{30139,2}:")
        ElseIf mask = "*free_agents_search*" Then
            exclInfo.Caption = Languages.GetText("{1001,12817}:")
        Else
            exclInfo.Caption = Languages.GetText("{1001,3223}:")
        End If
        exclInfo.Status = Format(total, "### ### ### ### ##0").Trim
        exclInfo.StatusColor = Color.Black
        exclInfo.SignState = 19
        If exclList.Count = 0 Then exclList.Add(exclInfo) Else exclList.Add(exclInfo, , 1)

        Return exclList
    End Function

    ''' <summary>
    ''' Walks every zone of the sector and adds each station to the player or NPC collection,
    ''' creating either one only when needed. It returns how many stations were added in this call,
    ''' not the collections' totals.
    ''' </summary>
    Private Function GetSectorStations(sector As xml_node, ByRef npcStations As Collection, ByRef playerStations As Collection, checkRelation As Boolean, relations As Collection) As Long
        If sector Is Nothing Then Return 0

        Dim stationCount As Long = 0

        If sector("connections.zones") IsNot Nothing Then
            For Each zone As xml_node In sector("connections.zones").Nodes
                If zone("connections.stations") IsNot Nothing Then
                    For Each station As xml_node In zone("connections.stations").Nodes
                        ' And binds tighter than AndAlso, so the owner test short-circuits the
                        ' whole check. Stations without an owner are never filtered out.
                        If checkRelation And Not relations Is Nothing AndAlso station("owner") IsNot Nothing Then
                            Dim relation As Single = 0
                            ' The owner's relation entries are looked up by faction key. If the
                            ' owner or its entry for the player is absent, the relation stays 0
                            ' and the station is kept.
                            If relations.Contains(station("owner")) Then
                                For Each fRelation As xml_node In relations(station("owner"))("relations").Nodes
                                    If fRelation("faction") = "player" Then
                                        relation = ui_GetRelation(fRelation("relation"))
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Only relations strictly below -10 drop a station; exactly -10 is
                            ' kept.
                            If relation < -10 Then Continue For
                        End If

                        ' Filtered stations are left out of both the count and the collections.
                        stationCount += 1

                        ' Only the exact owner "player" counts as the player's. A missing owner
                        ' compares unequal, so such stations go to the NPC list.
                        If station("owner") = "player" Then
                            ' The collections are ByRef, so new ones created here reach the
                            ' caller, and lists passed in are appended to rather than replaced.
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

        ' Returns 0 when the sector has no zones, leaving both collections as they were.
        Return stationCount
    End Function

End Module
