Partial Module module_Station
    ''' <summary>
    ''' Builds the display name under mSyncLock and returns Nothing for a null station. The faction
    ''' short name and the name index are chosen first. DetectStationName then builds the base text,
    ''' an optional "*" suffix is added, and the result goes through translation and Trim.
    ''' </summary>
    Public Function GetStationName(station As xml_node, Optional addFactionShortName As Boolean = True, Optional withNameIndex As Boolean = True, Optional withVirtualSuffix As Boolean = True) As String
        SyncLock mSyncLock
            If station Is Nothing Then Return Nothing
            ' The caller's withNameIndex survives only for player-owned stations that lack a code
            ' or a name, or whose name equals "{20102,1001}". For any other owner it is forced
            ' off, and so is a player station whose code and name are both set with a different
            ' name.
            If station!owner <> "player" Then withNameIndex = False Else If station!code IsNot Nothing AndAlso station!name IsNot Nothing AndAlso station!name <> "{20102,1001}" Then withNameIndex = False
            Dim factionShortName As String = ""
            ' factionShortName stays empty when addFactionShortName is False or the owner is not a
            ' key in module_faction.Factions.
            If addFactionShortName AndAlso module_faction.Factions.Contains(station!owner) Then factionShortName = module_faction.Factions(station!owner)!shortname

            Dim stationName As String = DetectStationName(station, factionShortName, withNameIndex)
            ' The "*" is appended only for stations whose connection is "space" and for which
            ' HasVirtualModules is true. It is added before translation, so it becomes part of the
            ' text passed to GetText.
            If withVirtualSuffix AndAlso (station!connection = "space" And HasVirtualModules(station, Nothing)) Then stationName &= "*"

            Return module_translate.Languages.GetText(stationName).Trim
        End SyncLock
    End Function
    ''' <summary>
    ''' Non-station or null input returns Produced. Otherwise the state is computed once and stored
    ''' in "analyzer.signState". This function never clears that value, so later calls return the
    ''' stored state.
    ''' </summary>
    Public Function Analyzer_Station_SignState(station As xml_node) As ui_draw.uiSTYLES_STATE_ICON
        If station Is Nothing OrElse Not station!class = "station" Then Return ui_draw.uiSTYLES_STATE_ICON.Produced
        If station("analyzer.signState") Is Nothing Then
            Dim exclamations As Collection = GetStationExclamations(station, False, True, True, False, False)
            If exclamations IsNot Nothing AndAlso exclamations.Count <> 0 Then
                ' VB Collection indexing is 1-based, so this takes the SignState of the first
                ' exclamation returned.
                station("analyzer.signState") = exclamations(1).SignState
            Else
                station("analyzer.signState") = ui_draw.uiSTYLES_STATE_ICON.NONE
            End If
        End If
        Return station("analyzer.signState")
    End Function

    ''' <summary>
    ''' Groups the station's modules by class under "analyzer.connections". Each class node holds
    ''' "connection" nodes sorted by name. The groups are rebuilt only when missing or when
    ''' withDisabledModules differs from the stored flag; otherwise the stored groups are returned
    ''' unchanged. It returns Nothing for null, non-station or connection-less input.
    ''' </summary>
    Public Function Analyzer_Station_Modules(station As xml_node, Optional withDisabledModules As Boolean = False) As Collection
        If station Is Nothing OrElse station!class <> "station" OrElse station!connections Is Nothing Then Return Nothing
        If station("analyzer.connections") Is Nothing OrElse station("analyzer.connections.withDisabledModules") <> withDisabledModules Then
            If station!analyzer Is Nothing Then station.Nodes.Add(New xml_node("analyzer"))
            If station("analyzer.connections") Is Nothing Then station!analyzer.Nodes.Add(New xml_node("connections"))
            ' Old class groups are removed so a rebuild with a different withDisabledModules value
            ' does not mix in earlier entries.
            station("analyzer.connections").Nodes.Clear()
            station("analyzer.connections.withDisabledModules") = withDisabledModules
            Dim connections As xml_node = station("analyzer.connections")
            Dim connection As xml_node = Nothing
            For Each moduleNode As xml_node In station!connections.Nodes
                If Not moduleNode!enabled And withDisabledModules = False Then Continue For
                Dim moduleClass As String = moduleNode!class
                Dim moduleID As String = moduleNode!macro
                Dim moduleName As String = moduleNode!name
                ' Modules missing a class, macro or name are left out of the result entirely.
                If moduleClass Is Nothing Or moduleID Is Nothing Or moduleName Is Nothing Then Continue For
                Dim moduleState As String = moduleNode!state
                Dim moduleHull As Single = GetModuleHullState(moduleNode)

                ' For production modules the macro's identification type decides the group.
                ' "moduletypes_production" keeps "production", and "moduletypes_processing"
                ' becomes its own group. Any other type, or a macro GetMacro cannot find, drops
                ' the module.
                If moduleNode!class = "production" Then
                    Dim macro As xml_node = GetMacro(moduleNode!macro)
                    If macro Is Nothing Then Continue For
                    Select Case macro("properties.identification.type")
                        Case "moduletypes_production" : moduleClass = moduleNode!class
                        Case "moduletypes_processing" : moduleClass = macro("properties.identification.type")
                        Case Else : Continue For
                    End Select
                End If

                ' Each class group is created on the first module of that class and keyed by the
                ' class name, so the lookup by key further down finds it. A group created here
                ' stays even if the module is later skipped by Continue For.
                If Not connections.Nodes.Contains(moduleClass) Then connections.Nodes.Add(New xml_node(moduleClass), moduleClass)
                ' A hull of zero overrides any reported state with "wrecked". For production
                ' modules the default "producing" below applies only when the state is still
                ' Nothing.
                If moduleHull = 0 Then moduleState = "wrecked"
                connection = New xml_node("connection")
                connection!id = moduleID
                connection!name = moduleName
                connection!hull = moduleHull
                If moduleState IsNot Nothing Then connection!state = moduleState
                Select Case moduleClass
                    Case "production", "moduletypes_processing"
                        If moduleState Is Nothing Then moduleState = "producing"
                        connection!state = moduleState

                        ' Products are packed as "name=amount" pairs joined by ";". For example,
                        ' wares A and B give "A=x;B=y", where each amount comes from
                        ' GetModuleProduction with 3600 as its last argument. No wares leaves an
                        ' empty string.
                        Dim moduleProducts As String = ""
                        Dim wares As Collection = GetFabricWares(moduleNode)
                        If wares IsNot Nothing Then
                            For Each ware As xml_node In wares
                                If moduleProducts.Length = 0 Then
                                    moduleProducts = ware!name & "=" & GetModuleProduction(station, moduleNode, ware!id, 3600)
                                Else
                                    moduleProducts &= ";" & ware!name & "=" & GetModuleProduction(station, moduleNode, ware!id, 3600)
                                End If
                            Next
                        End If
                        connection!products = moduleProducts

                    Case "buildmodule"
                        Dim macro As xml_node = GetMacro(moduleNode!macro)
                        If macro Is Nothing OrElse macro("properties.builder.classes") Is Nothing Then Exit Select
                        ' The builder classes are space-separated. Matches are appended in the
                        ' fixed order xs, s, m, l, xl, whatever order the macro lists them. For
                        ' example, "ship_l ship_s" yields "{1001,6}: {1001,51}, {1001,49}".
                        Dim builderClasses() As String = macro("properties.builder.classes").Split(" ")
                        Dim info As String = ""
                        If builderClasses.Contains("ship_xs") Then
                            If info.Length > 0 Then info &= ", "
                            info &= "{1001,52}"
                        End If
                        If builderClasses.Contains("ship_s") Then
                            If info.Length > 0 Then info &= ", "
                            info &= "{1001,51}"
                        End If
                        If builderClasses.Contains("ship_m") Then
                            If info.Length > 0 Then info &= ", "
                            info &= "{1001,50}"
                        End If
                        If builderClasses.Contains("ship_l") Then
                            If info.Length > 0 Then info &= ", "
                            info &= "{1001,49}"
                        End If
                        If builderClasses.Contains("ship_xl") Then
                            If info.Length > 0 Then info &= ", "
                            info &= "{1001,48}"
                        End If
                        ' Exit Select only skips setting info. The connection is still added to
                        ' the "buildmodule" group with id, name, hull and state.
                        If info.Length <= 0 Then Exit Select
                        info = "{1001,6}: " & info
                        connection!info = info

                    Case "habitation"
                        ' Habitation modules without capacity or race are dropped. The race name
                        ' is looked up by key in module_faction.Races.
                        If moduleNode!capacity Is Nothing Or moduleNode!race Is Nothing Then Continue For
                        connection!info = moduleNode!capacity
                        connection!units = module_faction.Races(moduleNode!race)!name

                    Case "storage"
                        If moduleNode!capacity Is Nothing Then Continue For
                        connection!info = moduleNode!capacity
                        connection!units = "{1001,110}"

                    Case "dock"
                        connection!info = module_modules.GetDockInfo(moduleNode!macro, Nothing, 1)

                    Case "radar"
                        ' The radar value is divided by 1000 and formatted with space-separated
                        ' digit groups and no decimals. Trim removes padding the format may leave,
                        ' so 1234567 becomes "1 235".
                        connection!info = Format(module_modules.GetStationRadarInfo(moduleNode!macro, Nothing, False) / 1000, "### ### ### ##0").Trim
                        connection!units = "{1001,108}"

                    ' Welfare modules carry only the common id, name, hull and state fields.
                    Case "welfaremodule"
                End Select

                connections.Nodes(moduleClass).Nodes.Add(connection)

            Next

            ' Sorting happens once per group after all modules are added, so insertion order does
            ' not matter.
            For Each classNode As xml_node In connections.Nodes
                SortBalance(classNode.Nodes, ui_draw.uiSortMethods.Name)
            Next

        End If
        ' The caller receives the class-group nodes, and each group's Nodes holds the connection
        ' entries.
        Return station("analyzer.connections").Nodes
    End Function

    ''' <summary>
    ''' Collects buildable ships, keyed by id, under "analyzer.buildprocessors". The stored result
    ''' is rebuilt when missing or when withDisabledModules or the presence of a player differs from
    ''' the stored flags. Non-player stations take ships from each build module's buildprocessor
    ''' node. Player stations take ships from the player's hangar, limited to the builder classes of
    ''' their build modules.
    ''' </summary>
    Public Function Analyzer_Station_Buildprocessors(station As xml_node, Optional withDisabledModules As Boolean = False, Optional player As xml_node = Nothing) As Collection
        If station Is Nothing OrElse station!class <> "station" OrElse station!connections Is Nothing Then Return Nothing
        If station("analyzer.buildprocessors") Is Nothing OrElse station("analyzer.buildprocessors.withDisabledModules") <> withDisabledModules OrElse station("analyzer.buildprocessors.withPlayer") <> (player IsNot Nothing) Then
            If station!analyzer Is Nothing Then station.Nodes.Add(New xml_node("analyzer"))
            If station("analyzer.buildprocessors") Is Nothing Then station!analyzer.Nodes.Add(New xml_node("buildprocessors"))
            station("analyzer.buildprocessors").Nodes.Clear()
            station("analyzer.buildprocessors.withDisabledModules") = withDisabledModules
            station("analyzer.buildprocessors.withPlayer") = (player IsNot Nothing)
            Dim buildProcessors As Collection = station("analyzer.buildprocessors").Nodes
            Dim buildProcessor As xml_node = Nothing
            ' This holds the distinct builder classes of all included build modules, keyed by
            ' class name so repeats are skipped.
            Dim processorClasses As New Collection
            For Each moduleNode As xml_node In station!connections.Nodes
                If Not moduleNode!enabled And withDisabledModules = False Then Continue For
                If Not moduleNode!class.ToLower = "buildmodule" Then Continue For
                ' Non-player build modules without a buildprocessor node are skipped before their
                ' classes are collected. Player modules continue because only their classes are
                ' used.
                If moduleNode!buildprocessor Is Nothing AndAlso station!owner <> "player" Then Continue For

                Dim macro As xml_node = GetMacro(moduleNode!macro)
                If macro IsNot Nothing AndAlso macro("properties.builder.classes") IsNot Nothing Then
                    Dim classes() As String = macro("properties.builder.classes").Split(" ")
                    For Each classEntry As String In classes
                        If processorClasses.Contains(classEntry) Then Continue For
                        processorClasses.Add(classEntry, classEntry)
                    Next
                End If

                If station!owner <> "player" Then
                    For Each xmlShip As xml_node In moduleNode!buildprocessor.Nodes
                        Dim id As String = xmlShip!id
                        ' When several modules offer the same ship id, the first entry is kept.
                        If buildProcessors.Contains(id) Then Continue For
                        buildProcessor = New xml_node("ship")
                        buildProcessor!id = id
                        ' The display name comes from Wares, looked up by the ship's id.
                        buildProcessor!name = Wares(xmlShip!id)!name
                        buildProcessor!class = xmlShip!class
                        buildProcessors.Add(buildProcessor, id)
                    Next
                End If
            Next

            ' Hangar ships are added only for player stations, when a player is passed and at
            ' least one builder class was found.
            If station!owner = "player" And player IsNot Nothing And processorClasses.Count <> 0 Then
                Dim hangar = Analyzer_Player_Buildprocessors(player)
                ' The hangar count is used as a Boolean, so any non-zero count passes.
                If hangar IsNot Nothing AndAlso hangar.Count Then
                    For Each classEntry As String In processorClasses
                        ' The hangar is keyed by builder class. Classes the player has no ships
                        ' for are skipped.
                        If Not hangar.Contains(classEntry) Then Continue For
                        For Each xmlShip As xml_node In hangar(classEntry).Nodes
                            Dim id As String = xmlShip!id
                            If buildProcessors.Contains(id) Then Continue For
                            buildProcessors.Add(xmlShip, id)
                        Next
                    Next

                End If
            End If

            ' The combined ship list is sorted by name, regardless of whether entries came from
            ' modules or from the hangar.
            SortBalance(station("analyzer.buildprocessors").Nodes, ui_draw.uiSortMethods.Name)
        End If
        Return station("analyzer.buildprocessors").Nodes
    End Function

End Module
