' Manages station components in an XML node tree: per-station exclamation flags, cloning new
' stations, name indexes, adding module connections, and deriving workforce, food consumption and
' balance collections. Exclamation flags are a string of 0/1 digits. The string comes from the
' station's "exclamations" attribute when that is valid, otherwise from a per-owner default read
' from saved settings. GetExclamationTrigger and SetExclamationTrigger resolve that string the
' same way and write changes through ChangeExclamationTrigger. StationAddConnection builds module
' components from macros and relies on StationUpdate to refresh the "calculator" subtree, which
' the workforce and balance readers then consult.
Imports System.Text.RegularExpressions
Partial Module module_Station

    ''' <summary>
    ''' Serialises StationClone so only one clone and key assignment runs at a time.
    ''' </summary>
    Private mSyncLock As New Object
    ''' <summary>
    ''' One 0/1 digit per entry of stationExclamationsText, with 1 meaning on. Stations owned by
    ''' "player" use this default and all others use the NPC one below. The default "11111" has five
    ''' digits, fewer than the seven texts, so missing positions are padded with 1 when a flag is
    ''' set.
    ''' </summary>
    Public stationExclamationsPlayer As String = GetSetting(Application.ProductName, "Settings", "exclamPlayer", "11111")
    Public stationExclamationsNPC As String = GetSetting(Application.ProductName, "Settings", "exclamNPC", "11111")
    ''' <summary>
    ''' Its length of seven fixes both the digit run required by the validation pattern and the
    ''' padding width in SetExclamationTrigger.
    ''' </summary>
    Public stationExclamationsText() As String = New String() {"{30188,22}", "{20208,30501}", "{1001,9415}", "{1001,1600}: {1001,1606}", "{1001,1600}: {1001,4231}", "{1001,1503}", "{1001,9413}"}

    Private mIsDefaulGalaxy As Boolean = True

    ''' <summary>
    ''' Returns the flag at position exclamation, and the "0" or "1" character converts to False or
    ''' True on return. Indexes 0 to 8 are accepted even though only seven texts exist.
    ''' </summary>
    Public Function GetExclamationTrigger(station As xml_node, exclamation As exclamationParameter) As Boolean
        If station Is Nothing Then Return False
        If station("owner") Is Nothing Then Return False
        If exclamation < 0 Or exclamation > 8 Then Return False
        Dim trigger As String = stationExclamationsNPC
        If station("owner") = "player" Then trigger = stationExclamationsPlayer
        ' The stored attribute overrides the owner default only if it contains a run of seven 0/1
        ' characters. The pattern is not anchored, so longer strings, such as a nine-digit value
        ' written for index 8, still pass.
        If station.Attributes.Contains("exclamations") Then
            Dim value As String = station.Attributes("exclamations").GetStrValue
            Dim pattern As String = "[0-1]{" & stationExclamationsText.Length & "}"
            If Text.RegularExpressions.Regex.IsMatch(value, pattern) Then trigger = value
        End If
        ' A flag beyond the end of the string is created and turned on, so it reads as True. For
        ' example, default "11111" with exclamation 6 stores "1111111" and returns True. This read
        ' therefore writes to the station.
        If exclamation + 1 > trigger.Length Then
            SetExclamationTrigger(station, exclamation, True)
            trigger = station("exclamations")
        End If
        Return trigger(exclamation).ToString
    End Function

    ''' <summary>
    ''' Resolves the current flag string exactly as GetExclamationTrigger does, then stores the
    ''' whole updated string on the station.
    ''' </summary>
    Public Sub SetExclamationTrigger(station As xml_node, exclamation As exclamationParameter, value As Boolean)
        If station Is Nothing Then Exit Sub
        If station("owner") Is Nothing Then Exit Sub
        If exclamation < 0 Or exclamation > 8 Then Exit Sub
        Dim trigger As String = stationExclamationsNPC
        If station("owner") = "player" Then trigger = stationExclamationsPlayer
        If station.Attributes.Contains("exclamations") Then
            Dim check As String = station.Attributes("exclamations").GetStrValue
            Dim pattern As String = "[0-1]{" & stationExclamationsText.Length & "}"
            If Text.RegularExpressions.Regex.IsMatch(check, pattern) Then trigger = check
        End If

        ' Padded with "1" (on) to one digit per flag, as GetExclamationTrigger expects.
        station("exclamations") = ChangeExclamationTrigger(trigger.PadRight(stationExclamationsText.Length, "1"c), exclamation, value)
        ' Both map entries are removed after every change, so no value computed from the old flags
        ' survives it.
        If station("map.localExclamationType") IsNot Nothing Then station("map.localExclamationType") = Nothing
        If station("map.localExclamation") IsNot Nothing Then station("map.localExclamation") = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the string character by character, replacing only position exclamation. A string
    ''' shorter than exclamation + 1 is first extended with "1" digits; for example, "11111" with
    ''' index 7 becomes "11111111" before the replacement.
    ''' </summary>
    Public Function ChangeExclamationTrigger(exclamations As String, exclamation As exclamationParameter, value As Boolean) As String
        Dim result As String = ""
        If exclamation + 1 > exclamations.Length Then exclamations &= StrDup(exclamation + 1 - exclamations.Length, "1")
        For n As Integer = 0 To exclamations.Length - 1
            If n = exclamation Then
                ' CInt(True) is -1 in VB, so the negation writes True as 1, while False gives 0.
                result &= -CDbl(CInt(value).ToString)
            Else
                result &= exclamations(n).ToString
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Passes the default "station" component from ComplexDefaults through StationClone, which
    ''' gives the result a fresh key.
    ''' </summary>
    Public Function GetNewStation() As xml_node
        Return StationClone(DirectCast(ComplexDefaults("station")("component"), xml_node))
    End Function

    Public Function StationClone(station As xml_node) As xml_node
        SyncLock mSyncLock
            If station Is Nothing Then
                Return Nothing
            Else
                Dim result As xml_node = station.Clone(True, True)
                result("name") = result("name")
                ' A new key keeps the clone from colliding with its source when both are stored in
                ' keyed collections.
                result("key") = GetNewKey()
                Return result
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the smallest positive index not used by another station in the complex whose
    ''' translated name matches this one. For example, same-named stations with nameindex 1 and 3
    ''' give 2. The station itself is skipped by key, so its own index does not block reuse.
    ''' </summary>
    Public Function StationGetNameIndex(complex As xml_node, station As xml_node) As Int64
        Dim i As Int64 = 0
        Dim unique As Boolean = False
        While Not unique
            unique = True
            i += 1
            For Each node As xml_node In complex("connections.stations").Nodes
                If node("key") = station("key") Then Continue For
                If module_translate.Languages.GetText(node("name")) = module_translate.Languages.GetText(station("name")) Then
                    If node("nameindex") = i Then unique = False : Exit For
                End If
            Next
        End While
        Return i
    End Function

    ''' <summary>
    ''' Adds amount module components built from the macro named by moduleMacro and returns the last
    ''' one created. It returns Nothing for an unknown macro or for classes that cannot be added
    ''' this way. Virtual marks each module with virtual = 1, and updateBuildmodules controls
    ''' whether build modules get their products set.
    ''' </summary>
    Public Function StationAddConnection(ByRef station As xml_node, moduleMacro As String, Optional workforce As Int32 = -1, Optional update As Boolean = True, Optional Virtual As Boolean = True, Optional updateBuildmodules As Boolean = True, Optional amount As Integer = 1) As xml_node
        If station Is Nothing Or moduleMacro Is Nothing Then Return Nothing
        Dim module_macro As xml_node = GetMacro(moduleMacro)
        If module_macro Is Nothing Then Return Nothing
        Dim connection As xml_node = Nothing
        ' Need and capacity are captured before any module is added and then increased per module.
        ' These running totals are used when no StationUpdate runs.
        Dim workneed As Integer = CInt(station("calculator.workforces.need"))
        Dim workmax As Integer = CInt(station("calculator.workforces.max"))
        For i As Integer = 1 To amount
            connection = New xml_node("component")
            connection("class") = module_macro("class")
            connection("macro") = module_macro("name")
            connection("name") = module_macro("properties.identification.name")
            connection("key") = GetNewKey()
            connection("enabled") = True
            connection("parent") = station("key")
            If Virtual Then connection("virtual") = 1
            Select Case module_macro("class")
                Case "production"
                    connection("state") = "producing"
                    connection("workforce_max") = module_macro("properties.workforce.max")
                    workneed += connection("workforce_max")
                Case "buildmodule"
                    connection("workforce_max") = module_macro("properties.workforce.max")
                    workneed += connection("workforce_max")
                    If updateBuildmodules Then SetBuildmoduleProducts(station, connection, module_macro)
                Case "habitation"
                    connection("race") = module_macro("properties.workforce.race")
                    connection("capacity") = module_macro("properties.workforce.capacity")
                    workmax += connection("capacity")
                Case "storage"
                    connection("capacity") = module_macro("properties.cargo.max")
                    connection("cargo") = module_macro("properties.cargo.tags")
                Case "dockarea", "pier"
                    connection("class") = "dock"
                Case "defencemodule"
                    If module_macro("properties.ownership.claim") = 1 Then connection("claim") = 1
                Case "controlroom", "navcontext", "ventureplatform"
                    ' These classes return before anything is added, even on the first pass, so
                    ' the station is left unchanged.
                    Return Nothing
                Case "welfaremodule", "radar"
                ' welfaremodule and radar are added with only the common attributes.
                Case Else
                    Return Nothing
            End Select
            ' The connections container is created on first use.
            If station("connections") Is Nothing Then station.Nodes.Add(New xml_node("connections"))
            station("connections").Nodes.Add(connection, connection("key"))
        Next
        ' Recalculates the station so the calculator values read below include the new modules.
        If update Then StationUpdate(station, True, True, True)
        If module_macro("class") = "habitation" Or module_macro("class") = "production" Or module_macro("class") = "buildmodule" Then
            ' With no production, the existing workforce is set to at most 10, capped by capacity.
            ' Otherwise it is the smaller of need and capacity; for example, need 300 and max 250
            ' give 250.
            If station("calculator.production") = 0 Then
                If station("calculator.workforces.max") > 10 Then
                    station("workexist") = 10
                Else
                    station("workexist") = station("calculator.workforces.max")
                End If
            ElseIf station("calculator.workforces.need") < station("calculator.workforces.max") Then
                station("workexist") = station("calculator.workforces.need")
            Else
                station("workexist") = station("calculator.workforces.max")
            End If
            ' Without an update the calculator values are stale, so the locally summed need and
            ' capacity are used instead. If need exceeds capacity and capacity is 0, the earlier
            ' value stays.
            If Not update And workforce = -1 Then
                If workneed <= workmax Then
                    station("workexist") = workneed
                ElseIf workmax > 0 Then
                    station("workexist") = workmax
                End If
            End If

        End If
        ' An explicit workforce overrides every derived value, and the second update then applies
        ' the chosen workexist.
        If workforce <> -1 Then station("workexist") = workforce
        If update Then StationUpdate(station, True, True, True)
        Return connection
    End Function

    ''' <summary>
    ''' Spreads the total workexist over the nodes under calculator.workforces until the sum of
    ''' their values equals the target. Each pass moves every eligible node's value by one in turn,
    ''' bounded by that node's amount. For example, caps 4 and 6 starting at 0 with a target of 3
    ''' end at 2 and 1.
    ''' </summary>
    Public Sub SetStationWorkforces(station As xml_node, workexist As Object)
        If station Is Nothing Then Exit Sub
        Dim mIvalue As Integer = workexist
        If station("calculator.workforces") Is Nothing Then Exit Sub
        Dim amount As Integer = 0
        For Each node As xml_node In station("calculator.workforces").Nodes
            amount += node("value")
        Next

        Dim offset As Integer = 1 'Positiv
        ' The direction is chosen once, and the total then moves only toward the target.
        If amount > workexist Then offset = -1 'Negativ

        While amount <> mIvalue
            For Each node As xml_node In station("calculator.workforces").Nodes
                ' Stops reducing once the running total has reached zero.
                If amount = 0 And offset = -1 Then Exit Sub

                '++Positiv ++Negativ (necessary)  ++Negativ (Morepeople)
                If (offset = -1 And node("amount") <> 0) _
                    OrElse (offset = 1 And node("value") <> node("amount")) _
                        Then

                    Dim mLnewvalue As Integer = node("value") + offset
                    ' A value already at 0 is held there without changing the running total.
                    If mLnewvalue < 0 Then
                        node("value") = 0
                    ElseIf mLnewvalue > node("amount") Then
                        '++Positiv ++Negativ: (Morepeople) 6 in a node of 4: amount drops by 2 (6 = mLnewvalue - offset)
                        node("value") = node("amount")
                        amount = (amount - (mLnewvalue - offset - node("amount")))
                    Else
                        If mLnewvalue >= 0 And Not mLnewvalue > node("amount") Then
                            node("value") += offset
                            amount += offset
                        End If
                        ' A value that reaches zero is cleared to Nothing rather than stored as 0.
                        If mLnewvalue <= 0 Then
                            node("value") = Nothing
                        End If
                        If amount = mIvalue Then Exit Sub
                    End If
                End If
            Next
        End While
    End Sub

    ''' <summary>
    ''' Recomputes the balance through SetStationBalance only when the cached one was built for a
    ''' different time span, then returns its nodes sorted. With keysArgumen, the nodes are gathered
    ''' into a new collection keyed by that attribute, and nodes lacking it are added without a key.
    ''' Those key values must be distinct, because Collection.Add rejects a repeated key.
    ''' </summary>
    Public Function GetStationBalance(ByRef station As xml_node, sort As ui_draw.uiSortMethods, time As Single, Optional keysArgumen As String = Nothing) As Collection
        If station Is Nothing Then Return Nothing
        If Not station("calculator.balance.time") = time Then SetStationBalance(station, time)
        Dim result As Collection = Nothing
        If keysArgumen Is Nothing Then
            result = station("calculator.balance").Nodes
        Else
            result = New Collection
            For Each node As xml_node In station("calculator.balance").Nodes
                If node.Attributes.Contains(keysArgumen) Then
                    result.Add(node, node(keysArgumen))
                Else
                    result.Add(node)
                End If
            Next
        End If
        SortBalance(result, sort)
        Return result
    End Function

    ''' <summary>
    ''' Lists the wares that workAmount workers of race workRace consume over time seconds, as
    ''' negative amounts and prices keyed by ware id. The idle work unit is used when idle is set or
    ''' there are no workers; otherwise the busy one is used.
    ''' </summary>
    Public Function GetFoodConsumption(workAmount As Integer, workRace As String, idle As Boolean, Optional sort As ui_draw.uiSortMethods = ui_draw.uiSortMethods.None, Optional time As Single = 3600) As Collection
        Dim result As Collection = New Collection
        Dim factor As Single = 1
        Dim primary As xml_node
        If idle Or workAmount = 0 Then
            primary = GetWareByMethod("workunit_idle", workRace)
        Else
            primary = GetWareByMethod("workunit_busy", workRace)
        End If

        ' factor scales one production cycle to the requested time, and a time of 0 or less keeps
        ' a single cycle.
        If time > 0 Then factor = time / primary("production.time")
        ' Dividing an input amount by w equals input × workAmount × factor ÷ production amount.
        ' For example, production amount 500 and time 600 with 100 workers over 3600 seconds give
        ' factor 6 and turn an input of 10 into 12.
        Dim w As Single = primary("production.amount") / workAmount / factor

        Dim ware As xml_node = Nothing
        Dim balance As xml_node = Nothing
        For Each node As xml_node In primary("production.primary").Nodes
            Dim key As String = node("ware")
            ware = Wares(key)
            ' A ware listed more than once accumulates into the same balance entry.
            If Not result.Contains(key) Then
                balance = New xml_node("ware")
                balance("id") = key
                balance("name") = ware("name")
                balance("amount") = CDbl(0)
                balance("price") = CDbl(0)
                result.Add(balance, key)
            End If
            balance = result(key)
            ' Rounding to five places first removes float noise, and the value is then rounded up.
            ' CInt rounds to nearest, so 12.3 becomes 12 and is raised to 13, while 12.7 already
            ' gives 13.
            Dim amount As Single = Math.Round(node("amount") / w, 5)
            Dim l As Integer = amount
            If l < amount Then l += 1
            ' Consumption is recorded as negative in amount, credit and price, with price based on
            ' the ware's average price.
            amount = 0 - l
            balance("amount") += amount
            balance("debit") = 0
            balance("credit") += amount
            balance("price") += ware("price.average") * amount
        Next

        If Not sort = ui_draw.uiSortMethods.None Then SortBalance(result, sort)
        Return result
    End Function

    Public Function GetStationEquipments(station As xml_node, sort As ui_draw.uiSortMethods) As Collection
        If station Is Nothing Then Return Nothing
        ' Sorts the nodes of a clone of calculator.equipments, so the station's own node keeps its
        ' order.
        Dim result As Collection = station("calculator.equipments").Clone.Nodes
        If result Is Nothing Then Return Nothing
        SortBalance(result, sort)
        Return result
    End Function

    Public Function StationHasBuildmodules(station As xml_node) As Boolean
        ' Returning Nothing from a Boolean function yields False, so a missing station reads as
        ' having no build modules; the checks below behave the same way.
        If station Is Nothing Then Return Nothing
        Dim result As Boolean = False
        If Not station("connections") Is Nothing Then
            For Each module_station As xml_node In station("connections").Nodes
                If module_station("class") = "buildmodule" Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns one build module per macro, keeping the first found in connection order and keyed by
    ''' macro name.
    ''' </summary>
    Public Function StationGetBuildmodules(station As xml_node) As Collection
        If station Is Nothing Then Return Nothing
        Dim result As New Collection
        If Not station("connections") Is Nothing Then
            For Each module_station As xml_node In station("connections").Nodes
                Dim key As String = module_station("macro")
                If module_station("class") = "buildmodule" AndAlso Not result.Contains(key) Then
                    result.Add(module_station, key)
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Build modules count as production unless WithBuildmodules is False.
    ''' </summary>
    Public Function StationHasProductions(station As xml_node, Optional WithBuildmodules As Boolean = True) As Boolean
        If station Is Nothing Then Return Nothing
        If Not station("connections") Is Nothing Then
            For Each module_station As xml_node In station("connections").Nodes
                Dim moduleClass As String = module_station("class")
                If moduleClass = "production" Then Return True
                If moduleClass = "buildmodule" And WithBuildmodules Then Return True
            Next
        End If
        Return False
    End Function

    Public Function StationHasHabitations(station As xml_node) As Boolean
        If station Is Nothing Then Return Nothing
        If Not station("connections") Is Nothing Then
            For Each module_station As xml_node In station("connections").Nodes
                If module_station("class") = "habitation" Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Disabled modules are skipped unless withDisabledModules is set.
    ''' </summary>
    Public Function StationHasStorages(station As xml_node, Optional withDisabledModules As Boolean = False) As Boolean
        If station Is Nothing Then Return Nothing
        If Not station("connections") Is Nothing Then
            For Each module_station As xml_node In station("connections").Nodes
                If Not module_station("enabled") And Not withDisabledModules Then Continue For
                If module_station("class") = "storage" Then Return True
            Next
        End If
        Return False
    End Function

End Module
