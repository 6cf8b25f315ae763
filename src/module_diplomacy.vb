''' <summary>
''' Loads the diplomacy rules into the shared Diplomacy collection and derives display and status
''' data for agents, actions, events and ships from it. Load_Diplomacy must succeed before the other
''' functions can use the rules: it parses the library, keys the top-level nodes by name, merges
''' extension diffs into the gift list and sets DiplomacyEnabled. GetDiplomacyList turns the
''' player's agents and the rule actions and events into UI groups for a filtered list.
''' GetAgentAnalyzer and GetShipDiplomacyInfo combine the rules with universe data, such as
''' experience, rank, activity history, the assigned ship and injury, into summary nodes. The
''' remaining functions map numbers or keys to localized labels, colors or ware lists.
''' </summary>
Module module_diplomacy

    ''' <summary>
    ''' Top-level children of the parsed diplomacy root, keyed by node name (for example "actions",
    ''' "events", "gifts", "experience", "rank", "ship"). It is Nothing until Load_Diplomacy
    ''' succeeds and is reset to Nothing if loading fails.
    ''' </summary>
    Public Diplomacy As Collection = Nothing
    ''' <summary>
    ''' Set to True only at the very end of a successful Load_Diplomacy. The two-argument
    ''' GetAgentExperienceInfo checks it before touching Diplomacy.
    ''' </summary>
    Public DiplomacyEnabled As Boolean = False

    ''' <summary>
    ''' Cache filled by the first GetWaresByTags call. Every later call returns this same
    ''' collection, whatever tags it passes.
    ''' </summary>
    Private mBribes As Collection = Nothing

    ''' <summary>
    ''' No return type is declared, so the result is an Object holding True on success or False
    ''' after any exception.
    ''' </summary>
    Public Function Load_Diplomacy()
        Try
            Dim info As New xml_rules("diplomacy")
            ' The path list is assigned to the rules object and passed again to
            ' Extensions_Add_Diffs, so parsing and the extension merge receive the same set of
            ' paths.
            Dim collector As IList(Of String) = {"",
                              "actions",
                              "actions.action.cost",
                              "actions.action.cost.wares",
                              "actions.action.params",
                              "actions.action.params.param",
                              "events",
                              "events.event.options",
                              "events.event.options.option",
                              "events.event.options.option.cost",
                              "events.event.options.option.cost.wares",
                              "gifts",
                              "experience",
                              "rank",
                              "influencecostcurve",
                              "ship",
                              "ship.bonuses",
                              "ship.bonuses.curves",
                              "ship.bonuses.curves.dpscurve",
                              "ship.bonuses.curves.prestigecurve",
                              "ship.bonuses.curves.speedcurve"}
            info.Collector = collector
            ' Collection indexes are 1-based, so nodes(1) is the first parsed node. Its children
            ' become the entries of Diplomacy.
            Dim nodes As Collection = parse_xml_data(data_GetData(data_Files("libraries\diplomacy")), info, Nothing)
            Diplomacy = New Collection
            For Each n As xml_node In nodes(1).Nodes
                ' Keys are node names. A second child with the same name makes Collection.Add
                ' throw, and the Catch below then disables diplomacy completely.
                Diplomacy.Add(n, n.Name)
            Next

            'GIFTS
            Dim diffs As Collection = New Collection
            Dim gifts As Collection = Diplomacy("gifts").Nodes
            ' The gift nodes are passed in, and afterwards the collection is written back to the
            ' "gifts" node. Diff nodes are collected into diffs so that faction additions can be
            ' merged by hand below.
            Extensions_Add_Diffs(gifts, "/diplomacy/gifts/gift[", "libraries\diplomacy", collector, False, False, "ware", vbNullString, 2, diffs, Nothing)
            Diplomacy("gifts").Nodes = gifts

            If diffs IsNot Nothing Then
                For Each n As xml_node In diffs
                    ' Only diffs whose selector targets a gift are merged here. The ware id is
                    ' taken by stripping the selector prefix and the closing "']", so
                    ' "/diplomacy/gifts/gift[@ware='x']" yields "x".
                    If n("sel").contains("/diplomacy/gifts/gift") Then
                        Dim ware As String = Replace(Replace(CStr(n("sel")), "/diplomacy/gifts/gift[@ware='", ""), "']", "")
                        Dim faction() As String
                        ' The diff's faction value may be a single string or an array. It is
                        ' normalized to an array so one loop handles both forms.
                        If TypeOf n("faction.faction") Is String() Then
                            faction = n("faction.faction")
                        Else
                            faction = {CStr(n("faction.faction"))}
                        End If
                        For Each n2 As xml_node In Diplomacy("gifts").Nodes
                            ' Only the first gift whose ware matches is updated, because of the
                            ' Exit For below.
                            If n2("ware") = ware Then
                                Dim origFaction() As String = n2("faction")
                                Dim faction_newVal As String = ""
                                ' The new value is one bracketed, comma-separated string: the
                                ' original factions first, then the diff factions, with no
                                ' duplicate removal. For example, original {"a","b"} plus diff
                                ' {"c"} gives "[a, b, c]".
                                For Each f As String In origFaction
                                    If faction_newVal.Length = 0 Then
                                        faction_newVal &= "[" & f
                                    Else
                                        faction_newVal &= ", " & f
                                    End If
                                Next
                                For Each f As String In faction
                                    If faction_newVal.Length = 0 Then
                                        faction_newVal &= "[" & f
                                    Else
                                        faction_newVal &= ", " & f
                                    End If
                                Next
                                faction_newVal &= "]"
                                ' The faction attribute is replaced by this string form, not by an
                                ' array.
                                n2("faction") = faction_newVal
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If

        Catch ex As Exception
            ' Any failure while loading or merging leaves Diplomacy as Nothing, clears
            ' DiplomacyEnabled and returns False.
            Diplomacy = Nothing
            DiplomacyEnabled = False
            Return False
        End Try
        DiplomacyEnabled = True
        Return True
    End Function

    ''' <summary>
    ''' Used as the "status" value of an agent analyzer. GetAgentAnalyzer sets the values in a fixed
    ''' order, so a later check overrides an earlier one: Action, then Events, then NoShip, then
    ''' Injure.
    ''' </summary>
    Public Enum AgentStatus
        None 'норм если задание отсутствует
        Action 'не активен если задание активно
        Events 'не активен если участвует в событии
        Injure 'не активен если ранен
        NoShip 'не активен если нет корабля
    End Enum

    ''' <summary>
    ''' Builds the grouped list shown for diplomacy: an "agents" group from the player's save data,
    ''' one group per action category, and an "events" group. Each group keeps its expanded state
    ''' from mGroupsState when that collection has an entry under the group id. Groups with no items
    ''' are left out, and Nothing is returned when no group remains.
    ''' </summary>
    Public Function GetDiplomacyList(complex As xml_node, Optional mask As String = Nothing, Optional mGroupsState As Collection = Nothing) As Collection
        Dim sw As Stopwatch = New Stopwatch
        sw.Start()

        Dim result As Collection = New Collection


        ' An empty mask counts as no filter. A non-empty mask is lowercased so the filters below
        ' compare it case-insensitively against lowercased text.
        If mask IsNot Nothing Then
            If mask.Length = 0 Then mask = Nothing
        End If
        If mask IsNot Nothing Then mask = mask.ToLower
        '----------------------------POSTS--------------------------------------
        Dim listagentposts As SortedList(Of String, uiGROUP) = New SortedList(Of String, uiGROUP)

        '----------------------------GROUPS----------------------------------------------------

        Dim groupPersons As uiGROUP = Nothing

        Dim aMine As xml_node = Nothing
        ' Agents come from universe.player.diplomacy in the save data, not from the rules.
        If complex IsNot Nothing AndAlso complex("universe.player.diplomacy") IsNot Nothing Then aMine = complex("universe.player.diplomacy")

        If aMine IsNot Nothing AndAlso aMine("agents") IsNot Nothing Then
            Dim groupName As String = "agents"
            Dim groupState As Boolean = True
            If mGroupsState IsNot Nothing AndAlso mGroupsState.Contains(groupName) Then groupState = mGroupsState(groupName).state
            groupPersons = New uiGROUP(groupName, groupState, aMine("agents"), Nothing)
            Dim SortedAgents As New SortedList(Of String, xml_node)
            ' Agents are not filtered by the mask and keep the save order. They are keyed by id,
            ' so two agents with the same id make Add throw.
            For Each person As Object In aMine("agents").Nodes
                groupPersons.Items.Add(person, CStr(person("id")))
            Next
            result.Add(groupPersons, groupPersons.Id)
        End If

        For Each kvp As KeyValuePair(Of String, uiGROUP) In listagentposts
            Dim group As uiGROUP = kvp.Value
            If group.Items.Count > 0 Then
                result.Add(group, group.Id)
            End If
        Next

        '----------------------------ACTIONS-------------------------------------
        If Diplomacy IsNot Nothing AndAlso Diplomacy.Contains("actions") Then
            Dim groupState As Boolean = True
            ' "negotiaton" is the group id used both here and as the key in mGroupsState and
            ' result, so any change of spelling must be applied to all three together.
            If mGroupsState IsNot Nothing AndAlso mGroupsState.Contains("negotiaton") Then groupState = mGroupsState("negotiaton").state
            Dim nhnnaction As New xml_node("negotiaton")
            nhnnaction("name") = Languages.GetText("{1001,12820}")
            Dim groupnaction As New uiGROUP("negotiaton", groupState, nhnnaction, Nothing)

            groupState = True
            If mGroupsState IsNot Nothing AndAlso mGroupsState.Contains("espionage") Then groupState = mGroupsState("espionage").state
            Dim nhesaction As New xml_node("espionage")
            nhesaction("name") = Languages.GetText("{1001,12821}")
            Dim groupesaction As New uiGROUP("espionage", groupState, nhesaction, Nothing)

            groupState = True
            If mGroupsState IsNot Nothing AndAlso mGroupsState.Contains("interference") Then groupState = mGroupsState("interference").state
            Dim nhiaaction As New xml_node("interference")
            nhiaaction("name") = Languages.GetText("{1001,12844}")
            Dim groupiaaction As New uiGROUP("interference", groupState, nhiaaction, Nothing)

            ' Actions are grouped in the order of their sort key: name_id when sorting by name, else id.
            Dim sortedActions As New SortedList(Of String, xml_node)
            For Each action As xml_node In Diplomacy("actions").Nodes
                ' Sorting by id is the default. When sorting by name, the key becomes the
                ' localized name plus "_" plus the id, so two actions with equal names still get
                ' distinct keys, e.g. "Bribe_a1". Duplicate ids still make SortedList.Add throw.
                Dim sortKey As String = CStr(action("id"))
                ' The filter test is delegated to CheckFilterMask, which receives the raw action
                ' node and its localized name.
                If CheckFilterMask(mask, action, Languages.GetText(CStr(action("name")))) Then
                    If uiSORT_METHOD = uiSortMethods.Name Then sortKey = Languages.GetText(CStr(action("name"))) & "_" & sortKey
                    sortedActions.Add(sortKey, action)
                End If
            Next
            For Each action As xml_node In sortedActions.Values
                ' Any action whose category is not one of the three names is dropped from the
                ' list.
                If action("category") = "negotiation" Then
                    groupnaction.Items.Add(action, CStr(action("id")))
                ElseIf action("category") = "espionage" Then
                    groupesaction.Items.Add(action, CStr(action("id")))
                ElseIf action("category") = "interference" Then
                    groupiaaction.Items.Add(action, CStr(action("id")))
                End If
            Next

            ' The category groups are added in this fixed order, after the agent group.
            If groupnaction.Items.Count > 0 Then result.Add(groupnaction, groupnaction.Id)
            If groupesaction.Items.Count > 0 Then result.Add(groupesaction, groupesaction.Id)
            If groupiaaction.Items.Count > 0 Then result.Add(groupiaaction, groupiaaction.Id)
        End If

        '----------------------------EVENTS-------------------------------------
        If Diplomacy IsNot Nothing AndAlso Diplomacy.Contains("events") Then
            Dim groupState As Boolean = True
            If mGroupsState IsNot Nothing AndAlso mGroupsState.Contains("events") Then groupState = mGroupsState("events").state
            Dim nheaaction As New xml_node("events")
            nheaaction("name") = Languages.GetText("{1001,12836}")
            Dim groupeaaction As New uiGROUP("events", groupState, nheaaction, Nothing)

            ' Events are not sorted; they keep their order in the rules.
            For Each [event] As xml_node In Diplomacy("events").Nodes
                Dim sortKey As String = CStr([event]("id"))
                If mask IsNot Nothing Then 'filter items
                    ' A mask of the form "id=..." filters on the event id; any other mask filters
                    ' on the localized event name. Both tests are substring matches.
                    If mask.ToLower.Contains("id=") Then
                        ' The text after the first "=" is trimmed and searched for in the
                        ' lowercased id. "id=war" matches "civil_war", and a bare "id=" matches
                        ' every event because every id contains the empty string.
                        Dim fmask As String = mask.Split("=")(1).Trim
                        If Not [event]("id").ToLower.contains(fmask) Then Continue For
                    Else
                        If Languages.GetText(CStr([event]("name"))).ToLower.Contains(mask) = False Then Continue For
                    End If
                End If
                groupeaaction.Items.Add([event], CStr([event]("id")))
            Next

            If groupeaaction.Items.Count > 0 Then result.Add(groupeaaction, groupeaaction.Id)
        End If

        ' Callers get Nothing, not an empty collection, when no group has items.
        If result.Count = 0 Then result = Nothing
        sw.Stop()

        Return result
    End Function

    ''' <summary>
    ''' Builds a "ship_diplomacy" node with the rule-defined max duration reduction and prestige,
    ''' speed and firepower children. Each child carries a bonus read from a step curve in the
    ''' rules. It returns Nothing when any input, Diplomacy, Ships or the "ship" rule is missing.
    ''' </summary>
    Public Function GetShipDiplomacyInfo(ship As xml_node, universe As xml_node, foreColor As Color) As xml_node
        If ship Is Nothing Or universe Is Nothing Then Return Nothing
        If Diplomacy Is Nothing Or Ships Is Nothing Then Return Nothing
        If Diplomacy.Contains("ship") = False Then Return Nothing

        '-------------------------DIPLOMACY----------------------------------------
        Dim shipDiplomacy As xml_node = Diplomacy("ship")("bonuses")

        Dim result As New xml_node("ship_diplomacy")

        'MaxActionDuration
        Dim maxdurationreduction As Single = 0
        ' The value is read from the "actions.maxdurationreduction" path of the bonuses node and
        ' stored on the result as a Single.
        If shipDiplomacy IsNot Nothing Then maxdurationreduction = shipDiplomacy("actions.maxdurationreduction")
        result("maxdurationreduction") = maxdurationreduction

        'Prestige
        Dim prestige As Integer = 0
        ' Prestige comes from the ship's macro definition in Ships. A macro that is not in Ships
        ' leaves prestige at 0.
        If Ships.Contains(CStr(ship("macro"))) Then
            prestige = CInt(CType(Ships(ship("macro")), xml_node)("properties.ship.prestige"))
        End If
        Dim nPrestige As xml_node = New xml_node("prestige")
        nPrestige("prestige") = prestige
        nPrestige("level") = GetPrestigeInfo(prestige)
        Dim bonus As Single = 0
        ' Step curve: every point is checked, and the last one, in document order, whose position
        ' is at or below the value supplies the bonus. With points (0,0), (25,5), (50,10), a
        ' prestige of 30 gives 5. A value below every position keeps the bonus at 0.
        If shipDiplomacy IsNot Nothing AndAlso shipDiplomacy("curves.prestigecurve") IsNot Nothing Then
            With CType(shipDiplomacy("curves.prestigecurve"), xml_node)
                For Each n As xml_node In .Nodes
                    If prestige >= n("position") Then
                        bonus = n("value")
                    End If
                Next
            End With
        End If
        nPrestige("bonus") = bonus
        result.Nodes.Add(nPrestige)

        '-------------------------SHIPINFO----------------------------------------
        Dim shipInfo As xml_node = GetShipInfo(ship, universe, foreColor, False, Nothing, True)
        ' When GetShipInfo returns Nothing, the result keeps only maxdurationreduction and
        ' prestige, with no name, speed or firepower.
        If shipInfo IsNot Nothing Then
            result("name") = shipInfo("properties.name")
            result("code") = shipInfo("properties.code")
            result("model") = shipInfo("properties.model")
            result("icon") = shipInfo("properties.icon")

            Dim nSpeed As New xml_node("speed")
            ' The speed is the ship's travel speed from GetShipInfo. It is looked up on the speed
            ' curve by the same last-point-at-or-below rule as prestige.
            Dim speed As Integer = shipInfo("properties.travel")
            nSpeed("speed") = speed
            'Bonus
            bonus = 0
            If shipDiplomacy IsNot Nothing AndAlso shipDiplomacy("curves.speedcurve") IsNot Nothing Then
                With CType(shipDiplomacy("curves.speedcurve"), xml_node)
                    For Each n As xml_node In .Nodes
                        If speed >= n("position") Then
                            bonus = n("value")
                        End If
                    Next
                End With
            End If
            nSpeed("bonus") = bonus
            result.Nodes.Add(nSpeed)

            Dim nDps As New xml_node("firepower")
            ' Firepower is the sustained weapons damage from GetShipInfo, looked up on the dps
            ' curve in the same way.
            Dim dps As Integer = shipInfo("firepower.weapons_sustained")
            nDps("dps") = dps
            'Bonus
            bonus = 0
            If shipDiplomacy IsNot Nothing AndAlso shipDiplomacy("curves.dpscurve") IsNot Nothing Then
                With CType(shipDiplomacy("curves.dpscurve"), xml_node)
                    For Each n As xml_node In .Nodes
                        If dps >= n("position") Then
                            bonus = n("value")
                        End If
                    Next
                End With
            End If
            nDps("bonus") = bonus
            result.Nodes.Add(nDps)

        End If


        Return result
    End Function

    Enum AgentExperience
        Rank
        Negotiation
        Espionage
    End Enum

    ''' <summary>
    ''' Returns {exp, rank node, rank icon}. exp is negotiation experience plus espionage
    ''' experience. Without a "rank" rule it returns {0, Nothing, Nothing}.
    ''' </summary>
    Public Function GetAgentRankParams(agent As xml_node) As Object()
        'rank, dipLevel, dipIcon
        Dim dipIcon As String = Nothing
        Dim exp As Integer = 0
        Dim xDiplomacyLevel As xml_node = Nothing
        If Diplomacy IsNot Nothing AndAlso Diplomacy.Contains("rank") Then
            Dim nego As Integer = agent("diplomacy_exp_negotiation")
            Dim esp As Integer = agent("diplomacy_exp_espionage")
            exp = nego + esp

            ' The first rank node is the default. It stays selected when exp is 0, even if that
            ' node's threshold is higher than 0.
            xDiplomacyLevel = Diplomacy("rank").Nodes(1) 'basic rank
            'local
            Dim xrankParent As xml_node = CType(Diplomacy("rank"), xml_node)
            Dim localLevel As Integer = 0
            If exp > 0 Then
                ' The loop has no early exit, so the last rank in document order whose value is at
                ' or below exp wins. With thresholds 0, 100 and 300, negotiation 80 plus espionage
                ' 50 gives exp 130 and selects the rank at 100.
                For Each rank As xml_node In xrankParent.Nodes
                    If exp >= rank("value") Then xDiplomacyLevel = rank
                    localLevel += 1
                Next
            End If
            dipIcon = xDiplomacyLevel("icon")
        End If
        Return {exp, xDiplomacyLevel, dipIcon}
    End Function

    ''' <summary>
    ''' Builds an "analyzer" node under the agent that summarizes its experience levels, rank,
    ''' current and past actions and events, assigned ship and status. The agent's "analyzer" child
    ''' is passed to RemoveSubNodes before the lookup, and the new node is appended to the agent at
    ''' the end.
    ''' </summary>
    Public Function GetAgentAnalyzer(agent As xml_node, universe As xml_node) As xml_node
        If agent Is Nothing Or universe Is Nothing Then Return Nothing
        'smart inits
        agent.RemoveSubNodes({"analyzer"})

        '---------------------agent info analyze--------------------
        Dim nAnalyzer As xml_node = agent("analyzer")
        'analyze begin
        If nAnalyzer Is Nothing Then
            nAnalyzer = New xml_node("analyzer")
            Dim rankParams() As Object = GetAgentRankParams(agent)
            Dim player_diplomacy As xml_node = universe("player.diplomacy")

            ' Status starts as None. Each later check below can overwrite it, so the last matching
            ' check decides the final value.
            nAnalyzer("status") = AgentStatus.None 'none, action, event

            ' "rank" stores the summed experience number from GetAgentRankParams, not the rank
            ' node; the node is added as rank_level further down.
            nAnalyzer("rank") = rankParams(0)
            nAnalyzer("icon") = rankParams(2)

            'negotiation
            Dim negololevel As Integer = agent("diplomacy_exp_negotiation")
            'espionage
            Dim esplevel As Integer = agent("diplomacy_exp_espionage")
            Dim localLevel As Integer = 0
            Dim expTable As xml_node = Nothing 'level->exp table
            '---------------negotiation----------------
            expTable = Diplomacy("experience").Nodes(1) 'basic level
            ' The experience table is read as ascending thresholds. The scan stops at the first
            ' threshold above the value, and localLevel is the zero-based index of the last
            ' threshold reached. With thresholds 0, 50 and 150, a negotiation value of 60 selects
            ' the second node and gives localLevel 1.
            Dim negoIndex As Integer = 0
            'get nego level
            For Each expNode As xml_node In Diplomacy("experience").Nodes
                If negololevel >= expNode("value") Then
                    expTable = expNode
                    localLevel = negoIndex
                    negoIndex += 1
                Else
                    Exit For
                End If
            Next
            ' Renaming the node and setting its value act on the Clone result, not on the node
            ' held in Diplomacy.
            Dim negolvl As xml_node = expTable.Clone(True, True)
            negolvl.Name = "negotiation_level"
            negolvl("value") = localLevel
            nAnalyzer.Nodes.Add(negolvl)

            '---------------espionage------------------
            expTable = Diplomacy("experience").Nodes(1) 'basic level
            ' Espionage experience goes through the same threshold search over the same experience
            ' table.
            Dim espIndex As Integer = 0
            'get espionage level
            For Each expNode As xml_node In Diplomacy("experience").Nodes
                If esplevel >= expNode("value") Then
                    expTable = expNode
                    localLevel = espIndex
                    espIndex += 1
                Else
                    Exit For
                End If
            Next
            Dim esplvl As xml_node = expTable.Clone(True, True)
            esplvl.Name = "espionage_level"
            esplvl("value") = localLevel
            nAnalyzer.Nodes.Add(esplvl)

            'diapasone
            If rankParams(1) IsNot Nothing Then
                Dim ranklevel As xml_node = rankParams(1).Clone
                ranklevel.Name = "rank_level"
                nAnalyzer.Nodes.Add(ranklevel)
            End If

            'actions
            'founded actions
            nAnalyzer.Nodes.Add(New xml_node("actions"))
            ' The active and archive containers always exist, even when the save has no diplomacy
            ' data, so callers can read them without null checks.
            nAnalyzer("actions").Nodes.add(New xml_node("active"))
            nAnalyzer("actions").Nodes.add(New xml_node("archive"))
            '-------------------------------------------------
            If player_diplomacy IsNot Nothing Then
                'agent actions
                '---------------------------SEARCH ACTIVE & ARCHIVE----------------------
                Dim agentActivity As New List(Of KeyValuePair(Of Double, xml_node))

                '-----------------------------------ACTIONS-------------------------
                Dim actionParent As xml_node = player_diplomacy("actions")

                ' Holds this agent's archived actions, keyed by action id, so that archived events
                ' can be linked to them through their source. Two archived entries with the same
                ' id make Add throw.
                Dim agentSlots As New Collection
                'actions
                If actionParent IsNot Nothing Then
                    Dim activeActionParent As xml_node = actionParent("active")
                    If activeActionParent IsNot Nothing Then
                        For Each sl As xml_node In activeActionParent.Nodes
                            ' Active actions are matched on agent id, and only the first match is
                            ' taken.
                            If agent("id") = sl("agent.id") Then
                                nAnalyzer("actions.active").Nodes.Add(sl)
                                nAnalyzer("status") = AgentStatus.Action
                                Exit For
                            End If
                        Next
                    End If

                    Dim archiveActionParent As xml_node = actionParent("archive")
                    If archiveActionParent IsNot Nothing Then
                        For Each sl As xml_node In archiveActionParent.Nodes
                            ' Archived actions are matched on agent name, not on id.
                            If agent("name") = sl("agent.name") Then
                                ' agentActivity pairs each entry with its endtime; entries with
                                ' equal endtimes are all kept.
                                agentActivity.Add(New KeyValuePair(Of Double, xml_node)(sl("endtime"), sl))
                                agentSlots.Add(sl, CStr(sl("id")))
                            End If
                        Next
                    End If

                End If

                '-------------------------------EVENTS--------------------------------
                'events
                Dim eventParent As xml_node = player_diplomacy("events")
                If eventParent IsNot Nothing Then
                    'active event
                    Dim activeEventParent As xml_node = eventParent("active")
                    If activeEventParent IsNot Nothing Then
                        For Each sl As xml_node In activeEventParent.Nodes
                            ' An active event found here overrides an Action status set above.
                            If agent("id") = sl("agent.id") Then
                                nAnalyzer("actions.active").Nodes.Add(sl)
                                nAnalyzer("status") = AgentStatus.Events
                                Exit For
                            End If
                        Next
                    End If

                    'finded events
                    Dim archiveEventParent As xml_node = eventParent("archive")
                    If archiveEventParent IsNot Nothing Then
                        For Each sl As xml_node In archiveEventParent.Nodes
                            Dim event_source As String = sl("source")
                            ' Archived events are not linked to the agent directly. They are
                            ' included only when their source is the id of one of this agent's
                            ' archived actions.
                            If agentSlots.Contains(event_source) Then
                                agentActivity.Add(New KeyValuePair(Of Double, xml_node)(sl("endtime"), sl))
                            End If
                        Next
                    End If
                End If

                'add events & actions to archive
                If agentActivity.Count > 0 Then
                    ' Entries are ordered by ascending endtime, so the archive lists actions and
                    ' events oldest first by endtime.
                    For Each kvp As KeyValuePair(Of Double, xml_node) In agentActivity.OrderBy(Function(k) k.Key)
                        nAnalyzer("actions.archive").Nodes.Add(kvp.Value)
                    Next
                End If

                agentSlots.Clear()
                agentSlots = Nothing
            End If

            ' An agent with no diplomacyship value, or whose ship id is not among universe
            ' analyzer.targets, gets NoShip. A ship that is found is appended to the analyzer
            ' instead.
            If agent("diplomacyship") Is Nothing Then
                nAnalyzer("status") = AgentStatus.NoShip
            Else
                Dim shipID As String = agent("diplomacyship")
                Dim targetShip As xml_node = Nothing
                If shipID IsNot Nothing AndAlso universe IsNot Nothing AndAlso universe("analyzer.targets") IsNot Nothing Then
                    If universe("analyzer.targets").Nodes.Contains(shipID) Then
                        targetShip = universe("analyzer.targets").Nodes(shipID)
                    End If
                End If

                If targetShip IsNot Nothing Then
                    nAnalyzer.Nodes.Add(targetShip)
                Else
                    nAnalyzer("status") = AgentStatus.NoShip
                End If

            End If

            ' Injury is checked last, so it overrides every other status. For example, an
            ' injury_endtime of 1200 with a universe time of 1000 gives Injure.
            If agent("injury_endtime") IsNot Nothing Then 'check injure
                Dim timenow As Single = universe("time")
                If CSng(agent("injury_endtime")) > timenow Then
                    nAnalyzer("status") = AgentStatus.Injure
                End If
            End If

            agent.Nodes.Add(nAnalyzer)
        End If

        Return nAnalyzer
    End Function

    ''' <summary>
    ''' Returns the localized name of the highest experience threshold reached, optionally followed
    ''' by the value: with thresholds 0 "A" and 50 "B", a value of 60 gives the text for "B" plus "
    ''' (60)". It returns Nothing when diplomacy is disabled.
    ''' </summary>
    Public Function GetAgentExperienceInfo(agentValue As Integer, Optional withValue As Boolean = True) As String
        If DiplomacyEnabled = False Then Return Nothing
        If Diplomacy("experience") Is Nothing Then Return Nothing
        Dim name As String = "**undefined**"
        For Each n As xml_node In Diplomacy("experience").Nodes
            ' The scan stops at the first threshold above the value. A value below every threshold
            ' keeps "**undefined**", which is still passed through GetText.
            If agentValue >= n("value") Then
                name = n("name")
            Else
                Exit For
            End If
        Next
        name = Languages.GetText(name)
        If withValue Then
            name &= " (" & agentValue & ")"
        End If
        Return name
    End Function

    ''' <summary>
    ''' The cases are tested top-down, so the first threshold at or below the value wins: 10 gives
    ''' the "&gt;= 7" text. Zero and negative values fall to Case Else.
    ''' </summary>
    Public Function GetInfluenceInfo(influenceValue As Integer) As String
        Dim result As String = Nothing
        Select Case influenceValue
            Case Is >= 33
                result = Languages.GetText("{1046,5081}")
            Case Is >= 20
                result = Languages.GetText("{1046,5071}")
            Case Is >= 12
                result = Languages.GetText("{1046,5061}")
            Case Is >= 7
                result = Languages.GetText("{1046,5051}")
            Case Is >= 4
                result = Languages.GetText("{1046,5041}")
            Case Is >= 2
                result = Languages.GetText("{1046,5031}")
            Case Is >= 1
                result = Languages.GetText("{1046,5021}")
            Case Else
                result = Languages.GetText("{1046,5011}")
        End Select
        Return result
    End Function

    ''' <summary>
    ''' The level text of a ship's prestige.
    ''' </summary>
    Public Function GetPrestigeInfo(prestige As Integer) As String
        Dim result As String = Nothing
        Select Case prestige
            Case Is >= 50
                result = Languages.GetText("{1001,12942}") '"Очень высокая"
            ' 50 and above was already handled by the first case, so this case covers 1 to 49.
            ' Zero and negative values get the lowest level.
            Case 1 To 49
                result = Languages.GetText("{1001,12941}") '"Средняя"
            Case Else
                result = Languages.GetText("{1001,12940}") '"Очень низкая"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Only exactly 100 gets the top text. Values above 100 fall into the "&gt;= 66" case, 50 gives
    ''' the "&gt;= 33" text, and 0 or below gives the Case Else text.
    ''' </summary>
    Public Function GetSuccessChanceInfo(chanceValue As Integer) As String
        Dim result As String = Nothing
        Select Case chanceValue
            Case Is = 100
                result = Languages.GetText("{1001,12869}")
            Case Is >= 66
                result = Languages.GetText("{1001,12868}")
            Case Is >= 33
                result = Languages.GetText("{1001,12867}")
            Case Is > 0
                result = Languages.GetText("{1001,12866}")
            Case Else
                result = Languages.GetText("{1001,12865}")
        End Select
        Return result
    End Function

    ''' <summary>
    ''' The key is lowercased, so "VeryHigh" and "veryhigh" match the same case. An unknown key
    ''' returns "**undefined**" untranslated. Valid keys mirror GetAgentRiskDescription, and the two
    ''' functions use paired text ids.
    ''' </summary>
    Public Function GetAgentRiskInfo(riskName As String) As String
        Dim result As String = "**undefined**"
        Select Case riskName.ToLower
            Case "veryhigh"
                result = Languages.GetText("{1046,2051}")
            Case "high"
                result = Languages.GetText("{1046,2041}")
            Case "medium"
                result = Languages.GetText("{1046,2031}")
            Case "low"
                result = Languages.GetText("{1046,2021}")
            Case "none"
                result = Languages.GetText("{1046,2011}")
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Same keys and fallback as GetAgentRiskInfo; only the text ids differ.
    ''' </summary>
    Public Function GetAgentRiskDescription(riskName As String) As String
        Dim result As String = "**undefined**"
        Select Case riskName.ToLower
            Case "veryhigh"
                result = Languages.GetText("{1046,2052}")
            Case "high"
                result = Languages.GetText("{1046,2042}")
            Case "medium"
                result = Languages.GetText("{1046,2032}")
            Case "low"
                result = Languages.GetText("{1046,2022}")
            Case "none"
                result = Languages.GetText("{1046,2012}")
        End Select
        Return result
    End Function



    ''' <summary>
    ''' A call with only one argument resolves to this overload rather than to the one with the
    ''' optional flag. It checks Diplomacy instead of DiplomacyEnabled, and it returns
    ''' "**undefined**" untranslated when the value is below every threshold.
    ''' </summary>
    Public Function GetAgentExperienceInfo(expValue As Integer) As String
        If Diplomacy Is Nothing Then Return Nothing
        Dim result As String = "**undefined**"
        For Each n As xml_node In Diplomacy("experience").Nodes
            If expValue >= n("value") Then
                result = Languages.GetText(CStr(n("name")))
            Else
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Collects wares whose tags contain any of the space-separated tags, as a collection of names
    ''' keyed by ware id. Matching is a plain substring test, so tag "ab" also matches a ware tagged
    ''' "xaby".
    ''' </summary>
    Public Function GetWaresByTags(tags As String) As Collection
        ' Splitting on single spaces yields empty entries for empty input or doubled spaces. An
        ' empty entry matches every ware that has tags, since every string contains the empty
        ' string.
        Dim tagsMask() As String = Split(tags.Trim, " ")
        ' The list is built only once, while mBribes is Nothing; later calls return the cached
        ' result even when they pass different tags.
        If mBribes Is Nothing And tagsMask.Count > 0 Then
            mBribes = New Collection
            For Each ware As xml_node In Wares
                Dim wareTags As String = ware("tags")
                If wareTags IsNot Nothing Then
                    For Each tm As String In tagsMask
                        If wareTags.Contains(tm) Then 'found
                            ' A ware that matches several tags is added only once, keyed by its
                            ' id.
                            If mBribes.Contains(CStr(ware("id"))) = False Then
                                mBribes.Add(ware("name"), CStr(ware("id")))
                            End If
                        End If
                    Next
                End If
            Next
        End If
        Return mBribes
    End Function

    ''' <summary>
    ''' Maps an action category to a fixed color and falls back to foreColor. For an "operation"
    ''' node without a category, the color comes from the rule action or event named in its "action"
    ''' value.
    ''' </summary>
    Public Function GetActionColor(action As xml_node, foreColor As Color) As Color
        Dim result As Color = foreColor
        If action IsNot Nothing Then
            If action("category") IsNot Nothing Then
                Select Case action("category")
                    Case "negotiation"
                        result = Color.Green
                    Case "espionage"
                        result = Color.Blue
                    Case "interference"
                        result = Color.OrangeRed
                End Select
            ElseIf action.Name = "operation" Then 'active operation: look up the underlying action or event
                Dim operation As String = action("action")
                Dim factionAction As xml_node = Nothing
                If operation IsNot Nothing Then
                    '----- actions
                    If Diplomacy("actions").Nodes.Contains(operation) Then
                        factionAction = Diplomacy("actions").Nodes(operation)
                    End If
                    '----- events
                    If Diplomacy("events").Nodes.Contains(operation) Then
                        factionAction = Diplomacy("events").Nodes(operation)
                    End If
                    ' When the name matches neither list, factionAction is still Nothing, and the
                    ' recursive call returns foreColor unchanged.
                    result = GetActionColor(factionAction, foreColor)
                End If
            End If
        End If
        Return result
    End Function

End Module
