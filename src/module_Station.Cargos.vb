' Builds a summary node of a station's storage: totals for capacity, filling, limit volume and
' reserved space, with one child node per cargo type that holds one child node per ware. A single
' pass over the station's connections gathers three things. Production and build modules give
' per-ware production and consumption figures. Storage modules give capacity and stored amounts.
' Habitation modules give workforce races. Later passes place the produced wares, trade wares,
' reservations and workforce supplies into matching cargo types, then turn each ware's rate into a
' stock limit using one of several strategies, chosen by what the station has.
Imports System.Windows.Forms
Imports System.Math

Partial Module module_Station
    ''' <summary>
    ''' Returns Nothing when the station or its connections node is missing. Disabled modules are
    ''' ignored unless withDisabledModules is True.
    ''' </summary>
    Public Function GetStationCargos(ByVal station As xml_node, Optional withDisabledModules As Boolean = False) As xml_node
        If station Is Nothing Then Return Nothing
        If station("connections") Is Nothing Then Return Nothing
        Dim debugger As Boolean = True
        Dim swTick As New Stopwatch
        swTick.Start()

        ' The four totals start as Double zero so that every later += on them adds Double values.
        Dim builder As New xml_node("cargos")

        builder("capacity") = CDbl(0)
        builder("filling") = CDbl(0)
        builder("limit_volume") = CDbl(0)
        builder("reserved") = CDbl(0)


        ' Keyed by ware id, this holds production and consumption gathered across all modules
        ' before the wares are given to any cargo type.
        Dim cargoWares As New Collection
        Dim buyCount As Integer = 0
        Dim workmax As Long = 0
        Dim haveHabitation As Boolean = False
        Dim Race As String = "default"
        Dim races As New Collection
        ' Factor applied to each workforce supply amount in the workforce pass below.
        Dim racePerWorksmodul As Single = 4
        Dim cargoLimited As Boolean = False

        ' True only when the station has reservations, has build modules and its owner is not
        ' "player". It enables the reservation pass and the reservation-based limit strategy.
        If station("reservations") IsNot Nothing AndAlso StationHasBuildmodules(station) And Not station("owner") = "player" Then cargoLimited = True


        For Each buildModule As xml_node In station("connections").Nodes
            If Not buildModule("enabled") And withDisabledModules = False Then Continue For
            Dim buildClass As Object = buildModule("class")
            If buildClass = "production" OrElse buildClass = "buildmodule" Then
                Dim macro As xml_node = GetMacro(buildModule("macro"))
                ' Maximum workforce sums each module macro's workforce max. The one landmark macro
                ' named here adds a fixed 200.
                If macro("properties.workforce.max") IsNot Nothing Then workmax += macro("properties.workforce.max")
                If buildModule("macro") = "landmarks_player_hq_01_research_macro" Then workmax += 200
                ' Each balance entry has an id and a debit or credit figure. A debit is counted as
                ' production; a credit, negated, is counted as consumption.
                Dim balance As Collection = GetProductionModuleBalance(station, macro, uiSortMethods.None, 3600)
                If balance IsNot Nothing Then
                    For Each production As xml_node In balance
                        Dim ware As xml_node = Nothing
                        Dim productionWareId As String = production("id")
                        Select Case productionWareId
                            ' Entries for rawscrap are dropped and never reach cargoWares.
                            Case "rawscrap"
                            Case Else
                                If Not cargoWares.Contains(productionWareId) Then
                                    ware = NewCargoWare(productionWareId)
                                    cargoWares.Add(ware, productionWareId)
                                Else
                                    ware = cargoWares(productionWareId)
                                End If
                                ' Credit is looked at only when debit is zero, so one entry feeds
                                ' production or consumption, never both.
                                If Not production("debit") = 0 Then
                                    Dim production_ As Double = production("debit")
                                    ware("production") += production_
                                ElseIf Not production("credit") = 0 Then
                                    Dim consumption_ As Double = -production("credit")
                                    ware("consumption") += consumption_
                                    ' "min" keeps the smallest consumption seen for the ware; a
                                    ' value of -1 counts as unset and is replaced by the first
                                    ' consumption.
                                    If consumption_ < ware("min") Or ware("min") = -1 Then ware("min") = consumption_
                                End If
                        End Select

                    Next
                End If

            ElseIf buildClass = "storage" Then
                Dim ware As xml_node
                ' This condensate storage macro registers condensate as a consumed ware with
                ' consumption 1, and min 1 when UseProtectyonShield holds. It does so only if no
                ' production module already added condensate.
                If buildModule("macro") = "storage_pir_l_condensate_01_macro" Then
                    ware = Nothing
                    Dim consumedWareId As String = "condensate"
                    If Not cargoWares.Contains(consumedWareId) Then
                        ware = NewCargoWare(consumedWareId)
                        ware("consumption") = 1
                        If UseProtectyonShield(station) Then
                            ware("min") = 1
                        End If
                        cargoWares.Add(ware, consumedWareId)
                    End If
                End If

                Dim cargo As String = buildModule("cargo")
                Dim capacity As Double = buildModule("capacity")
                ' A storage module with no cargo type or zero capacity adds nothing further; its
                ' listed wares are skipped too, though any condensate registration above stays.
                If cargo Is Nothing Or capacity = 0 Then Continue For
                Dim cargoNode As xml_node = Nothing
                ' Storage modules sharing a cargo type share one node, so their capacities add up;
                ' two 5000 modules give 10000.
                If Not builder.Nodes.Contains(cargo) Then
                    cargoNode = NewCargosCargo(cargo)
                    builder.Nodes.Add(cargoNode, cargo)
                Else
                    cargoNode = builder.Nodes(cargo)
                End If
                cargoNode("capacity") += capacity
                builder("capacity") += capacity
                If buildModule("wares") IsNot Nothing Then
                    For Each buildModuleWare As xml_node In buildModule("wares").nodes
                        Dim wareNode As xml_node = Nothing
                        Dim wareId As String = buildModuleWare("id")
                        If Not cargoNode.Nodes.Contains(wareId) Then
                            wareNode = NewCargoWare(wareId)
                            cargoNode.Nodes.Add(wareNode, wareId)
                        Else
                            wareNode = cargoNode.Nodes(wareId)
                        End If
                        Dim exist As Double = 0
                        ' Amounts that are not numeric count as 0. Filling grows by amount times
                        ' the ware's volume, so 100 units of volume 10 add 1000 to both the cargo
                        ' node and the total.
                        If IsNumeric(buildModuleWare("amount")) Then exist = CDbl(buildModuleWare("amount"))
                        wareNode("exist") += exist
                        cargoNode("filling") += exist * wareNode("volume")
                        builder("filling") += exist * wareNode("volume")
                    Next
                End If
            ElseIf buildClass = "habitation" Then
                haveHabitation = True
                ' Each habitation race is recorded once, no matter how many modules of that race
                ' exist.
                Race = GetMacro(buildModule("macro"))("properties.workforce.race")
                If Not Race Is Nothing Then
                    If Not races.Contains(Race) Then
                        races.Add(Race, Race)
                    End If
                End If
            End If
        Next
        ' Each ware collected from production joins every cargo type whose id contains its
        ' transport. A ware already there from stored goods keeps its exist amount but takes the
        ' production and consumption figures.
        For Each wareNode As xml_node In cargoWares
            For Each cargoNode As xml_node In builder.Nodes
                If cargoNode("id").Contains(wareNode("transport")) Then
                    If cargoNode.Nodes.Contains(wareNode("id")) Then
                        Dim cargoWare As xml_node = cargoNode.Nodes(wareNode("id"))
                        cargoWare("production") = wareNode("production")
                        cargoWare("consumption") = wareNode("consumption")
                    Else
                        cargoNode.Nodes.Add(wareNode, wareNode("id"))
                    End If
                End If
            Next
        Next
        If station("trade.wares") IsNot Nothing Then
            ' Trade wares are added only when StationHasProductions reports none. Each ware goes
            ' into the first cargo type whose id contains its transport and which lacks it yet.
            If Not StationHasProductions(station, True) Then
                For Each tradeWareId As String In CType(station("trade.wares").split(" "), String())
                    Dim wareNode As xml_node = NewCargoWare(tradeWareId)
                    For Each cargoNode As xml_node In builder.Nodes
                        If cargoNode("id") IsNot Nothing Then
                            If Not cargoNode("id").contains(wareNode("transport")) Then Continue For
                        Else
                            Continue For
                        End If
                        If Not cargoNode.Nodes.Contains(tradeWareId) Then
                            cargoNode.Nodes.Add(wareNode, tradeWareId)
                            Exit For
                        End If
                    Next
                Next
            End If
        End If

        ' Each reservation makes a ware node with the reserved amount. It is added to the first
        ' matching cargo type that lacks that ware. Where a matching type already has the ware,
        ' the amount is written onto the existing node and the search goes on.
        If cargoLimited Then
            For Each reservation As xml_node In station("reservations").Nodes
                Dim wareId As String = reservation("ware")
                Dim wareNode As xml_node = NewCargoWare(wareId)
                wareNode("reservation") = reservation("amount")

                For Each cargoNode As xml_node In builder.Nodes
                    If cargoNode("id") IsNot Nothing Then
                        If Not cargoNode("id").contains(wareNode("transport")) Then Continue For
                    Else
                        Continue For
                    End If
                    If Not cargoNode.Nodes.Contains(wareId) Then
                        cargoNode.Nodes.Add(wareNode, wareId)
                        Exit For
                    Else
                        cargoNode.Nodes(wareId)("reservation") = reservation("amount")
                    End If
                Next
            Next
        End If


        ' Sets each ware's rate-based limit_amount. A producer takes its production and is flagged
        ' end_product when nothing consumes it. A pure consumer takes its consumption. Its volume
        ' adds to limit_volume, so production 120 at volume 10 adds 1200.
        For Each cargoNode As xml_node In builder.Nodes
            For Each wareNode As xml_node In cargoNode.Nodes
                If wareNode("production") > 0 Then
                    If wareNode("consumption") = 0 Then wareNode("end_product") = True
                    wareNode("limit_amount") = wareNode("production")
                    Dim volumeLimit As Double = wareNode("production") * wareNode("volume")
                    cargoNode("limit_volume") += volumeLimit
                    builder("limit_volume") += volumeLimit
                ElseIf wareNode("consumption") > 0 Then
                    wareNode("limit_amount") = wareNode("consumption")
                    Dim volumeLimit As Double = wareNode("consumption") * wareNode("volume")
                    cargoNode("limit_volume") += volumeLimit
                    builder("limit_volume") += volumeLimit
                ElseIf wareNode("id") = "condensate" Then
                    ' Condensate with no rates fills its cargo type: capacity 10000 at volume 6
                    ' gives Fix 1666 units and 9996 volume.
                    wareNode("limit_amount") = Fix(cargoNode("capacity") / wareNode("volume"))
                    Dim volumeLimit As Double = wareNode("limit_amount") * wareNode("volume")
                    cargoNode("limit_volume") += volumeLimit
                    builder("limit_volume") += volumeLimit
                End If
            Next
        Next

        ' The station's own workmax is used only when no module supplied a workforce maximum.
        If workmax = 0 And station("workmax") IsNot Nothing Then workmax = CLng(station("workmax"))

        ' Workforce supplies are reserved only with habitation, a positive workmax and at least
        ' one race.
        If debugger And haveHabitation And workmax > 0 And Not races.Count = 0 Then
            For Each Race In races
                Dim workforceAmount As Integer = 0
                Dim workUnit As xml_node = GetWareByMethod("workunit_busy", Race)
                Dim workUnitAmount As Long = workUnit("production.amount")
                ' The race's workforce amount comes from calculator.workforces when present, else
                ' stays 0, and is capped at workmax.
                If station("calculator.workforces") IsNot Nothing AndAlso station("calculator.workforces").Nodes.Contains(Race) Then workforceAmount = CInt(station("calculator.workforces").Nodes(Race)("amount"))

                If workforceAmount > workmax Then workforceAmount = CInt(workmax)
                ' For each primary resource of the race's busy work unit, space is reserved in the
                ' first cargo type whose id contains that resource's transport.
                For Each production_primary_node As xml_node In workUnit("production.primary").Nodes
                    Dim primaryResource As String = production_primary_node("ware")
                    Dim ProductCargo As String = Wares(primaryResource)("transport")
                    For Each cargoNode As xml_node In builder.Nodes
                        If cargoNode("id") IsNot Nothing Then
                            If Not cargoNode("id").contains(ProductCargo) Then Continue For
                        Else
                            Continue For
                        End If
                        Dim wareNode As xml_node = Nothing
                        Dim wareTimeFaktor As Single = 1.0
                        If Not cargoNode.Nodes.Contains(primaryResource) Then
                            wareNode = NewCargoWare(primaryResource)
                            cargoNode.Nodes.Add(wareNode, primaryResource)
                            ' The hourly time factor applies only to a newly created node; a ware
                            ' already present uses 1. A production time of 600 gives 6.
                            wareTimeFaktor = 3600 / workUnit("production.time")
                        Else
                            wareNode = cargoNode.Nodes(primaryResource)
                        End If
                        ' Example: primary amount 10, work unit amount 100, workforce 500, factor
                        ' 4 and time factor 6 give Fix(10/100*500*4*6) = 1200.
                        wareNode("added") = Fix((production_primary_node("amount") / workUnitAmount * workforceAmount * racePerWorksmodul * wareTimeFaktor))
                        Dim volumeLimit As Double = wareNode("added") * wareNode("volume")

                        cargoNode("reserved") += volumeLimit
                        builder("reserved") += volumeLimit

                        ' buyCount counts supplies placed when the station lists no trade wares,
                        ' or when the list holds the resource. Padding with spaces matches whole
                        ' ids only. The search ends after the first matching cargo type either
                        ' way.
                        If station("trade.wares") Is Nothing Then
                            buyCount += 1
                            Exit For
                        ElseIf (" " & station("trade.wares") & " ").Contains(" " & primaryResource & " ") Then
                            buyCount += 1
                            Exit For
                        End If
                        Exit For
                    Next
                Next
            Next
        End If



        ' Limits are scaled only when there is storage. The first strategy that applies wins:
        ' rate-based volume, then reservations, then a trading station, then reserved space alone.
        If builder("capacity") > 0 Then
            If builder("limit_volume") > 0 Then
                For Each cargoNode As xml_node In builder.Nodes

                    ' Cargo types with no rate volume or no wares keep their summed limit_volume
                    ' unchanged.
                    If cargoNode("limit_volume") = 0 Or cargoNode.Nodes.Count = 0 Then Continue For
                    ' limit_volume is replaced by a scale factor: capacity 10000, reserved 2000
                    ' and limit volume 1600 give 5. A ware with limit_amount 120 then gets 600,
                    ' plus its workforce addition, and never less than its stock.
                    Dim limit_volume As Double = CDbl(cargoNode("capacity") - cargoNode("reserved")) / cargoNode("limit_volume")
                    cargoNode("limit_volume") = limit_volume
                    For Each wareNode As xml_node In cargoNode.Nodes
                        wareNode("limit") = Fix(wareNode("limit_amount") * limit_volume)
                        If wareNode("added") > 0 Then
                            wareNode("limit") += wareNode("added")
                        End If
                        If wareNode("limit") < wareNode("exist") Then wareNode("limit") = wareNode("exist")
                    Next
                Next
            ElseIf cargoLimited Then
                ' With no rate volume on a reservation-limited station, each limit is reservation
                ' plus any matching buy offer amount plus stock, and the factor is set to 1.
                For Each cargo As xml_node In builder.Nodes
                    cargo("limit_volume") = 1
                    For Each wareNode As xml_node In cargo.Nodes
                        wareNode("limit") += wareNode("reservation")
                        If station("offers.buy") IsNot Nothing Then
                            If station("offers.buy").Nodes.Contains(wareNode("id")) Then
                                wareNode("limit") += station("offers.buy").Nodes(wareNode("id"))("amount")
                            End If
                        End If
                        wareNode("limit") += wareNode("exist")
                    Next
                Next
            ElseIf station("trade.wares") IsNot Nothing AndAlso Not StationHasProductions(station, True) Then
                ' On a trading station without productions, free capacity is split evenly among
                ' the trade wares whose transport fits each cargo type.
                Dim wareIds() As String = station("trade.wares").split(" ")
                Dim buyGroupCount As Integer = 0
                For Each cargo As xml_node In builder.Nodes
                    buyGroupCount = 0
                    For Each wareId As String In wareIds
                        Dim wareTransport As String = Wares(wareId)("transport")
                        If cargo("id").contains(wareTransport) Then buyGroupCount += 1
                    Next
                    If cargo("id").Contains("container") Then
                        ' Container space has its share count lowered by buyCount, since those
                        ' workforce supplies already count as trade wares there.
                        buyGroupCount -= buyCount
                    End If
                    If buyGroupCount > 0 Then
                        ' Example: capacity 9000, reserved 0 and 3 wares give 3000 volume each; at
                        ' volume 6 a ware's limit is 500 units. Wares with a workforce addition
                        ' keep that addition as their limit.
                        Dim limit As Double = (cargo("capacity") - cargo("reserved")) / buyGroupCount
                        cargo("limit_volume") = 1
                        For Each wareNode As xml_node In cargo.Nodes
                            If wareNode("added") Is Nothing Then
                                wareNode("limit") = Fix(limit / wareNode("volume"))
                            Else
                                wareNode("limit") = wareNode("added")
                            End If
                        Next
                    End If
                Next
            ElseIf builder("reserved") > 0 Then
                ' When only reserved space exists, limit_volume is the cargo capacity. Each limit
                ' is limit_amount times capacity plus any addition, and never below stock.
                For Each cargo As xml_node In builder.Nodes
                    Dim cargoCapacity As Double = cargo("capacity")
                    cargo("limit_volume") = cargoCapacity
                    For Each wareNode As xml_node In cargo.Nodes
                        wareNode("limit") = Fix(wareNode("limit_amount") * cargoCapacity)
                        If wareNode("added") > 0 Then
                            wareNode("limit") += wareNode("added")
                        End If
                        If wareNode("limit") < wareNode("exist") Then wareNode("limit") = wareNode("exist")
                    Next
                Next
            End If
        End If

        swTick.Stop()
        Return builder
    End Function
End Module
