''' <summary>
''' The savegame import (GameImporter_Ships) of the stand-in savegame stubs/savegame/save_001.xml,
''' gzip-compressed as the game writes it, over the stand-in game folder.
''' </summary>
Public Class ImportTests
    Implements IClassFixture(Of StubGame)

    ''' <summary>ReadSaveGame on a file with the import switches set as given (then set back).</summary>
    Private Shared Function Import(file As String, ByRef status As main.OperationStatus, Optional threads As Integer = 4, Optional ships As Boolean = True, Optional equipments As Boolean = True) As xml_node
        main.globalImportShips = ships
        main.globalImportEquipments = equipments
        Try
            Return New GameImporter_Ships().ReadSaveGame(file, status, threads)
        Finally
            main.globalImportShips = True
            main.globalImportEquipments = True
        End Try
    End Function

    ''' <summary>The Diplomacy list on a panel with its groups open; the ids of its drawn rows, a selected one marked *.</summary>
    Private Class DiplomacyList : Inherits page_DiplomacyList
        Public Sub New(panel As Panel, complex As xml_node)
            MyBase.New(panel, Nothing, Nothing)
            Me.Complex = complex
            For Each group As uiGROUP In mGroups
                group.Collapsed = False
            Next
        End Sub
        Public Function Rows() As List(Of String)
            Return mTrackedItems.Cast(Of uiTRACKED_ITEM).Where(Function(t) t.Style = uiSTYLES_TRACKED_ITEM.Ware).Select(Function(t) CStr(t.Tag("id")) & If(t.Selected, "*", "")).ToList
        End Function
    End Class

    ''' <summary>The child nodes of a node.</summary>
    Private Shared Function Nodes(node As xml_node) As IEnumerable(Of xml_node)
        Return node.Nodes.Cast(Of xml_node)
    End Function

    <Fact>
    Public Sub ImportIntoComplex_BringsStationModulesAndShips()
        Dim status As main.OperationStatus
        Dim file As String = StubGame.Compressed(System.IO.File.ReadAllText(StubGame.SaveXml))
        Dim universe As xml_node = Import(file, status)
        Assert.Equal(main.OperationStatus.Successfully, status)

        ' Into a complex as Form_Main's "import" does.
        Dim complex As xml_node = module_complex.ComplexClone(module_complex.ComplexDefaults("complex"))
        universe.Name = "universe"
        universe("complex") = complex("key")
        complex.Nodes.Add(universe, "universe", complex.Nodes.Count)
        module_map.GalaxyUpdateSearchParams(universe, "")
        module_complex.UpdatePlayerStations(complex, True)

        ' The player's station with its modules in construction order and their states.
        Dim station As xml_node = Assert.Single(module_complex.GetPlayerStations(complex).Cast(Of xml_node))
        Assert.Equal("Stub Factory", station("name"))
        Assert.Equal({"prod_gen_energycells_macro", "prod_gen_refinedmetals_macro", "storage_arg_m_solid_01_macro", "hab_arg_s_01_macro"}, (From connection In Nodes(station("connections")) Select CStr(connection("macro"))).ToArray)
        Assert.Equal("waitingforresources", station("connections").Nodes(2)("state"))
        Assert.Equal(3000, CInt(station("connections").Nodes(3)("wares").Nodes(1)("amount")))
        Assert.Equal(40, CInt(station("workexist")))
        Assert.Contains("ore", CStr(station("trade.buy.wares")))
        Assert.True(station("offers.buy").Nodes.Contains("ore"))
        Assert.Equal("Stub Manager", station("control").Nodes("manager").Nodes(1)("name"))

        ' The refined-metals module's shield, held as a planned module's fitted military; the
        ' agent of the player's diplomacy as its character, as the Diplomacy tab draws it.
        Dim shield As xml_node = Assert.Single(Nodes(station("connections").Nodes(2)("connections")))
        Assert.Equal({"shieldgenerator", "shield_arg_m_standard_01_mk1_macro", "con_shield_01"}, {shield.Name, shield("macro"), shield("connection")})
        Dim agent As xml_node = Assert.Single(Nodes(universe("player.diplomacy.agents")))
        Assert.Equal({"component", "Stub Agent", "250"}, {agent.Name, agent("name"), CStr(agent("diplomacy_exp_negotiation"))})
        Using panel As New Panel With {.Width = 400, .Height = 600}
            ' An action selected as Form_Main's click does, drawn with the agent's group open.
            Dim list As New DiplomacyList(panel, complex)
            Dim action As String = module_diplomacy.Diplomacy("actions").Nodes(1)("id")
            list.SelectedItemId = action
            Assert.Contains(CStr(agent("id")), list.Rows)
            Assert.Contains(action & "*", list.Rows)
        End Using

        ' The player's ships: the trader leads a fleet with the escort and carries the docked
        ' fighter, which stands alone.
        module_complex.Analyzer_Complex_Ships(complex, True)
        Assert.Equal(3, complex("analyzer.ships").Nodes.Count)
        Dim trader As xml_node = Assert.Single(Nodes(complex("analyzer.fleets")))
        Assert.Equal("Stub Trader", trader("name"))
        Assert.Equal("Stub Docked", Assert.Single(Nodes(complex("analyzer.unassigned")))("name"))
        Assert.Equal(1, CInt(module_Station.Analyzer_Subordinates_Ships(trader, complex)("amount")))
        Assert.Equal(1, CInt(module_Station.Analyzer_Docked_Ships(trader, complex)("amount")))
        Assert.Equal(500, CInt(trader("wares").Nodes(1)("amount")))
        Assert.Equal(6, CInt(trader("people").Nodes(1)("amount")) + CInt(trader("people").Nodes(2)("amount")))
        Assert.Equal(90, CInt(trader("offset.position.yaw")))

        ' The escort with its mounted parts and mods; the other faction's ship in its own zone.
        Dim escort As xml_node = StubGame.Ships(universe)("50")
        Assert.Equal({"engine", "engine", "shieldgenerator", "weapon", "thruster"}, (From part In Nodes(escort("connections")) Select part.Name).ToArray)
        Assert.Equal("1", escort("connections").Nodes("54")("active"))
        Assert.Equal("mod_ship_mass_01_mk1", escort("modification.ship.ware"))
        Assert.Equal("mod_shield_capacity_01_mk1", escort("shields.shield.modification.ware"))
        Assert.Equal("argon", StubGame.Ships(universe)("60")("owner"))
        System.IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Reimport_CarriesThePlannedModulesIntoTheNewUniverse()
        Dim file As String = StubGame.Compressed(System.IO.File.ReadAllText(StubGame.SaveXml))
        Dim status As main.OperationStatus
        Dim universe As xml_node = Import(file, status)
        Dim station As xml_node = Assert.Single(module_complex.GetPlayersStationInUniverse(universe, False).Cast(Of xml_node))
        module_Station.StationAddConnection(station, "prod_gen_energycells_macro")

        ' As Form_Main's import (and auto import) does when the complex already holds a universe.
        Dim newUniverse As xml_node = Import(file, status)
        Assert.Equal(1, New GameImporter_Ships().TransferVirualModules(universe, newUniverse))
        station = Assert.Single(module_complex.GetPlayersStationInUniverse(newUniverse, False).Cast(Of xml_node))
        Assert.Equal(1, module_Station.HasVirtualModules(station, "prod_gen_energycells_macro"))
        System.IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ReadSaveGame_ReadsTheSameOnOneOrSeveralThreads()
        Dim file As String = StubGame.Compressed(System.IO.File.ReadAllText(StubGame.SaveXml))
        For Each threads As Integer In {0, 1, 4}
            Dim status As main.OperationStatus
            Dim universe As xml_node = Import(file, status, threads)
            Assert.Equal(main.OperationStatus.Successfully, status)
            Assert.Equal(4, StubGame.Ships(universe).Count)
            Dim station As xml_node = Assert.Single(module_complex.GetPlayersStationInUniverse(universe, False).Cast(Of xml_node))
            Assert.Equal(4, station("connections").Nodes.Count)
            Assert.NotNull(station("analyzer.loadout"))
        Next
        System.IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ReadSaveGame_TakesAGroupWithoutAssignmentAndAnEmptyComponentInACharacter()
        Dim xml As String = System.IO.File.ReadAllText(StubGame.SaveXml).Replace("<group index=""1"" assignmment=""defence""/>", "<group index=""1""/>")
        Dim file As String = StubGame.Compressed(xml.Replace("<entity type=""pilot""", "<component class=""npc"" id=""[0x39]""/><entity type=""pilot"""))
        Dim status As main.OperationStatus
        Dim universe As xml_node = Nothing
        ' A read that never ends fails here instead of holding the tests.
        Assert.True(Threading.Tasks.Task.Run(Sub() universe = Import(file, status)).Wait(60000))
        Assert.Equal(main.OperationStatus.Successfully, status)
        Dim trader As xml_node = StubGame.Ships(universe)("30")
        Assert.Null(trader("subordinates"))
        Assert.Equal("Stub Pilot", trader("control").Nodes("aipilot").Nodes(1)("name"))
        System.IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ImportSwitches_LeaveShipsOrEquipmentsOut()
        Dim file As String = StubGame.Compressed(System.IO.File.ReadAllText(StubGame.SaveXml))
        Dim status As main.OperationStatus

        Dim universe As xml_node = Import(file, status, ships:=False)
        Assert.Equal(main.OperationStatus.Successfully, status)
        Assert.Empty(StubGame.Ships(universe))
        Assert.Single(module_complex.GetPlayersStationInUniverse(universe, False).Cast(Of xml_node))

        universe = Import(file, status, equipments:=False)
        Assert.Equal(main.OperationStatus.Successfully, status)
        Dim escort As xml_node = StubGame.Ships(universe)("50")
        Assert.DoesNotContain(Nodes(escort("connections")), Function(part) part.Name <> "thruster")
        System.IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ReadSaveGame_OnWhatIsNotASaveOfThisGalaxy_GivesAStatus()
        Dim status As main.OperationStatus

        ' Not compressed.
        Assert.Null(Import(StubGame.SaveXml, status))
        Assert.Equal(main.OperationStatus.HasError, status)

        ' Compressed XML that is no savegame.
        Dim file As String = StubGame.Compressed("<macros><macro name=""x""/></macros>")
        Assert.Null(Import(file, status))
        Assert.Equal(main.OperationStatus.HasError, status)
        System.IO.File.Delete(file)

        ' The savegame of another galaxy.
        file = StubGame.Compressed(System.IO.File.ReadAllText(StubGame.SaveXml).Replace("XU_EP2_universe_macro", "other_universe_macro"))
        Assert.Null(Import(file, status))
        Assert.Equal(main.OperationStatus.Incompatible, status)
        System.IO.File.Delete(file)
    End Sub

End Class
