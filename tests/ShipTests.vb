''' <summary>
''' module_ship on the stub game folder: the ship catalogue and its equipment, which parts fit a
''' slot, and what the complex list and the map show of a savegame ship.
''' </summary>
Public Class ShipTests
    Implements IClassFixture(Of StubGame)

    Private Const Fighter As String = "ship_arg_s_fighter_01_a_macro"
    Private Const Engine As String = "engine_arg_s_allround_01_mk1_macro"

    ''' <summary>
    ''' A player fighter as the savegame import leaves it: its parts on the catalogue connections.
    ''' </summary>
    Private Shared Function SavegameFighter() As xml_node
        Dim ship As New xml_node("ship")
        ship("class") = "ship_s"
        ship("macro") = Fighter
        ship("owner") = "player"
        ship("code") = "ABC-123"
        ship("hull") = 1500
        Dim connections As New xml_node("connections")
        For Each slot As String In {"con_engine_01", "con_engine_02"}
            Dim part As New xml_node("connection")
            part("connection") = slot
            part("macro") = Engine
            connections.Nodes.Add(part)
        Next
        ship.Nodes.Add(connections)
        Return ship
    End Function

    <Fact>
    Public Sub LoadsShipsAndTheirPartsFromTheGameFolder()
        Dim ship As xml_node = module_ship.GetShip(Fighter)
        Assert.Equal("ship_s", ship("class"))
        ' The component's tagged connections, with the part the macro mounts.
        Assert.Equal("engine small platformcollision", ship("connections").Nodes("con_engine_01")("tags"))
        Assert.Equal("storage_arg_s_fighter_01_a_macro", ship("connections").Nodes("con_storage01")("macro.ref"))
        Assert.True(ship("equipments.engines").Nodes.Contains("con_engine_02"))
        ' Its ware may be built by the ware's owners, and is set apart as a ship in the ware list.
        Assert.Equal("ship_arg_s_fighter_01_a", ship("ware"))
        Assert.True(ship("licenses").Nodes.Contains("argon"))
        Assert.Equal("ship_s", module_ware.Wares(ship("ware"))("class"))
        ' Parts by kind and mount size, shields also in the station equipment.
        Assert.Equal("component engine small platformcollision", module_ship.ShipResources("engines.small").Nodes(Engine)("component.tags"))
        Assert.True(module_complex.Equipment("shields.small").Nodes.Contains("shield_arg_s_standard_01_mk1_macro"))
    End Sub

    <Fact>
    Public Sub EquipmentTreeCountsSlotsCargoAndBestSpeed()
        Dim ship As xml_node = module_ship.GetShip(Fighter)
        Dim equipment As xml_node = module_ship.GetShipEquipment(ship)
        Assert.Equal(2, CInt(equipment("engines.small.count")))
        Assert.Equal(1, CInt(equipment("shields.small.count")))
        Assert.Equal(200, CInt(equipment("cargo.container.value")))
        Assert.Equal("container", equipment("cargo.container.statistics_values"))
        Assert.Equal(10, CInt(equipment("ammunition.missiles.value")))
        ' The comparison scale: the best engine of its size on both engine slots.
        Assert.Equal(StubGame.FighterSpeed, CInt(ship("properties.statistics.max.engine.forward")))
        Assert.Equal(200, CInt(ship("properties.statistics.max.capacity.container")))
        ' In the form the comparison draws the ship's figures: travel with two travel engines
        ' (2 x 1500 x 20 / drag 10), yaw in radians that it turns into 40 / 2 degrees a second,
        ' crew the capacity + 1.
        Assert.Equal(6000, CInt(ship("properties.statistics.max.engine.travel")))
        Assert.Equal(20.0, CDbl(ship("properties.statistics.max.engine.yaw")) * 180 / Math.PI, 3)
        Assert.Equal(2, CInt(ship("properties.statistics.max.capacity.crew")))
    End Sub

    <Fact>
    Public Sub ShipSlotTakesOnlyPartsMadeForIt()
        Const ignored As String = "platformcollision component hittable unhittable venture"
        ' A ship slot (allComponentTags): every tag of the part must be a tag of the slot.
        Assert.True(module_ship.IsEquipmentCompatible("shield small standard hittable", "component shield small standard", ignored, True))
        Assert.False(module_ship.IsEquipmentCompatible("shield small standard", "component shield medium standard", ignored, True))
        Assert.False(module_ship.IsEquipmentCompatible("engine small", "component engine small xenon", ignored, True))
        ' A station group such as "turret medium": every tag of the group must be a tag of the part.
        Assert.True(module_ship.IsEquipmentCompatible("turret medium", "component turret medium standard", "platformcollision component combat", False))
        Assert.False(module_ship.IsEquipmentCompatible("turret large", "component turret medium standard", "platformcollision component combat", False))
        ' Nothing to compare is never compatible.
        Assert.False(module_ship.IsEquipmentCompatible("engine small", Nothing, ignored, True))
        Assert.False(module_ship.IsEquipmentCompatible("engine small", "component platformcollision", ignored, True))
    End Sub

    <Fact>
    Public Sub SavegameShipInfoAndName()
        Dim ship As xml_node = SavegameFighter()
        Dim params As Object() = module_ship.GetShipNameParams(ship, True)
        ' Without a name of its own the ship goes by its model.
        Assert.Equal("{20101,101}", params(0))
        Assert.Equal("ship_s_fight_01", params(4))
        ship("name") = "Falcon"
        Assert.Equal("Falcon", module_ship.GetShipNameParams(ship, True)(0))

        Dim info As xml_node = module_ship.GetShipInfo(ship, Nothing, Color.Black, True, Nothing, False)
        Assert.Equal(StubGame.FighterSpeed, CInt(info("properties.speed")))
        Assert.Equal(StubGame.FighterSpeed * 10, CInt(info("properties.travel")))
        Assert.Equal(0.5, CDbl(info("properties.hullFactor")))
        Assert.Equal(2, CInt(info("equipments.amount")))
        Assert.Equal(2, CInt(info("engines_status.max")))
    End Sub

    <Fact>
    Public Sub SavegameShipProblems()
        Dim ship As xml_node = SavegameFighter()
        ' No pilot post and no order.
        Dim params As Object() = module_ship.GetShipExcalamationsParams(ship, False)
        Assert.Equal(2, CType(params(0), Collection).Count)
        Assert.Equal(ui_draw.uiSTYLES_STATE_ICON.ShipNoPilot, params(1))

        Dim crewed As xml_node = SavegameFighter()
        crewed.Nodes.Add(New xml_node("control"))
        Dim pilot As New xml_node("post")
        pilot("id") = "aipilot"
        crewed("control").Nodes.Add(pilot, "aipilot")
        crewed.Nodes.Add(New xml_node("orders"))
        crewed("orders").Nodes.Add(New xml_node("order"))
        params = module_ship.GetShipExcalamationsParams(crewed, False)
        Assert.Equal(0, CType(params(0), Collection).Count)
        Assert.Equal(ui_draw.uiSTYLES_STATE_ICON.NONE, params(1))

        ' A wreck has no other problem.
        ship("state") = "wreck"
        params = module_ship.GetShipExcalamationsParams(ship, False)
        Assert.Equal(1, CType(params(0), Collection).Count)
        Assert.Equal(ui_draw.uiSTYLES_STATE_ICON.ShipWrecked, params(1))

        ' A group: its caption counts the ships with problems, then each such ship and its lines.
        Dim group As Object() = module_ship.GetShipsGroupExclamations(New Collection From {ship, crewed}, "Fleet", 0)
        Dim lines As Collection = group(0)
        Assert.Equal(3, lines.Count)
        Assert.Equal("1", CType(lines(1), ui_draw.ToolTipInfoString).Status)
        Assert.Equal(ui_draw.uiSTYLES_STATE_ICON.ShipWrecked, group(1))
        Assert.Null(module_ship.GetShipsGroupExclamations(New Collection From {crewed}, "Fleet", 0)(0))
    End Sub

    <Fact>
    Public Sub SavedShipWithPartsTheDataLacksIsShown()
        Using panel As New Panel With {.Size = New Size(600, 4000)}
            Dim page As New page_ShipProperties(panel, Nothing)
            page.Ship = module_ship.Ships(Fighter).Copy
            Dim yaw As Object = page.Ship("statistics.yaw")
            ' As Form_Main puts a saved ship's parts on its slots.
            For Each slot As String In {"con_thruster_01", "con_shield_01"}
                Dim connection As xml_node = page.Ship("connections").Nodes(slot)
                connection.Nodes.Clear()
                Dim part As New xml_node("macro")
                part("ref") = Replace(slot, "con_", "unknown_") & "_macro"
                connection.Nodes.Add(part)
            Next
            page.RestoreShip(page.Ship)
            ' The thruster figures stay those of the ship's thruster; the unknown shield adds none.
            Assert.NotNull(yaw)
            Assert.Equal(yaw, page.Ship("statistics.yaw"))
            Assert.Equal(0, CInt(page.Ship("statistics.shield")))
        End Using
    End Sub

End Class
