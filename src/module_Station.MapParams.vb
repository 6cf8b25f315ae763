Partial Module module_Station

    ''' <summary>
    ''' Create map parameters for the station with tag, count and subtag.
    ''' </summary>
    ''' <returns>Params array for the station with tag and subtag.</returns>
    Public Function GetStationMapParams(ByVal station As xml_node) As String()
        'string[0] = tag requirement
        'string[1] = subtag requirement

        If station Is Nothing Then Return Nothing

        'If station contains existing map.params values, use this
        If station("map.params") IsNot Nothing Then
            ' Cached result from an earlier call, so later module changes are not picked up unless
            ' map.params is cleared.
            Return station("map.params")
        End If

        'Create map parameters and assign to station
        If station("map") Is Nothing Then
            station.Nodes.Add(New xml_node("map"))
        End If

        Dim hasShipyardModules As Boolean = False
        Dim hasWharfModules As Boolean = False
        Dim hasEquipmentdockModules As Boolean = False
        Dim hasDefenceModules As Boolean = False
        Dim hasDefenceGroup As Boolean = False
        Dim defenceAmount As Integer = 0

        ' Construction sites return before the module scan and are not cached in map.params, so
        ' this check repeats on every call.
        If station("tag") = "construction" Then
            Return {"factory", "construction"}
        End If

        'Detect production of buildmodules and override station tag
        If station("connections") IsNot Nothing AndAlso station("connections").Nodes.Count > 0 Then
            For n As Integer = 1 To station("connections").Nodes.Count
                Dim connection As xml_node = station("connections").Nodes(n)
                Dim product As xml_node

                Select Case connection("class")
                    Case "production"
                        'nop, products will be detected with GetStationProducts()

                    Case "buildmodule"
                        product = GetMacro(connection("macro"))

                        If product("properties.builder.classes") IsNot Nothing Then
                            Dim builderClasses As String = product("properties.builder.classes")
                            ' Large classes are tested first, so a builder listing both large and
                            ' small classes counts only as a shipyard.
                            If builderClasses.Contains("ship_xl") Or builderClasses.Contains("ship_l") Then
                                hasShipyardModules = True
                            ElseIf builderClasses.Contains("ship_m") Or builderClasses.Contains("ship_s") Then
                                hasWharfModules = True
                            End If
                        ElseIf product("properties.equip.classes") IsNot Nothing Then
                            Dim equipClasses As String = product("properties.equip.classes")
                            If equipClasses.Contains("ship_xl") Or equipClasses.Contains("ship_l") Or equipClasses.Contains("ship_m") Or equipClasses.Contains("ship_s") Then
                                hasEquipmentdockModules = True
                            End If
                        End If

                    Case "defencemodule"
                        ' A claimed defence module marks a defence group; every other defence
                        ' module adds to defenceAmount, which separates single platforms from
                        ' larger defence stations below.
                        If connection("claim") = 1 Then
                            hasDefenceGroup = True
                        Else
                            hasDefenceModules = True
                            defenceAmount += 1
                        End If
                    Case "storage"
                        'nop
                End Select
            Next
        End If

        ' Priority is shipyard, then wharf, then equipment dock; each result is cached in
        ' map.params.
        If hasShipyardModules = True Then
            station("map.params") = {"shipyard", "shipyard"}
            Return {"shipyard", "shipyard"}
        ElseIf hasWharfModules = True Then
            station("map.params") = {"wharf", "wharf"}
            Return {"wharf", "wharf"}
        ElseIf hasEquipmentdockModules = True Then
            station("map.params") = {"equipmentdock", "equipmentdock"}
            Return {"equipmentdock", "equipmentdock"}
        Else

            Dim stationTag As String = station("tag")

            ' A tag with no matching SVG image is dropped; when SVGImages is Nothing the tag is
            ' kept unchecked.
            If stationTag IsNot Nothing And SVGImages IsNot Nothing Then
                If SVGImages.Contains(stationTag) = False Then
                    stationTag = Nothing
                End If
            End If

            'factory have no requirements
            If stationTag IsNot Nothing AndAlso stationTag <> "factory" Then
                ' Every shipyard, wharf or equipmentdock tag that reaches this point lacks
                ' matching modules, since the branches above return when one is found, so such a
                ' tag is always rewritten to factory on the station itself.
                Select Case stationTag
                    Case "shipyard"
                        'shipyard must have valid modules, otherwise reset station tag
                        If hasShipyardModules = False Then
                            station("tag") = "factory"
                            stationTag = "factory"
                        End If
                    Case "wharf"
                        'wharf must have valid modules, otherwise reset station tag
                        If hasWharfModules = False Then
                            station("tag") = "factory"
                            stationTag = "factory"
                        End If
                    Case "equipmentdock"
                        'equipment dock must have valid modules, otherwise reset station tag
                        If hasEquipmentdockModules = False Then
                            station("tag") = "factory"
                            stationTag = "factory"
                        End If
                End Select

                ' Any other non-empty tag that is not factory becomes both tag and subtag.
                If stationTag.Length And (stationTag <> "factory") Then
                    'No need to check for stationTag validity
                    'If SVG images has changed after build target selection, no images will be found

                    station("map.params") = {stationTag, stationTag}
                    Return {stationTag, stationTag}
                End If
            End If
        End If

        'Detect products and sort by module group priority
        Dim products = GetStationProducts(station)
        ' A station with products always gets the factory tag; defence group wins over scrap
        ' processing, which wins over the product group icon.
        If products IsNot Nothing Then
            If hasDefenceGroup Then
                station("map.params") = {"factory", "defence"}
                Return {"factory", "defence"}
            ElseIf HasScrapProcessing(station) Then
                station("map.params") = {"factory", "scrapworks"}
                Return {"factory", "scrapworks"}
            Else

                ' Collections are 1-based, so products(1) is the only product.
                If products.Count = 1 Then
                    'single factory
                    Dim product As xml_node = products(1)
                    Dim group As xml_node = WaresDefaults("groups").Nodes(product("group"))
                    station("map.params") = {"factory", group("icon").ToString}
                    Return {"factory", group("icon").ToString}

                Else
                    'complex factory
                    Dim dominantGroup As xml_node = Nothing
                    Dim greatestPriority As Integer = 0
                    Dim priority As Integer = 0

                    ' Only a strictly greater priority replaces the current group, so ties keep
                    ' the first group seen. For example, priorities 3, 5, 5 pick the first group
                    ' with 5. Groups without a priority are skipped.
                    For Each product As xml_node In products
                        Dim group As xml_node = WaresDefaults("groups").Nodes(product("group"))

                        'Sort groups and find group with highest priority
                        'If dominantGroup = Nothing, set dominantGroup = group and set priority = group("priority")
                        'If priority > greatestPriority, set dominantGroup = group, set priority = group("priority")

                        If group("priority") IsNot Nothing Then
                            priority = group("priority")

                            If dominantGroup Is Nothing Then
                                dominantGroup = group
                                greatestPriority = priority

                            ElseIf priority > greatestPriority Then
                                dominantGroup = group
                                greatestPriority = priority
                            End If
                        End If
                    Next

                    If dominantGroup Is Nothing Then
                        station("map.params") = {"factory", "factory"}
                        Return {"factory", "factory"}
                    End If

                    station("map.params") = {"factory", dominantGroup("icon").ToString}
                    Return {"factory", dominantGroup("icon").ToString}
                End If
            End If

        Else
            If hasDefenceGroup Then
                station("map.params") = {"defence", "defence"}
                Return {"defence", "defence"}
            ElseIf hasDefenceModules And defenceAmount > 1 And station("trade.sell") Is Nothing Then
                If station("owner") = "khaak" Then
                    station("map.params") = {"defence", "khaak"}
                    Return {"defence", "khaak"}
                Else
                    station("map.params") = {"defence", "weapon_platform"}
                    Return {"defence", "weapon_platform"}
                End If
            ElseIf hasDefenceModules And station("trade.sell") Is Nothing Then
                station("map.params") = {"defence", "weapon_platform"}
                Return {"defence", "weapon_platform"}
            Else
                ' Stations with neither products nor defence are trade stations when they list
                ' trade wares, plain factories otherwise.
                If station("trade.wares") IsNot Nothing Then
                    station("map.params") = {"factory", "tradestation"}
                    Return {"factory", "tradestation"}
                Else
                    station("map.params") = {"factory", "factory"}
                    Return {"factory", "factory"}
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the production per hour for wareId of the Buildmodule.
    ''' Returns zero if there is no production for wareID.
    ''' </summary>
    ''' <param name="station">The station.</param>
    ''' <param name="connection">The connection to buildmodule or production module.</param>
    ''' <param name="wareId">The ware with name.</param>
    ''' <returns></returns>
    Public Function GetModuleProduction(ByVal station As xml_node, ByVal connection As xml_node, ByVal wareId As String, Optional ByVal time As Long = 3600) As Long
        ' Nothing converts to 0 for a Long result, so missing inputs yield 0.
        If station Is Nothing Or connection Is Nothing Or wareId Is Nothing Then Return Nothing

        Dim macro As xml_node = connection
        Dim production As Long = 0

        ' Entries in BuildModules are preferred over GetMacro; a connection without a macro key
        ' stays as its own macro and passes the check below.
        If connection("macro") IsNot Nothing Then
            If BuildModules.Contains(connection("macro")) Then
                macro = BuildModules(connection("macro"))
            Else
                macro = GetMacro(connection("macro"))
            End If
        End If

        If macro Is Nothing Then Return 0

        ' The time span is passed through, so the default of 3600 gives amounts per hour.
        Dim balance As Collection = GetProductionModuleBalance(station, connection, ui_draw.uiSortMethods.None, time)
        If balance Is Nothing OrElse balance.Count = 0 Then Return 0

        ' A ware absent from the balance leaves production at 0.
        If balance.Contains(wareId) Then
            Return CType(balance(wareId), xml_node)("amount")
        End If

        Return production
    End Function

    ''' <summary>
    ''' Returns number of virtual modules in the station.
    ''' A special method for detecting virtual modules in the module on build start.
    ''' </summary>
    ''' <param name="station">The station to analyze.</param>
    ''' <param name="moduleMacro">Optional, the macro ID or class (ship_l, ship_xl, ship_m, ship_s) to detect.</param>
    ''' <returns>The amount of virtual modules or zero if none.</returns>
    Public Function HasVirtualModules(ByVal station As xml_node, Optional ByVal moduleMacro As String = Nothing) As Integer
        ' Nothing converts to 0 for the Integer result.
        If station Is Nothing Then Return Nothing
        Dim virtualAmount As Integer = 0

        If station("connections") IsNot Nothing Then
            For Each connection As xml_node In station("connections").Nodes
                If moduleMacro Is Nothing Then
                    If connection("virtual") = 1 Then
                        virtualAmount += 1
                    End If
                Else
                    ' moduleMacro matches either the macro ID or the class, so a class name such
                    ' as ship_l counts all virtual modules of that class.
                    If connection("virtual") = 1 AndAlso (connection("macro") = moduleMacro Or connection("class") = moduleMacro) Then
                        virtualAmount += 1
                    End If
                End If
            Next
        End If

        Return virtualAmount
    End Function

    ''' <summary>
    ''' Returns true if the station has factory WARE_Scrap module.
    ''' </summary>
    ''' <param name="station">The station.</param>
    ''' <returns></returns>
    Public Function HasScrapProcessing(ByVal station As xml_node) As Boolean
        ' Nothing converts to False for the Boolean result.
        If station Is Nothing Then Return Nothing

        If station("connections") IsNot Nothing Then
            For Each connection As xml_node In station("connections").Nodes
                ' Detected only by this exact macro ID.
                If connection("macro") = "proc_gen_scrapworks_macro" Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns true if the station has factory WARE proptector shiled module.
    ''' </summary>
    ''' <param name="station">The station.</param>
    ''' <returns></returns>
    Public Function HasProtectyonShield(ByVal station As xml_node) As Boolean
        If station Is Nothing Then Return Nothing

        If station("connections") IsNot Nothing Then
            For Each connection As xml_node In station("connections").Nodes
                If connection("macro") = "storage_pir_l_condensate_01_macro" Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    Private Function UseProtectyonShield(ByVal station As xml_node) As Boolean
        If station Is Nothing Then Return Nothing
        If HasProtectyonShield(station) = False Then Return False

        ' A node parent is walked three levels up to compare the name; a string parent falls back
        ' to the virtual connection check.
        If TypeOf station("parent") Is xml_node Then
            If CType(station("parent")("parent")("parent"), xml_node)("name") = "cluster_500_macro" Then
                Return True
            End If
        ElseIf TypeOf station("parent") Is String Then
            If station("connection") = "virtual" Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the station manager or Nothing, if there is no manager.
    ''' </summary>
    ''' <param name="station">The station.</param>
    ''' <returns></returns>
    Public Function GetStationManager(ByVal station As xml_node) As xml_node
        If station Is Nothing Then Return Nothing
        If station("control") Is Nothing Then Return Nothing

        ' Returns the first manager entry if several exist.
        For Each n As xml_node In station("control").Nodes
            If n("id") = "manager" Then
                Return n
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the Shiptrader control node if station has settings. Returns Nothing
    ''' if there is no Shiptrader control node in station or station is Nothing.
    ''' </summary>
    ''' <param name="station"></param>
    ''' <returns>The Shiptrader node or Nothing.</returns>
    Public Function GetStationShiptrader(ByVal station As xml_node) As xml_node
        If station Is Nothing Then Return Nothing
        If station("control") Is Nothing Then Return Nothing

        For Each n As xml_node In station("control").Nodes
            If n("id") = "shiptrader" Then
                Return n
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the default station units for repair, resupply
    ''' and building, calculates the amount and max.
    ''' The amount of units depends to the amount of construction module.
    ''' </summary>
    ''' <param name="station">The station.</param>
    ''' <param name="unitsAmount">The amount of units.</param>
    ''' <param name="unitsMax">The maximal amount of units.</param>
    Public Sub GetStationUnits(ByVal station As xml_node, ByRef unitsAmount As Integer, ByRef unitsMax As Integer,
                               ByRef unitsExclamation As Collection)

        'Returns the station units and their tooltip entries.
        'Returns the deployed units (unitsAmount) and the maximum from calculator.drones_max (unitsMax).

        If station Is Nothing Then Return

        ' Units are created on first use when the station has none.
        If station("units") Is Nothing Then
            SetStationUnits(station)
        End If

        If unitsExclamation Is Nothing Then
            unitsExclamation = New Collection
        End If

        unitsAmount = 0
        ' The maximum comes from the calculator, not from the unit entries.
        unitsMax = station("calculator.drones_max")

        Dim info As New ToolTipInfoString

        If station("units") IsNot Nothing Then
            For Each unit As xml_node In station("units").Nodes
                'counting unit amount
                If Ships.Contains(unit("macro")) Then

                    unitsAmount = unitsAmount + unit("amount")

                    Dim name As String = CStr(unit("macro"))
                    name = Languages.GetText(Ships(unit("macro"))("properties.identification.name"))

                    info.IsGroupCaption = False
                    info.Caption = name
                    ' Shows amount over order, for example "3/5".
                    info.Status = unit("amount") & "/" & unit("order")
                    info.SignState = uiSTYLES_STATE_ICON.NONE
                    info.StatusColor = Color.Black

                    unitsExclamation.Add(info)
                End If

            Next

        End If

        info.IsGroupCaption = True
        info.Caption = Languages.GetText("{1001, 8}")
        info.Status = unitsAmount
        info.SignState = uiSTYLES_STATE_ICON.NONE
        ' For example, with a max of 10: 0 units is red, 4 is orange, 10 or more is green; a max
        ' of 0 turns it gray below.
        Select Case unitsAmount
            Case Is = 0
                info.StatusColor = Color.Red
            Case Is < unitsMax
                info.StatusColor = Color.Orange
            Case Else
                info.StatusColor = Color.Green
        End Select
        If unitsMax = 0 Then
            info.StatusColor = Color.Gray
        End If

        ' Inserts at position 1, putting the amount caption ahead of the unit rows added in the
        ' loop.
        unitsExclamation.Add(info, , 1)

        info.IsGroupCaption = True
        info.Caption = Languages.GetText("{1001, 9062}")
        info.Status = unitsMax
        info.SignState = uiSTYLES_STATE_ICON.NONE
        Select Case unitsMax
            Case Is = 0
                info.StatusColor = Color.Gray
            Case Else
                info.StatusColor = Color.Green
        End Select

        ' Inserted after entry 1, so the order ends up max caption, amount caption, then the unit
        ' rows; this call needs the collection to be non-empty, which the insert above guarantees.
        unitsExclamation.Add(info, , , 1)
    End Sub

    ''' <summary>
    ''' Compiles the station name and returns it as a string.
    ''' </summary>
    ''' <param name="station">The station.</param>
    ''' <param name="factionShortName">Faction short name, obtained from translation file.</param>
    ''' <returns>The station name compiled from translation file entries.</returns>
    Private Function DetectStationName(ByVal station As xml_node, ByVal factionShortName As String,
                                       Optional withNameIndex As Boolean = True) As String

        Dim stationName As String = "{20102,1001}" 'Factory 'default station name entry is correct for most cases

        If station("owner") = "xenon" Then
            stationName = "{20102,1411}" '"K-" for Xenon
        End If

        'if name has been changed by the player and is not "P" for player HQ, assign the name
        'some schedule entries could lead to a station without name
        If (Not station("name") = stationName And
            Not (station("owner") = "player" And station("name") = "{20102,2011}")) AndAlso
            station("name") IsNot Nothing Then

            ' Reached only when a name is set, differs from the default entry and is not the
            ' player HQ entry on a player station.
            Dim fullName As String = factionShortName & " " & station("name")

            If withNameIndex And station("nameindex") IsNot Nothing Then
                If IsNumeric(station("nameindex")) Then
                    fullName &= " " & ui_NumberToRoman(station("nameindex"))
                End If
            End If

            Return fullName.Trim

        Else
            'detect station name
            Select Case GetStationMapParams(station)(0) 'map.params(0)
                ' Entry 0 comes from GetStationMapParams, which can cache map.params and reset the
                ' station tag as a side effect.
                Case "shipyard"
                    stationName = "{20102,1071}" '"Shipyard"
                Case "wharf"
                    stationName = "{20102,1081}" '"Wharf"
                Case "equipmentdock"
                    stationName = "{20102,1061}" '"Equipment Dock"
                Case "defence"
                    stationName = "{20102,1041}"

                Case "factory"
                    ' Keeps the factory or xenon default chosen at the top.
                    stationName = stationName
                    Dim pr = GetStationProducts(station)
                    ' Scrap processing takes precedence over product names, as in
                    ' GetStationMapParams.
                    If HasScrapProcessing(station) Then
                        stationName = "{20102,1091}" '"Scrap Processing"
                    ElseIf pr IsNot Nothing Then

                        If pr.Count = 1 Then
                            'single factory
                            stationName = CType(pr(1), xml_node)("factoryname")

                        Else
                            'complex factory
                            Dim dominantGroup As xml_node = Nothing
                            Dim greatestPriority As Integer = 0
                            Dim priority As Integer = 0

                            ' Same dominant-group rule as in GetStationMapParams, so the name
                            ' matches the map icon group.
                            For Each product As xml_node In pr
                                Dim group As xml_node = WaresDefaults("groups").Nodes(product("group"))

                                'Sort groups and find group with highest priority
                                'If dominantGroup = Nothing, set dominantGroup = group and set priority = group("priority")
                                'If priority > greatestPriority, set dominantGroup = group, set priority = group("priority")

                                If group("priority") IsNot Nothing Then
                                    priority = group("priority")

                                    If dominantGroup Is Nothing Then
                                        dominantGroup = group
                                        greatestPriority = priority

                                    ElseIf priority > greatestPriority Then
                                        dominantGroup = group
                                        greatestPriority = priority
                                    End If
                                End If
                            Next

                            If dominantGroup IsNot Nothing Then stationName = dominantGroup("factoryname")
                        End If
                    End If

                Case "headquarters_player"
                    stationName = "{20102,2011}" 'Player HQ

                Case "construction"
                    stationName = "{20102,1021}"

                Case Else
                    'map.params = nothing, invalid or unknown
                    Stop
            End Select

            ' Only the plain factory default becomes the trade station entry; the xenon default is
            ' kept.
            If stationName = "{20102,1001}" AndAlso station("trade.wares") IsNot Nothing Then
                stationName = "{20102,1051}"
            End If

            If withNameIndex And station("nameindex") IsNot Nothing Then
                If IsNumeric(station("nameindex")) Then
                    stationName &= " " & ui_NumberToRoman(station("nameindex"))
                End If
            End If

            ' Player stations in a zone are prefixed with the sector name, with imp_name
            ' preferred, instead of the faction short name.
            If station("owner") = "player" AndAlso station("parent") IsNot Nothing Then
                If TypeOf station("parent") Is xml_node AndAlso station("parent")("class") = "zone" Then
                    Dim p As xml_node = station("parent")("parent")
                    Dim sectorName As String = p("properties.identification.name")

                    If p("imp_name") IsNot Nothing Then
                        sectorName = p("imp_name")
                    End If

                    Return sectorName & " " & stationName

                Else
                    ' Player stations outside a zone get no prefix at all.
                    Return stationName

                End If
            End If

            Return factionShortName & " " & stationName
        End If
    End Function


End Module
