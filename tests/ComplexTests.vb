' Exercises complexes and stations against the StubGame fixture's stub game data, in xUnit facts
' that build complexes in memory with NewComplex and then drive module functions or Form_Main's
' handlers. Form_Main's non-public methods, such as SetActiveComplex and the list button handlers,
' are reached by reflection and invoked on StubGame.Window. The module_complex.Complexes
' collection is shared state, so the constructor clears it before each fact. Facts that write temp
' files or change the thread culture restore both in Finally blocks. ModuleMacros reduces a
' complex to its sorted module macros, so two complexes can be compared regardless of connection
' order.
Imports System.Reflection

''' <summary>
''' IClassFixture shares one StubGame across all facts, while xUnit creates a new ComplexTests per
''' fact, so the constructor below runs before each one.
''' </summary>
Public Class ComplexTests
    Implements IClassFixture(Of StubGame)

    ''' <summary>Station modules of stubs/game: energy cells, refined metals, a solid storage.</summary>
    Private Const EnergyModule As String = "prod_gen_energycells_macro"
    Private Const MetalModule As String = "prod_gen_refinedmetals_macro"
    Private Const StorageModule As String = "storage_arg_m_solid_01_macro"

    ''' <summary>Each test starts from an empty complex list.</summary>
    Public Sub New()
        ' Without clearing, complexes left by earlier facts would appear in the list, and
        ' FilterListsOnlyComplexesWithAMatchingStation's count of two would be wrong.
        module_complex.Complexes.Clear()
    End Sub

    ''' <summary>The complex list as Form_Main builds it, its filter hook open to the tests.</summary>
    Private Class ComplexList : Inherits page_ComplexList
        Public Sub New()
            MyBase.New(Nothing, Nothing, Nothing)
        End Sub
        Public Sub SetFilter(mask As String)
            ' Exposes the inherited Filtering hook so a fact can apply a mask as if it were typed
            ' into the filter box.
            Filtering(mask)
        End Sub
        ''' <summary>Keys of the listed complexes.</summary>
        Public Function Listed() As List(Of String)
            Dim result As New List(Of String)
            ' Reads each shown group's "key" tag, giving one entry per listed complex in the
            ' page's own order.
            For Each group As uiGROUP In mGroups
                result.Add(group.Tag("key"))
            Next
            Return result
        End Function
    End Class

    ''' <summary>The properties tab; its filter box renames the shown station or complex.</summary>
    Private Class ComplexProperties : Inherits page_ComplexProperies
        ''' <summary>
        ''' The rename fact needs no panel, while the build-storage fact passes a sized one for the
        ''' page to draw on.
        ''' </summary>
        Public Sub New(Optional panel As Panel = Nothing)
            MyBase.New(panel, Nothing, Nothing)
        End Sub
        Public Sub Rename(name As String)
            ' On this page the inherited Filtering hook renames the shown item, which the rename
            ' fact checks through the station's name and the NameChanged event.
            Filtering(name)
        End Sub
        Public Function HasGroup(id As String) As Boolean
            Return mGroups.Contains(id)
        End Function
    End Class

    ''' <summary>
    ''' A new complex with one station (as "new complex", then "add station"), built with the
    ''' given modules from the Build modules tab.
    ''' </summary>
    Private Shared Function NewComplex(ParamArray modules() As String) As xml_node
        ' Clones the default complex template and registers the clone in Complexes under its key;
        ' a VB Collection rejects duplicate keys, so each clone must carry a distinct one.
        Dim complex As xml_node = module_complex.ComplexClone(module_complex.ComplexDefaults("complex"))
        module_complex.Complexes.Add(complex, complex("key"))
        ' Collections index from 1, so GetPlayerStations(complex)(1) later reaches this same
        ' station.
        Dim station As xml_node = module_complex.ComplexAddNewStation(complex)
        ' With no modules given, as in NewComplex(), the station is left without modules.
        For Each macro As String In modules
            ' A macro that cannot be connected fails the fact here at setup, instead of surfacing
            ' later as a wrong count or sum.
            Assert.NotNull(module_Station.StationAddConnection(station, macro))
        Next
        Return complex
    End Function

    Private Shared Function ModuleMacros(complex As xml_node) As String()
        Dim macros As New List(Of String)
        For Each station As xml_node In module_complex.GetPlayerStations(complex)
            ' A station without a connections node is skipped rather than dereferenced.
            If station("connections") Is Nothing Then Continue For
            For Each connection As xml_node In station("connections").Nodes
                macros.Add(connection("macro"))
            Next
        Next
        ' Sorting makes the comparison independent of order: {Metal, Energy} and {Energy, Metal}
        ' compare equal, whichever station holds the modules.
        macros.Sort()
        Return macros.ToArray
    End Function

    ''' <summary>The medium shield fitted as the Properties tab's station row applies it.</summary>
    Private Shared Sub FitMediumShield(station As xml_node)
        ' The resulting con_shield_01 connection is what the plan import fact expects back.
        Dim shield As New xml_node("shieldgenerator")
        shield("macro") = "shield_arg_m_standard_01_mk1_macro"
        module_Station.SetStationLoadoutItem(station, shield, "shield.medium.standard")
    End Sub

    <Fact>
    Public Sub SavedComplexOpensWithItsModules()
        ' The duplicated energy module checks that repeated macros survive the save and load round
        ' trip.
        Dim complex As xml_node = NewComplex(EnergyModule, EnergyModule, MetalModule, StorageModule)
        ' Made active as the complex list does, which gives it its copy of the galaxy to save.
        GetType(Form_Main).GetMethod("SetActiveComplex", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(StubGame.Window, {complex, False, Nothing, True})
        Dim file As String = Path.Combine(Path.GetTempPath(), "complex_tests_" & complex("key") & "." & module_complex.ComplexFileExtension)
        Try
            Assert.Equal(main.OperationStatus.Successfully, module_complex.ComplexSave(complex, file))
            Dim status As main.OperationStatus = main.OperationStatus.Undefined
            ' ComplexLoad reports through its status argument as well as returning the node;
            ' status starts as Undefined, so a load that never sets it fails the next assert.
            Dim opened As xml_node = module_complex.ComplexLoad(status, file)
            Assert.Equal(main.OperationStatus.Successfully, status)
            Assert.Equal(ModuleMacros(complex), ModuleMacros(opened))
            ' The opened complex records the path it was read from in save_file.
            Assert.Equal(file, CStr(opened("save_file")))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub SavedComplexKeepsFractionsWhereTheDecimalSeparatorIsAComma()
        Dim complex As xml_node = NewComplex(EnergyModule)
        GetType(Form_Main).GetMethod("SetActiveComplex", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(StubGame.Window, {complex, False, Nothing, True})
        ' 0.5 is written as "0.5" or "0,5" depending on the culture, which is the case under test.
        module_complex.GetPlayerStations(complex)(1)("connections").Nodes(1)("hull") = 0.5
        Dim file As String = Path.Combine(Path.GetTempPath(), "complex_tests_" & complex("key") & "." & module_complex.ComplexFileExtension)
        ' The culture is kept so Finally can restore it; leaving de-DE set would change number
        ' parsing in later facts on this thread.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' Saved as "0.5" (the save thread's culture) and as "0,5", both opened in German.
            For Each saveCulture As String In {"en-US", "de-DE"}
                Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo(saveCulture)
                Assert.Equal(main.OperationStatus.Successfully, module_complex.ComplexSave(complex, file))
                Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("de-DE")
                ' Status is passed as the constant Undefined and never checked here; only the
                ' parsed hull value is asserted.
                Dim opened As xml_node = module_complex.ComplexLoad(main.OperationStatus.Undefined, file)
                ' Passes only if de-DE parsing reads both "0.5" and "0,5" back as one half.
                Assert.Equal(0.5, CDbl(module_complex.GetPlayerStations(opened)(1)("connections").Nodes(1)("hull")))
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub BuildModulesAddButtonBuildsIntoTheSelectedStationOnly()
        Dim complex As xml_node = NewComplex(EnergyModule)
        GetType(Form_Main).GetMethod("SetActiveComplex", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(StubGame.Window, {complex, False, Nothing, True})
        ' The private handler of the Build modules list, called as a click on a row's
        ' "button_add".
        Dim add As MethodInfo = GetType(Form_Main).GetMethod("mModulesList_ButtonClicked", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim item As New xml_node("module")
        item("name") = MetalModule
        ' This fact expects one module from add_amount 0, and the fittings fact expects two from
        ' add_amount 1, so a click builds add_amount + 1 modules.
        item("add_amount") = 0
        ' A new complex, or one whose own row was clicked, has no station selected: "+" adds nothing.
        complex("selected_station") = Nothing
        add.Invoke(StubGame.Window, {"button_add", item, MouseButtons.Left})
        Assert.Equal({EnergyModule}, ModuleMacros(complex))
        ' Selecting the station by its key is what lets the same click build into it.
        complex("selected_station") = module_complex.GetPlayerStations(complex)(1)("key")
        add.Invoke(StubGame.Window, {"button_add", item, MouseButtons.Left})
        Assert.Equal({EnergyModule, MetalModule}, ModuleMacros(complex))
    End Sub

    <Fact>
    Public Sub BuildModulesAddButtonBuildsEachModuleWithTheRowsFittings()
        ' A list row of two metal modules fitted with the medium shield.
        Dim fitted As xml_node = module_complex.GetPlayerStations(NewComplex(MetalModule))(1)
        FitMediumShield(fitted)
        Dim item As New xml_node("module")
        item("name") = MetalModule
        item("add_amount") = 1
        ' The row carries that module's connections node as a child, so every module built from
        ' the row gets those fittings.
        item.Nodes.Add(fitted("connections").Nodes(1)("connections"))
        ' With no modules given, the new complex has a single empty station to build into.
        Dim complex As xml_node = NewComplex()
        GetType(Form_Main).GetMethod("SetActiveComplex", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(StubGame.Window, {complex, False, Nothing, True})
        complex("selected_station") = module_complex.GetPlayerStations(complex)(1)("key")
        GetType(Form_Main).GetMethod("mModulesList_ButtonClicked", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(StubGame.Window, {"button_add", item, MouseButtons.Left})
        ' Build costs: twice metal module 100 + 50 and medium shield 30 + 10.
        Dim build As xml_node = module_Station.GetStationBuildcost(module_complex.GetPlayerStations(complex)(1))
        ' Energy cells 2 x (100 + 30) = 260 and refined metals 2 x (50 + 10) = 120, so each of the
        ' two built modules carries its own shield.
        Assert.Equal(260.0, CDbl(build.Nodes("energycells")("amount")))
        Assert.Equal(120.0, CDbl(build.Nodes("refinedmetals")("amount")))
    End Sub

    <Fact>
    Public Sub ComplexBalanceSumsProductionAndConsumptionPerHour()
        ' Two energy modules feed one metal module. Per hour (stub wares.xml): energy cells 100
        ' per 60 s = 6000 a module; refined metals 88 per 150 s = 24 cycles = 2112, from 24 x 90
        ' energy cells = 2160 and 24 x 240 ore = 5760.
        Dim complex As xml_node = NewComplex(EnergyModule, EnergyModule, MetalModule)
        ' 3600 is the period in seconds. Per ware, debit holds production, credit holds
        ' consumption as a negative number, and amount is their sum.
        Dim balance As Collection = module_complex.ComplexBalance(complex, ui_draw.uiSortMethods.None, 3600)
        Dim energy As xml_node = balance("energycells")
        ' Debit 2 x 6000 = 12000, credit -(24 x 90) = -2160, and amount 12000 - 2160 = 9840.
        Assert.Equal(12000.0, CDbl(energy("debit")))
        Assert.Equal(-2160.0, CDbl(energy("credit")))
        Assert.Equal(9840.0, CDbl(energy("amount")))
        Assert.Equal(2112.0, CDbl(balance("refinedmetals")("amount")))
        ' Ore has no producer here, so its amount is the metal module's whole consumption.
        Assert.Equal(-5760.0, CDbl(balance("ore")("amount")))
    End Sub

    <Fact>
    Public Sub ComplexBalanceFollowsAModuleAddedAfterItWasRead()
        Dim complex As xml_node = NewComplex(EnergyModule)
        ' The balance is read once before the add; the second call must return 12000, not the
        ' earlier 6000.
        Assert.Equal(6000.0, CDbl(module_complex.ComplexBalance(complex, ui_draw.uiSortMethods.None, 3600)("energycells")("amount")))
        module_Station.StationAddConnection(module_complex.GetPlayerStations(complex)(1), EnergyModule)
        Assert.Equal(12000.0, CDbl(module_complex.ComplexBalance(complex, ui_draw.uiSortMethods.None, 3600)("energycells")("amount")))
    End Sub

    <Fact>
    Public Sub ComplexBalanceCountsAUniverseStationOnceWhenItIsFirstCalculated()
        ' A player station found in the universe, not yet calculated (as after an import).
        Dim complex As xml_node = NewComplex(EnergyModule)
        Dim station As xml_node = module_complex.GetPlayerStations(complex)(1)
        ' Removed from connections.stations and stripped of its calculator, the station is
        ' reachable only through the universe tree built below.
        complex("connections.stations").Nodes.Remove(station("key"))
        station.RemoveSubNodes("calculator")
        Dim parent As New xml_node("universe")
        ' Each level nests as parent > connections > plural list > child, from cluster down to
        ' station.
        For Each level As String In {"cluster", "sector", "zone", "station"}
            Dim connections As New xml_node("connections"), list As New xml_node(level & "s"), child As New xml_node(level)
            ' At the last level the real station replaces the new child, so the tree ends in it.
            If level = "station" Then child = station
            parent.Nodes.Add(connections)
            connections.Nodes.Add(list)
            list.Nodes.Add(child)
            ' Only the top universe node hangs on the complex; each pass moves parent one level
            ' down.
            If level = "cluster" Then complex.Nodes.Add(parent)
            parent = child
        Next
        ' The station must be found, calculated and counted once: 6000, not 0 and not a doubled
        ' 12000.
        module_complex.SetComplexUpdate(complex)
        Assert.Equal(6000.0, CDbl(complex("calculator.balance").Nodes("energycells")("amount")))
    End Sub

    <Fact>
    Public Sub BuildCostsSumTheWaresOfEveryModuleAndItsFittedMilitary()
        ' As the Build costs tab reads them for a station. Module wares (stub wares.xml): energy
        ' module 100 energy cells + 20 refined metals in 120 s, storage 40 + 20 in 60 s.
        Dim complex As xml_node = NewComplex(EnergyModule, EnergyModule, StorageModule)
        ' Energy cells 2 x 100 + 40 = 240, refined metals 3 x 20 = 60, and time 2 x 120 + 60 = 300
        ' s.
        Dim build As xml_node = module_Station.GetStationBuildcost(module_complex.GetPlayerStations(complex)(1))
        Assert.Equal(240.0, CDbl(build.Nodes("energycells")("amount")))
        Assert.Equal(60.0, CDbl(build.Nodes("refinedmetals")("amount")))
        Assert.Equal(300.0, CDbl(build("time")))

        ' A fitted shield adds its ware's build cost: metal module 100 + 50, medium shield 30 + 10.
        Dim station As xml_node = module_complex.GetPlayerStations(NewComplex(MetalModule))(1)
        FitMediumShield(station)
        build = module_Station.GetStationBuildcost(station)
        ' The metal module's 100 + the shield's 30 = 130 energy cells, and 50 + 10 = 60 refined
        ' metals.
        Assert.Equal(130.0, CDbl(build.Nodes("energycells")("amount")))
        Assert.Equal(60.0, CDbl(build.Nodes("refinedmetals")("amount")))
    End Sub

    <Fact>
    Public Sub ExportedPlanImportsAsStationWithSameModules()
        Dim complex As xml_node = NewComplex(EnergyModule, MetalModule, StorageModule)
        Dim station As xml_node = module_complex.GetPlayerStations(complex)(1)
        ' Name and note are set so the import can be checked to carry them over.
        station("name") = "Plan test"
        station("note") = "exported"
        FitMediumShield(station)
        ' As button_plan_export saves it: the plan inside a "plans" root.
        Dim plan As xml_node = module_Station.GetConstructionPlan(station)
        Dim plans As New xml_node("plans")
        plans.Nodes.Add(plan)
        Dim file As String = Path.Combine(Path.GetTempPath(), "complex_tests_plan_" & complex("key") & ".xml")
        Try
            Assert.True(module_complex.NodeSave(plans, file, False, Nothing, Nothing, False))
            Dim read As xml_node = Nothing
            Assert.Equal(main.OperationStatus.Successfully, module_Station.ReadContructionPlans(file, read))
            Dim target As xml_node = NewComplex()
            ' The plan is imported into a complex that already has one empty station.
            Assert.Equal(main.OperationStatus.Successfully, module_Station.ImportConstructionPlans(read, target))
            Dim imported As Collection = module_complex.GetPlayerStations(target)
            ' Two stations: the empty one from NewComplex and the imported one as item 2.
            Assert.Equal(2, imported.Count)
            Dim importedStation As xml_node = imported(2)
            Assert.Equal("Plan test", CStr(importedStation("name")))
            Assert.Equal("exported", CStr(importedStation("note")))
            ' ModuleMacros gathers from every station, so the empty first station adds nothing to
            ' the comparison.
            Assert.Equal(ModuleMacros(complex), ModuleMacros(target))
            Dim fitted As New List(Of String)
            For Each connection As xml_node In importedStation("connections").Nodes
                If connection("connections") Is Nothing Then Continue For
                For Each part As xml_node In connection("connections").Nodes
                    ' Each fitting is flattened to its name, macro and connection, so a single
                    ' Equal checks the type, macro and slot together.
                    fitted.Add(part.Name & " " & part("macro") & " " & part("connection"))
                Next
            Next
            Assert.Equal({"shieldgenerator shield_arg_m_standard_01_mk1_macro con_shield_01"}, fitted)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub FilterListsOnlyComplexesWithAMatchingStation()
        Dim alpha As xml_node = NewComplex(EnergyModule)
        module_complex.GetPlayerStations(alpha)(1)("name") = "Alpha works"
        Dim beta As xml_node = NewComplex(MetalModule)
        module_complex.GetPlayerStations(beta)(1)("name") = "Beta yard"
        ' The list reads Complexes, which the constructor cleared, so it holds only alpha and
        ' beta.
        Dim list As New ComplexList
        ' The mask matches station names: "Alpha" hits "Alpha works" but not "Beta yard".
        list.SetFilter("Alpha")
        Assert.Equal({CStr(alpha("key"))}, list.Listed)
        ' An emptied filter lists every complex again.
        list.SetFilter("")
        Assert.Equal(2, list.Listed.Count)
    End Sub

    <Fact>
    Public Sub PropertiesTabRenamesTheShownStation()
        Dim station As xml_node = module_complex.GetPlayerStations(NewComplex(EnergyModule))(1)
        Dim page As New ComplexProperties
        Dim renamed As Object = Nothing
        ' Keeps the item reported by NameChanged so the fact can check that it is the station
        ' itself.
        AddHandler page.NameChanged, Sub(item) renamed = item
        page.Item = station
        page.Rename("Gamma")
        Assert.Equal("Gamma", CStr(station("name")))
        ' Same checks identity, not merely an equal copy.
        Assert.Same(station, renamed)
    End Sub

    <Fact>
    Public Sub PropertiesTabDrawsABuildStorageNotFoundInTheUniverse()
        ' The station names a build storage, but no universe holds it, so its analysis has no name.
        Dim station As xml_node = module_complex.GetPlayerStations(NewComplex(EnergyModule))(1)
        station.Nodes.Add(New xml_node("buildstorage"))
        ' Using disposes the panel once the check is done.
        Using panel As New Panel With {.Width = 400, .Height = 600}
            Dim page As New ComplexProperties(panel)
            page.Item = station
            ' The group's rows follow its caption.
            Assert.True(page.HasGroup("buildstorage_storage"))
        End Using
    End Sub

    <Fact>
    Public Sub ModuleRowRemoveUpdatesItsOwnComplexAfterTheActiveOneWasRemoved()
        Dim kept As xml_node = NewComplex(EnergyModule, EnergyModule)
        Dim removed As xml_node = NewComplex(MetalModule)
        ' Making the complex that is about to be removed the active one sets up the case under
        ' test.
        GetType(Form_Main).GetMethod("SetActiveComplex", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(StubGame.Window, {removed, False, Nothing, True})
        ' The complex row's and then the module row's remove button of the complex list.
        Dim click As MethodInfo = GetType(Form_Main).GetMethod("mComplexList_ButtonClicked", BindingFlags.Instance Or BindingFlags.NonPublic)
        click.Invoke(StubGame.Window, {"button_remove", removed, MouseButtons.Left})
        ' Kept was never active; the handler must update kept itself, leaving one energy module of
        ' its two.
        click.Invoke(StubGame.Window, {"button_remove", module_complex.GetPlayerStations(kept)(1)("connections").Nodes(1), MouseButtons.Left})
        Assert.Equal({EnergyModule}, ModuleMacros(kept))
    End Sub

    <Fact>
    Public Sub LoadoutListsTwoTurretsOfTheSameNameAndSizeWithDifferentMacros()
        ' A second turret macro: the medium pulse turret filed under another macro name, so its
        ' loadout line gets the same type and name as the first one's.
        Const Pulse As String = "turret_arg_m_pulse_01_mk1_macro"
        Const Twin As String = "turret_arg_m_pulse_01_twin_macro"
        ' Registers the pulse macro's data a second time under the Twin key, so both macros
        ' resolve to the same turret name and size.
        main.Macros.Add(main.GetMacro(Pulse), Twin)
        ' Finally removes Twin again so later facts see main.Macros as the stub game loaded it.
        Try
            Dim station As xml_node = module_complex.GetPlayerStations(NewComplex(MetalModule, MetalModule))(1)
            Dim turret As New xml_node("turret")
            turret("macro") = Pulse
            module_Station.SetStationLoadoutItem(station, turret, "turret.medium")
            ' The second metal module's two medium turret slots get the other macro.
            Dim slots As xml_node = station("connections").Nodes(2)("connections")
            Dim twins As New Collection
            For Each slot As xml_node In slots.Nodes
                ' Each slot is cloned with the Twin macro and collected under its connection name,
                ' and the collection then replaces the slot nodes.
                Dim twinSlot As xml_node = slot.Clone()
                twinSlot("macro") = Twin
                twins.Add(twinSlot, twinSlot("connection"))
            Next
            slots.Nodes = twins
            ' Recomputes the station before its loadout info is read.
            module_Station.StationUpdate(station, False, False, True)
            Dim lines As Collection = module_Station.GetStationLoadoutInfo(station)("turret").Nodes
            ' Contains looks up keys, so the turret lines are keyed by macro: both appear
            ' separately although they share name and size.
            Assert.True(lines.Contains(Pulse) AndAlso lines.Contains(Twin))
            ' The first module holds both macros.
            station("connections").Nodes(1)("connections").Nodes(2)("macro") = Twin
            module_Station.StationUpdate(station, False, False, True)
            ' This time the module's own analyzer info is read, and it must list both macros as
            ' well.
            lines = station("connections").Nodes(1)("analyzer.loadout.militaryinfo.turret").Nodes
            Assert.True(lines.Contains(Pulse) AndAlso lines.Contains(Twin))
        Finally
            main.Macros.Remove(Twin)
        End Try
    End Sub

End Class
