''' <summary>
''' The station calculator on the stub game folder: a planned station's production balance,
''' workforce and build cost, its recalculation when it changes, and its exclamation settings.
''' </summary>
Public Class StationTests
    Implements IClassFixture(Of StubGame)

    ''' <summary>
    ''' A player station with a refined metals factory, an argon habitat and a solid storage, each
    ''' added as the complex list adds modules (which updates the station).
    ''' </summary>
    Private Shared Function NewStation() As xml_node
        Dim station As xml_node = module_Station.GetNewStation()
        station("owner") = "player"
        module_Station.StationAddConnection(station, "prod_gen_refinedmetals_macro")
        module_Station.StationAddConnection(station, "hab_arg_s_01_macro")
        module_Station.StationAddConnection(station, "storage_arg_m_solid_01_macro")
        Return station
    End Function

    Private Shared Function Balance(station As xml_node, wareId As String) As Integer
        Return CInt(CType(station("calculator.balance").Nodes(wareId), xml_node)("amount"))
    End Function

    <Fact>
    Public Sub StationBalanceWorkforceAndBuildCost()
        Dim station As xml_node = NewStation()

        ' 90 workers needed by the factory, 250 housed; the station staffs what it needs.
        Assert.Equal(90, CInt(station("calculator.workforces.need")))
        Assert.Equal(250, CInt(station("calculator.workforces.max")))
        Assert.Equal(90, CInt(station("workexist")))

        ' One hour: 24 cycles of 150 s make 88 refined metals each from 240 ore and 90 energy
        ' cells; 90 argon workers eat 25 food rations and 15 medical supplies per 500 work units.
        Assert.Equal(2112, Balance(station, "refinedmetals"))
        Assert.Equal(-5760, Balance(station, "ore"))
        Assert.Equal(-2160, Balance(station, "energycells"))
        Assert.Equal(-27, Balance(station, "foodrations"))
        Assert.Equal(-17, Balance(station, "medicalsupplies"))

        ' Build cost: the three modules' build resources summed.
        Dim cost As Collection = station("calculator.buildbalance").Nodes
        Assert.Equal(200, CInt(CType(cost("energycells"), xml_node)("amount")))
        Assert.Equal(100, CInt(CType(cost("refinedmetals"), xml_node)("amount")))
        Assert.Equal(10000, CInt(CType(station("calculator.storages").Nodes("solid"), xml_node)("capacity")))
    End Sub

    <Fact>
    Public Sub WorkforceIsClampedToHousingAndScalesUpkeep()
        Dim station As xml_node = NewStation()

        station("workexist") = 5000
        module_Station.StationUpdate(station, True, True, False)
        Assert.Equal(250, CInt(station("workexist")))
        Assert.Equal(1.0, CDbl(station("calculator.workforces.effect")))

        ' Half the needed workers: half the efficiency, and about half the food.
        station("workexist") = 45
        module_Station.StationUpdate(station, True, True, False)
        Assert.Equal(45, CInt(CType(station("calculator.workforces").Nodes("argon"), xml_node)("value")))
        Assert.Equal(0.5, CDbl(station("calculator.workforces.effect")))
        Assert.Equal(-14, Balance(station, "foodrations"))
    End Sub

    <Fact>
    Public Sub SavedWorkersAboveARaceHousingAreSpreadToFullHousing()
        ' As the calculation hands them over for housing of two races (250 each) when the saved
        ' argon workers exceed their housing by one and the station is staffed to the full 500.
        Dim station As xml_node = NewStation()
        Dim workforces As xml_node = station("calculator.workforces")
        Dim argon As xml_node = workforces.Nodes("argon")
        argon("value") = 251
        Dim xenon As New xml_node("workunits")
        xenon("race") = "xenon"
        xenon("amount") = 250
        workforces.Nodes.Add(xenon, "xenon")
        Assert.True(Threading.Tasks.Task.Run(Sub() module_Station.SetStationWorkforces(station, 500)).Wait(5000))
        Assert.Equal(250, CInt(argon("value")))
        Assert.Equal(250, CInt(xenon("value")))
    End Sub

    <Fact>
    Public Sub UpdateDropsCachedResultsButKeepsTheLoadout()
        Dim station As xml_node = NewStation()
        Dim storages As xml_node = module_Station.Analyzer_Station_Storages(station)
        Assert.NotNull(storages)
        Assert.NotNull(station("analyzer.loadout"))

        ' A module added without an update leaves the cached storages as they were.
        module_Station.StationAddConnection(station, "storage_arg_m_solid_01_macro", -1, False)
        Assert.Same(storages, module_Station.Analyzer_Station_Storages(station))

        module_Station.StationUpdate(station, True, True, False)
        Assert.Null(station("analyzer.storages"))
        Assert.NotNull(station("analyzer.loadout"))
        Assert.Equal(20000, CInt(CType(station("calculator.storages").Nodes("solid"), xml_node)("capacity")))
        Assert.NotSame(storages, module_Station.Analyzer_Station_Storages(station))
    End Sub

    <Fact>
    Public Sub CargosOfAStorageStationWhoseTradeElementListsNoWares()
        ' As the savegame import reads a trade element without a wares attribute.
        Dim station As xml_node = module_Station.GetNewStation()
        module_Station.StationAddConnection(station, "storage_arg_m_solid_01_macro")
        station.Nodes.Add(New xml_node("trade"))
        Assert.Equal(10000.0, CDbl(module_Station.GetStationCargos(station)("capacity")))
    End Sub

    ''' <summary>The station expanding page on a panel, showing a resources group of the expandings.</summary>
    Private Class StationExpanding : Inherits page_StationExpanding
        Public Sub New(panel As Panel)
            MyBase.New(panel, Nothing, Nothing)
        End Sub
        Public Sub ShowResources(resources As xml_node)
            mGroups = New Collection
            mGroups.Add(New uiGROUP("resources", False, resources, Nothing), "resources")
            Painting()
        End Sub
    End Class

    <Fact>
    Public Sub ExpandingResourceWithoutAMethodGetsTheDefaultNotTheMethodAboveIt()
        ' Two wares made by a default and an argon method; the first resource has argon chosen, the
        ' second no method yet.
        Dim ids As String() = {"expanding_ware_a", "expanding_ware_b"}
        Dim resources As New xml_node("resources")
        resources("name") = "{1001,46}"
        resources("enabled") = True
        Try
            For Each id As String In ids
                Dim ware As New xml_node("ware")
                ware("id") = id
                ware("transport") = "container"
                For Each method As String In {"default", "argon"}
                    Dim production As New xml_node("production")
                    production("method") = method
                    production("name") = method
                    ware.Nodes.Add(production, method)
                Next
                module_ware.Wares.Add(ware, id)
                Dim resource As New xml_node("ware")
                resource("id") = id
                resource("name") = id
                resource("enabled") = True
                resources.Nodes.Add(resource, id)
            Next
            CType(resources.Nodes(ids(0)), xml_node)("method") = "argon"

            Using panel As New Panel With {.Width = 600, .Height = 400}
                Dim page As New StationExpanding(panel)
                page.ShowResources(resources)
            End Using
            Assert.Equal("argon", CStr(CType(resources.Nodes(ids(0)), xml_node)("method")))
            Assert.Equal("default", CStr(CType(resources.Nodes(ids(1)), xml_node)("method")))
        Finally
            For Each id As String In ids
                If module_ware.Wares.Contains(id) Then module_ware.Wares.Remove(id)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub ExclamationFlagsPadAndToggleOneFlag()
        Dim station As New xml_node("station")
        station("owner") = "player"
        ' The stored flags replace the owner's default only when they have one digit per flag.
        station("exclamations") = "1111111"
        Assert.True(module_Station.GetExclamationTrigger(station, module_Station.exclamationParameter.Loadout))
        module_Station.SetExclamationTrigger(station, module_Station.exclamationParameter.Loadout, False)
        Assert.Equal("1111110", station("exclamations"))
        Assert.False(module_Station.GetExclamationTrigger(station, module_Station.exclamationParameter.Loadout))
        Assert.True(module_Station.GetExclamationTrigger(station, module_Station.exclamationParameter.Manager))
        ' A short flag string is padded with flags that count as on.
        Assert.Equal("1111110", module_Station.ChangeExclamationTrigger("11111", module_Station.exclamationParameter.Loadout, False))
        Assert.Equal("11110", module_Station.ChangeExclamationTrigger("11111", module_Station.exclamationParameter.ProdWaitingForResources, False))
        ' A station without stored flags starts from the owner's five-flag default.
        Dim savedPlayer As String = module_Station.stationExclamationsPlayer
        Try
            module_Station.stationExclamationsPlayer = "11111"
            Dim fresh As New xml_node("station")
            fresh("owner") = "player"
            module_Station.SetExclamationTrigger(fresh, module_Station.exclamationParameter.Manager, False)
            Assert.False(module_Station.GetExclamationTrigger(fresh, module_Station.exclamationParameter.Manager))
            Assert.True(module_Station.GetExclamationTrigger(fresh, module_Station.exclamationParameter.ShipTrader))
            Assert.True(module_Station.GetExclamationTrigger(fresh, module_Station.exclamationParameter.Loadout))
        Finally
            module_Station.stationExclamationsPlayer = savedPlayer
        End Try
    End Sub

    <Fact>
    Public Sub IdleFoodConsumptionUsesTheIdleWorkUnit()
        ' A temporary idle work unit for argon eating 50 energy cells per 500 units in 600 s.
        Dim ware As New xml_node("ware")
        ware("id") = "workunit_idle"
        Dim price As New xml_node("price")
        price("average") = CDbl(0)
        ware.Nodes.Add(price)
        Dim production As New xml_node("production")
        production("method") = "argon"
        production("time") = CDbl(600)
        production("amount") = CDbl(500)
        Dim primary As New xml_node("primary")
        Dim input As New xml_node("ware")
        input("ware") = "energycells"
        input("amount") = CDbl(50)
        primary.Nodes.Add(input)
        production.Nodes.Add(primary)
        ware.Nodes.Add(production)
        Try
            module_ware.Wares.Add(ware, "workunit_idle")
            ' 90 idle workers for an hour: 6 cycles, 50 * 90 / 500 * 6 = 54 energy cells.
            Dim result As Collection = module_Station.GetFoodConsumption(90, "argon", True)
            Assert.False(result.Contains("foodrations"))
            Assert.Equal(-54, CInt(CType(result("energycells"), xml_node)("amount")))
        Finally
            If module_ware.Wares.Contains("workunit_idle") Then module_ware.Wares.Remove("workunit_idle")
        End Try
    End Sub

End Class
