' Builds a station's ware balance for a given period, which is one hour by default, under the
' calculator.balance node and derives cargo space per transport type from it. SetStationBalance is
' the entry point: it clears the balance and refills it in a fixed order. The order is workforce
' food consumption, then production and build modules, then shield condensate, then wares traded
' in the economy log, and finally the cargo totals. All steps share one Collection keyed by ware
' id, and an entry that already exists has its numeric fields summed. Two further routines total
' the equipment, build costs and storage units of the station's build modules.
Imports System.Globalization

Partial Module module_Station

    ''' <summary>
    ''' Rebuilds the whole balance for the given time span and also refreshes the cargo totals,
    ''' because SetStationCargo is called at the end.
    ''' </summary>
    Private Sub SetStationBalance(ByRef station As xml_node, Optional time As Single = 3600)

        If station Is Nothing Then Exit Sub

        ' Creates the calculator and balance nodes on demand, so the lookups below and in the
        ' called routines never see Nothing.
        If station("calculator") Is Nothing Then station.Nodes.Add(New xml_node("calculator"))
        If station("calculator.balance") Is Nothing Then station("calculator").Nodes.add(New xml_node("balance"))

        station("calculator.balance.time") = time

        Dim balance As Collection = station("calculator.balance").Nodes
        ' The balance is rebuilt from scratch on each call. Without the clear, a second call would
        ' add every amount again on top of the old values.
        balance.Clear()


        ' Food consumption only counts when the station has workers, summed over each workforce
        ' faction entry.
        If CLng(station("workexist")) > 0 Then
            For Each faction_info As xml_node In station("calculator.workforces").Nodes


                ' Sozialprodukt
                Dim balanceWares As Collection = GetFoodConsumption(faction_info("value"), faction_info("race"), False, , time)
                For Each data As xml_node In balanceWares
                    Dim wareid As String = data("id")

                    ' The first node for a ware is stored as it is. Later nodes for the same id
                    ' are added into it field by field, so two factions consuming 10 and 5 of one
                    ' ware give 15.
                    If Not balance.Contains(wareid) Then
                        balance.Add(data, wareid)
                    Else
                        With CType(balance.Item(wareid), xml_node)
                            !amount += data("amount")
                            !debit += data("debit")
                            !credit += data("credit")
                            !price += data("price")
                        End With
                    End If
                Next

            Next
        End If

        For Each connection As xml_node In station("connections").Nodes
            ' Disabled modules add nothing to the balance.
            If connection("enabled") = False Then Continue For

            If connection("class") = "production" Or connection("class") = "buildmodule" Then
                Dim macro As xml_node = main.GetMacro(connection("macro"))
                ' Connections whose macro is unknown are skipped before any balance is requested
                ' for them.
                If macro Is Nothing Then Continue For

                Dim balanceWares As Collection = GetProductionModuleBalance(station, connection, , time)
                If balanceWares Is Nothing OrElse balanceWares.Count = 0 Then Continue For
                For Each data As xml_node In balanceWares
                    Dim wareid As String = data("id")

                    If Not balance.Contains(wareid) Then
                        balance.Add(data, wareid)
                    Else
                        With CType(balance.Item(wareid), xml_node)
                            !amount += data("amount")
                            !debit += data("debit")
                            !credit += data("credit")
                            !price += data("price")
                        End With
                    End If
                Next
            End If
        Next
        ' These run after the module sums, so the condensate check sees the module entries.
        ' SetStationCargo comes last because it reads the finished balance.
        SetOtherBalanceFactors(station)

        StationAddToBalanceEconomylog(station)

        SetStationCargo(station, time)
    End Sub

    ''' <summary>
    ''' Adds one unit per period of condensate consumption when the station uses the shield and the
    ''' ware is known.
    ''' </summary>
    Private Sub SetOtherBalanceFactors(station As xml_node)
        If station Is Nothing Then Exit Sub

        Dim balance As Collection = station("calculator.balance").Nodes

        If UseProtectyonShield(station) Then
            Dim shield As String = "condensate"
            Dim ware As xml_node = Nothing
            If Wares.Contains(shield) Then
                ware = Wares(shield)

                ' If condensate is already in the balance, its entry is left unchanged and the
                ' shield cost is not added to it.
                If Not balance.Contains(shield) Then
                    Dim data As New xml_node("ware")
                    data("id") = shield
                    data("name") = ware("name")
                    data("amount") = -1
                    data("debit") = 0
                    data("credit") = -1
                    ' The price is the negative average price, so the entry counts as a cost.
                    data("price") = -ware("price.average")

                    balance.Add(data, shield)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds wares from the economy log's cargo entries to the balance, scaled to an hourly rate.
    ''' With checkBuildWares set, it also keeps or adds wares needed for building. SetStationBalance
    ''' calls it with the flag off.
    ''' </summary>
    Public Sub StationAddToBalanceEconomylog(station As xml_node, Optional checkBuildWares As Boolean = False)
        If station Is Nothing Then Exit Sub
        If station("calculator.balance") Is Nothing Then Exit Sub

        Dim balance As Collection = station("calculator.balance").Nodes

        Dim geteconomylog As Boolean = True
        ' Without a cargo log, only the build-ware branch below can add entries.
        If station("economylog.cargo") Is Nothing Then geteconomylog = False

        Dim buildWares As xml_node = Nothing
        ' Build wares are fetched only on request and only for stations with build modules.
        ' Otherwise buildWares stays Nothing and no entry is removed or added for build reasons.
        If checkBuildWares AndAlso StationHasBuildmodules(station) Then
            buildWares = GetBuildWares(station("owner"))
        End If


        If geteconomylog Then
            'need Logtime to calc realtimebalance for statistics
            Dim logTime As Long = station("economylog.cargo.lasttime") - station("economylog.cargo.starttime")
            ' A log span of zero or less adds nothing, which also prevents a division by zero in
            ' the scaling below.
            If logTime > 0 Then

                For Each data As xml_node In station("economylog.cargo").Nodes
                    Dim tradewareid As String = data("ware")
                    ' Converts the logged amount to a per-hour rate. For example, 5 units over a
                    ' log span of 7200 give 5 × 3600 / 7200 = 2.5.
                    Dim amount As Single = data("amount") * (3600 / logTime)
                    ' Non-integer rates are truncated and then lowered by one. So 2.5 becomes 1,
                    ' and -2.5 becomes -3.
                    If Fix(amount) <> amount Then amount = Fix(amount) - 1
                    Dim price As Long = Wares(tradewareid)("price.average") * amount

                    ' Wares not yet in the balance get a zeroed entry, so the sums below have
                    ' fields to add to.
                    If Not balance.Contains(tradewareid) Then
                        Dim w As New xml_node("ware")
                        w("id") = tradewareid
                        w("name") = Wares(tradewareid)("name")
                        w("amount") = 0
                        w("debit") = 0
                        w("credit") = 0
                        w("construction") = 0
                        balance.Add(w, tradewareid)
                    End If

                    Dim ware As xml_node = balance(tradewareid)
                    With ware
                        !construction += amount
                        ' Positive amounts count as debit and others as credit. Every amount is
                        ' also added to construction and amount.
                        If amount > 0 Then
                            !debit += amount
                        Else
                            !credit += amount
                        End If
                        !amount += amount
                        !price += price
                    End With

                    ' An entry whose debit, credit and construction are all zero is dropped when
                    ' build wares were fetched. The exception is a build ware flagged exact = 1,
                    ' which stays.
                    If ware("debit") = 0 And ware("credit") = 0 And ware("construction") = 0 Then
                        If Not buildWares Is Nothing Then
                            'remove buildware from list
                            If buildWares.Nodes.Contains(tradewareid) Then
                                If Not CType(buildWares.Nodes(tradewareid), xml_node)("exact") = 1 Then balance.Remove(tradewareid)
                            Else
                                balance.Remove(tradewareid)
                            End If
                        End If
                    End If
                Next

            End If

        Else
            ' Without a cargo log, each build ware flagged exact = 1 is given an empty entry if it
            ' is missing, so it still shows in the balance.
            If Not buildWares Is Nothing Then
                ' nothing in the log? test if wares for buildprogress need to be added to balance
                For Each buildWare As xml_node In buildWares.Nodes
                    If Not buildWare("exact") = 1 Then Continue For

                    Dim tradewareid As String = buildWare("ware")
                    If Not balance.Contains(tradewareid) Then
                        Dim w As New xml_node("ware")
                        w("id") = tradewareid
                        w("name") = Wares(tradewareid)("name")
                        w("amount") = 0
                        w("debit") = 0
                        w("credit") = 0
                        w("construction") = 0
                        balance.Add(w, tradewareid)
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sums cargo space per transport type. It expects the calculator and balance nodes to already
    ''' exist, as SetStationBalance ensures.
    ''' </summary>
    Private Sub SetStationCargo(ByRef station As xml_node, Optional time As Single = 3600)

        If station("calculator.cargos") Is Nothing Then station("calculator").Nodes.add(New xml_node("cargos"))
        station("calculator.cargos.time") = time
        ' Cleared on each call, so the totals reflect only the current balance.
        station("calculator.cargos").Nodes.Clear()

        Dim balance As Collection = station("calculator.balance").Nodes
        Dim cargos As Collection = station("calculator.cargos").Nodes

        If Not balance Is Nothing Then
            For Each element As xml_node In balance
                Dim tradeware As xml_node = Wares(element("id"))
                Dim volume As Long = tradeware("volume")
                Dim transport As String = tradeware("transport")

                Dim col As Color
                Dim cargo As xml_node
                ' One cargo node per transport type, keyed by the transport id. Its name comes
                ' from the transport defaults and its color from the transport color's name.
                If Not cargos.Contains(transport) Then
                    col = ui_draw.ui_WareTransportColor(transport)
                    cargo = New xml_node("cargo")
                    cargo("id") = transport
                    cargo("name") = WaresDefaults("transports").Nodes(transport)("name")
                    cargo("amount") = 0
                    cargo("color") = col.Name
                    cargos.Add(cargo, transport)
                Else
                    cargo = cargos(transport)
                End If

                ' Consumption and production both need space. For example, an amount of -3 of a
                ' ware with volume 10 adds 30 to its transport.
                cargo("amount") += Math.Abs(element("amount")) * volume
            Next
        End If

    End Sub

    ''' <summary>
    ''' Replaces all four ByRef outputs with fresh totals taken from the enabled connections whose
    ''' macro is a known build module.
    ''' </summary>
    Private Sub GetStation_Equipments_BuildBalance_Units(ByRef connetions As xml_node, ByRef equipments As Collection, ByRef buildbalance As Collection, ByRef buildbalanceTime As Integer, ByRef units As Integer)

        ' Sets the current culture to en-us, so any string-to-number conversions that follow on
        ' this thread use that format.
        CultureInfo.CurrentCulture = CultureInfo.GetCultureInfo("en-us")

        ' New collections are assigned, so the caller's previous collections are not modified.
        equipments = New Collection
        buildbalance = New Collection
        buildbalanceTime = 0
        units = 0

        For Each connection As xml_node In connetions.Nodes
            If connection("enabled") = False Then Continue For

            Dim macro As String = connection("macro")
            Dim moduleclass As String = connection("class")

            ' *** Buildvorgang

            If Buildmodules.Contains(macro) Then
                Dim buildmodule As xml_node = Buildmodules(macro)

                ' *** Equipments
                Dim defences As Collection = GetDefenceParts(buildmodule)
                If Not defences Is Nothing Then
                    For Each part As xml_node In defences
                        Dim searchname As String = part("id") & " " & part("volume")
                        ' Defence parts are grouped by id and volume together, so parts of
                        ' different sizes stay separate. dock_xs is grouped by id alone, so all
                        ' its volumes merge into one entry.
                        If part("id") = "dock_xs" Then searchname = "dock_xs"
                        If Not equipments.Contains(searchname) Then
                            equipments.Add(part, searchname)
                        Else
                            With CType(equipments(searchname), xml_node)
                                !amount += part("amount")
                                ' Volume is summed only when the stored value is numeric.
                                If IsNumeric(!volume) Then !volume += part("volume")
                            End With
                        End If
                    Next
                End If
                ' Only dock area and pier modules add dock parts, grouped by id with both amount
                ' and volume summed.
                If moduleclass = "dockarea" Or moduleclass = "pier" Then
                    Dim docks As Collection = GetDockParts(buildmodule)
                    If Not docks Is Nothing Then
                        For Each part As xml_node In docks
                            Dim searchname As String = part("id")
                            If Not equipments.Contains(searchname) Then
                                equipments.Add(part, searchname)
                            Else
                                With CType(equipments(searchname), xml_node)
                                    !amount += part("amount")
                                    !volume += part("volume")
                                End With
                            End If
                        Next
                    End If
                End If

                ' *** Buildbalance
                Dim tempbalance As xml_node = GetBuildBalance(buildmodule)
                ' The build times of all modules are added into one total time.
                buildbalanceTime += tempbalance("time")
                If Not tempbalance Is Nothing Then
                    For Each node As xml_node In tempbalance.Nodes
                        Dim searchname As String = node("id")

                        ' Build-cost entries are merged by ware id, summing amount and credit
                        ' only.
                        If Not buildbalance.Contains(searchname) Then
                            buildbalance.Add(node, searchname)
                        Else
                            With CType(buildbalance(searchname), xml_node)
                                !amount += node("amount")
                                !credit += node("credit")
                            End With
                        End If
                    Next
                End If

                ' *** Units
                Dim unit As Integer = buildmodule("properties.storage.unit")
                units += unit
            End If
        Next

    End Sub

    ''' <summary>
    ''' Counts storage units of finished modules, stores the total as drones_max, and mirrors it
    ''' into the dock_xs volume.
    ''' </summary>
    Public Sub SetStationUnits(ByRef station As xml_node)
        If station Is Nothing Then Exit Sub

        Dim units As Integer = 0
        For Each connection As xml_node In station("connections").nodes
            ' Disabled modules and modules still being built do not count, unlike in
            ' GetStation_Equipments_BuildBalance_Units.
            If Not connection("enabled") Or connection("state") = "building" Then Continue For
            Dim macro As String = connection("macro")
            If Buildmodules.Contains(macro) Then
                Dim unit As Integer = CType(Buildmodules(macro), xml_node)("properties.storage.unit")
                units += unit
            End If
        Next
        station("calculator.drones_max") = units

        Dim equipments As xml_node = station("calculator.equipments")
        ' The dock_xs equipment entry's volume is overwritten with the unit total, but only when
        ' that entry exists.
        If Not equipments Is Nothing AndAlso equipments.nodes.contains("dock_xs") Then equipments.Nodes("dock_xs")("volume") = units
    End Sub


End Module
