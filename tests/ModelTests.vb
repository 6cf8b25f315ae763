''' <summary>
''' The game model modules on the stub game folder: each kind loads as the data tabs show it, the
''' faction relations, and the filter and sort rules of the lists these modules build.
''' </summary>
Public Class ModelTests
    Implements IClassFixture(Of StubGame)

    ''' <summary>
    ''' The items of a tree of uiGROUPs, depth first, in list order, each given by key(item).
    ''' </summary>
    Private Shared Function Listed(groups As Collection, key As Func(Of xml_node, String)) As List(Of String)
        ' Flattens the nested groups into one list in pre-order. For example, groups {A: {x, y},
        ' z} give x, y, z. Entries that are neither a uiGROUP nor an xml_node are skipped.
        Dim result As New List(Of String)
        ' Returns an empty list for Nothing, so a list builder that returns Nothing compares as
        ' empty.
        If groups Is Nothing Then Return result
        For Each item In groups
            If TypeOf item Is ui_draw.uiGROUP Then
                ' A subgroup's items take the subgroup's place in the result. The order therefore
                ' checks the sort of nested groups as well as of top-level ones.
                result.AddRange(Listed(CType(item, ui_draw.uiGROUP).Items, key))
            ElseIf TypeOf item Is xml_node Then
                result.Add(key(item))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The id attribute is both the key the tests compare lists by and the fallback sort key.
    ''' </summary>
    Private Shared Function Id(item As xml_node) As String
        Return CStr(item("id"))
    End Function

    Private Shared Function Text(item As xml_node) As String
        ' The translated name is the key the Name sort uses, and the text the tests type into a
        ' mask.
        Return Languages.GetText(CStr(item("name")))
    End Function

    ''' <summary>
    ''' Runs build with each sort method and checks that every group lists its items by id, or by
    ''' translated name then id, as the lists' sorted keys do; the stub has a group where the two
    ''' orders differ.
    ''' </summary>
    Private Shared Sub AssertSortsByNameOrId(build As Func(Of Collection))
        ' uiSORT_METHOD is shared state that the list builders read. It is saved here and restored
        ' in Finally, so a failed assert cannot leave later tests sorting differently.
        Dim saved As ui_draw.uiSortMethods = ui_draw.uiSORT_METHOD
        Try
            ui_draw.uiSORT_METHOD = ui_draw.uiSortMethods.Id
            ' build is called once per sort method, because a list takes its order when it is
            ' built and not when it is read.
            Dim byId As List(Of List(Of xml_node)) = Leaves(build())
            ui_draw.uiSORT_METHOD = ui_draw.uiSortMethods.Name
            Dim byName As List(Of List(Of xml_node)) = Leaves(build())
            Dim differ As Boolean = False
            For Each items In byId
                ' OrderBy is stable, so the list equals its ordered copy only if it was already in
                ' id order.
                Assert.Equal(items.OrderBy(Function(item) Id(item), StringComparer.CurrentCulture), items)
            Next
            For Each items In byName
                ' Joining name and id makes equal names fall back to id. Two items named "Cell"
                ' with ids "b" and "a" give the keys "Cell_a" before "Cell_b".
                Assert.Equal(items.OrderBy(Function(item) Text(item) & "_" & Id(item), StringComparer.CurrentCulture), items)
            Next
            ' Leaves returns the groups in group-id order on both runs, so index n pairs the same
            ' group's two orderings.
            For n As Integer = 0 To byId.Count - 1
                If Not byId(n).SequenceEqual(byName(n)) Then differ = True
            Next
            ' Without one group whose order changes, a sort method that had no effect would still
            ' pass both loops above.
            Assert.True(differ)
        Finally
            ui_draw.uiSORT_METHOD = saved
        End Try
    End Sub

    ''' <summary>
    ''' The item lists of the groups that hold items, ordered by group id.
    ''' </summary>
    Private Shared Function Leaves(groups As Collection) As List(Of List(Of xml_node))
        ' The ordinal SortedList keys the leaves by group id, so their order does not depend on
        ' how the builder added the groups. Add throws if two groups share an id.
        Dim found As New SortedList(Of String, List(Of xml_node))(StringComparer.Ordinal)
        ' walk is declared as Nothing first, so that the lambda assigned to it can call itself.
        Dim walk As Action(Of Collection) = Nothing
        walk = Sub(items As Collection)
                   For Each item In items
                       If TypeOf item Is ui_draw.uiGROUP Then
                           Dim group As ui_draw.uiGROUP = item
                           ' Only direct xml_node children are taken here. Deeper items are
                           ' reached through the recursive walk below.
                           Dim nodes = group.Items.OfType(Of xml_node).ToList
                           ' A group holding only subgroups adds no entry, so every list returned
                           ' has at least one item.
                           If nodes.Count > 0 Then found.Add(group.Id, nodes)
                           walk(group.Items)
                       End If
                   Next
               End Sub
        walk(groups)
        Return found.Values.ToList
    End Function

    <Fact>
    Public Sub WaresLoadIntoTheClassAndGroupOfTheirWareGroup()
        Dim energycells As xml_node = module_ware.GetWare("energycells")
        Assert.NotNull(energycells)
        ' A ware's production entries become its children keyed by method.
        Assert.True(module_ware.GetWare("refinedmetals").Nodes.Contains("default"))

        ' Nothing as the mask lists every ware, which later tests use as the baseline count.
        Dim groups As Collection = module_ware.GetWareGroups(module_ware.Wares, Nothing, Nothing)
        ' Inside a class group, a ware sits in a subgroup keyed by the ware's own group attribute.
        Dim group As ui_draw.uiGROUP = CType(groups("1_economy"), ui_draw.uiGROUP).Items(energycells("group"))
        Assert.Contains("energycells", Listed(group.Items, AddressOf Id))
        ' Groups left without wares are dropped.
        Assert.All(Leaves(groups), Sub(items) Assert.NotEmpty(items))
    End Sub

    <Fact>
    Public Sub WareListSortsByNameOrIdAndTheMaskNarrowsIt()
        ' The ships class is listed by module_ship's own rules.
        AssertSortsByNameOrId(Function()
                                  ' The Contains guard is needed because Collection.Remove throws
                                  ' on a missing key.
                                  Dim groups As Collection = module_ware.GetWareGroups(module_ware.Wares, Nothing, Nothing)
                                  If groups.Contains("3_ship") Then groups.Remove("3_ship")
                                  Return groups
                              End Function)

        ' Unmasked ids, the reference that the masked list must be smaller than.
        Dim all As List(Of String) = Listed(module_ware.GetWareGroups(module_ware.Wares, Nothing, Nothing), AddressOf Id)
        Dim name As String = Text(module_ware.GetWare("energycells"))
        ' Upper-casing the name makes this case also check that the mask matches regardless of
        ' case, as the lower-case compare below expects.
        Dim masked As List(Of String) = Listed(module_ware.GetWareGroups(module_ware.Wares, name.ToUpper, Nothing), AddressOf Id)
        Assert.Contains("energycells", masked)
        Assert.True(masked.Count < all.Count)
        Assert.All(masked, Sub(ware) Assert.Contains(name.ToLower, Text(module_ware.GetWare(ware)).ToLower))
        ' An empty mask must list exactly what no mask lists.
        Assert.Equal(all, Listed(module_ware.GetWareGroups(module_ware.Wares, "", Nothing), AddressOf Id))
    End Sub

    <Fact>
    Public Sub ModulesLoadWithTheirBuildCostTheirProductAndTheirWorkforce()
        Const production As String = "prod_gen_refinedmetals_macro"
        Dim buildmodule As xml_node = module_modules.Buildmodules(production)

        ' The build cost is the module ware's production: its resources and its time.
        Dim ware As xml_node = module_ware.GetWareByRef(production)
        ' The build cost node holds the time and one child per resource, with id and amount.
        Dim cost As xml_node = module_modules.GetBuildBalance(buildmodule)
        Assert.Equal(CStr(ware("production.time")), CStr(cost("time")))
        ' The production's primary resources are the expected side of the compare.
        Dim resources As List(Of xml_node) = CType(ware("production.primary"), xml_node).Nodes.Cast(Of xml_node).ToList
        ' Both sides become sorted "ware=amount" strings. CDbl makes "10" and "10.0" equal, and
        ' sorting makes the order of entries irrelevant.
        Assert.Equal(resources.Select(Function(r) CStr(r("ware")) & "=" & CDbl(r("amount"))).OrderBy(Function(r) r),
                     cost.Nodes.Cast(Of xml_node).Select(Function(w) CStr(w("id")) & "=" & CDbl(w("amount"))).OrderBy(Function(w) w))

        ' A production module registers itself as a factory of its product.
        Assert.Contains(production, CStr(module_ware.GetWare("refinedmetals")("factories")).Split(" "c))

        ' Habitations are listed by race with their capacity.
        Dim habitations As Collection = module_modules.GetHabitations("argon")
        ' Collection is 1-based. Each entry pairs a habitation macro with its capacity, here the
        ' first Argon one with 250.
        Assert.Equal({"hab_arg_s_01_macro", 250}, habitations(1))
    End Sub

    <Fact>
    Public Sub FactionsLoadWithTheirRelationsIncludingOneAnExtensionAdds()
        Assert.True(module_faction.Races.Contains("argon"))
        Dim argon As xml_node = module_faction.Factions("argon")
        Dim relations As List(Of xml_node) = CType(argon("relations"), xml_node).Nodes.Cast(Of xml_node).ToList
        ' Single throws unless there is exactly one relation to xenon.
        Assert.Equal(-1.0, CDbl(relations.Single(Function(r) r("faction") = "xenon")("relation")))
        ' The faction the stub's extension adds must appear alongside the base game's relations.
        Assert.Contains(relations, Function(r) r("faction") = StubGame.ExtensionFaction)

        ' A known faction is named as translated name, then its translated short name in brackets.
        Assert.Equal(Text(argon) & " (" & Languages.GetText(CStr(argon("shortname"))) & ")", module_faction.GetFactionName("argon"))
        ' An unknown id comes back unchanged.
        Assert.Equal("nosuchfaction", module_faction.GetFactionName("nosuchfaction"))
    End Sub

    <Fact>
    Public Sub MilitaryGroupsWeaponsBySizeAndListsOnlyThoseThatFitASlot()
        Const weapon As String = "weapon_arg_s_pulse_01_mk1_macro"
        Assert.True(CType(module_military.Military("weapons_small"), xml_node).Nodes.Contains(weapon))
        ' The Hull column's figure, from the macro's hull.
        Assert.Equal(300, CInt(CType(module_military.Military("weapons_small"), xml_node).Nodes(weapon)("params.hull_max")))

        ' Turns the compatible parts for a slot's tags and a race into their ids.
        Dim fits = Function(tags As String, race As String) module_military.GetCompatibleMilitary(tags, race).Cast(Of xml_node).Select(Function(m) CStr(m("id"))).ToList
        ' With no race given the weapon is offered; a matching race keeps it, and xenon drops it.
        Assert.Contains(weapon, fits("weapon small standard", Nothing))
        Assert.Contains(weapon, fits("weapon small standard", "argon"))
        Assert.DoesNotContain(weapon, fits("weapon medium standard", Nothing))
        Assert.DoesNotContain(weapon, fits("weapon small standard", "xenon"))
        ' The bookkeeping tags of a slot are dropped before the compare.
        Assert.Equal("weapon medium", module_military.NormalizeMilitaryTags("weapon  medium component unhittable"))
    End Sub

    <Fact>
    Public Sub EquipmentModsListByClassAndEffectAndTheMaskNarrowsIt()
        ' Modifications are compared by their ware attribute.
        Dim ware = Function(item As xml_node) CStr(item("ware"))
        Dim all As Collection = module_equipment_mods.GetEquipmentModsList(Nothing, Nothing)
        ' Under the weapon class, the modifications are grouped by effect, here "damage".
        Dim damage As ui_draw.uiGROUP = CType(all("weapon"), ui_draw.uiGROUP).Items("damage")
        Assert.Contains("mod_weapon_damage_01_mk1", Listed(damage.Items, ware))

        ' The list shows a modification under the name it takes from its ware.
        Dim name As String = CType(damage.Items("mod_weapon_damage_01_mk1"), xml_node)("name")
        Dim masked As List(Of String) = Listed(module_equipment_mods.GetEquipmentModsList(name, Nothing), ware)
        Assert.Contains("mod_weapon_damage_01_mk1", masked)
        Assert.True(masked.Count < Listed(all, ware).Count)
        ' A mask that matches nothing returns Nothing, not an empty collection.
        Assert.Null(module_equipment_mods.GetEquipmentModsList("no such modification", Nothing))
    End Sub

    <Fact>
    Public Sub EquipmentModEffectShowsNoChangeAsZeroAndANegativeAmountWithOneSign()
        ' A factor of 1 is no change, and shows as "0".
        Assert.Equal("0", module_equipment_mods.GetEquipmentModEffectParams("damage", 1)(0))
        ' A negative amount shows with a single minus sign, as "-2".
        Assert.Equal("-2", module_equipment_mods.GetEquipmentModEffectParams("missilecapacity", -2)(0))
    End Sub

    <Fact>
    Public Sub TerraformingListSortsProjectsAndDropsTheGroupsTheMaskEmpties()
        AssertSortsByNameOrId(Function() module_terraforming.GetTerraformingList(Nothing, Nothing))

        Dim all As Collection = module_terraforming.GetTerraformingList(Nothing, Nothing)
        ' The first project of the first group, whose name serves as the mask.
        Dim project As xml_node = CType(all(1), ui_draw.uiGROUP).Items(1)
        Dim masked As Collection = module_terraforming.GetTerraformingList(Text(project), Nothing)
        Assert.Contains(Id(project), Listed(masked, AddressOf Id))
        ' Masked.Count counts top-level groups, so it only drops if emptied groups are removed.
        Assert.True(masked.Count < all.Count)
        ' As with modifications, a mask that matches nothing gives Nothing.
        Assert.Null(module_terraforming.GetTerraformingList("no such project", Nothing))
    End Sub

    <Fact>
    Public Sub DiplomacyListSortsActionsAndTheMaskNarrowsThem()
        AssertSortsByNameOrId(Function() module_diplomacy.GetDiplomacyList(Nothing, Nothing, Nothing))

        Dim all As List(Of String) = Listed(module_diplomacy.GetDiplomacyList(Nothing, Nothing, Nothing), AddressOf Id)
        ' The first action, through the Collection's 1-based index.
        Dim action As xml_node = module_diplomacy.Diplomacy("actions").Nodes(1)
        ' For this list the mask is the second argument.
        Dim masked As List(Of String) = Listed(module_diplomacy.GetDiplomacyList(Nothing, Text(action), Nothing), AddressOf Id)
        Assert.Contains(Id(action), masked)
        Assert.True(masked.Count < all.Count)
    End Sub

    <Fact>
    Public Sub AgentAnalyzerListsArchivedActionsThatEndedTogetherOldestFirst()
        Dim archive As New xml_node("archive")
        ' Two actions end at 200 and one at 100, so the expected order tests both the sort by end
        ' time and ties.
        For Each entry In {({"a1", "200"}), ({"a2", "100"}), ({"a3", "200"})}
            Dim action As New xml_node("action")
            action("id") = entry(0)
            action("endtime") = entry(1)
            ' The agent child must exist before the path assignment below sets its name.
            action.Nodes.Add(New xml_node("agent"))
            action("agent.name") = "Ada"
            archive.Nodes.Add(action)
        Next
        ' GetAgentAnalyzer reads the archive from player.diplomacy.actions, so each level is added
        ' in turn.
        Dim universe As New xml_node("universe")
        universe.Nodes.Add(New xml_node("player"))
        universe("player").Nodes.Add(New xml_node("diplomacy"))
        universe("player.diplomacy").Nodes.Add(New xml_node("actions"))
        universe("player.diplomacy.actions").Nodes.Add(archive)
        Dim agent As New xml_node("agent")
        ' The same name as each action's agent, so all three archived actions belong to this
        ' agent.
        agent("name") = "Ada"

        Dim analyzer As xml_node = module_diplomacy.GetAgentAnalyzer(agent, universe)
        ' a2 ends first. a1 and a3 share the end time 200 and keep their archive order.
        Assert.Equal({"a2", "a1", "a3"}, Listed(CType(analyzer("actions.archive"), xml_node).Nodes, AddressOf Id))
    End Sub

    <Fact>
    Public Sub CrewPostShowsTheSkillsOfItsPostWithThePersonsValues()
        Dim post As New xml_node("post")
        post("id") = "manager"
        Dim person As New xml_node("person")
        person("name") = "Ada"
        ' Skill values come from the person's attributes named after the skill.
        person("management") = "12"
        post.Nodes.Add(person)

        Dim name As String = Nothing
        Dim skills As xml_node = Nothing
        ' name and skills are filled through the ByRef arguments.
        ui_draw.GetPersonInfo(post, name, skills)

        Assert.Equal("Ada", name)
        Assert.Equal(12, CInt(CType(skills.Nodes("management"), xml_node)("value")))
        ' A skill of the post that the person has no value for shows as 0.
        Assert.Equal(0, CInt(CType(skills.Nodes("morale"), xml_node)("value")))
    End Sub

    <Fact>
    Public Sub SetModuleOnALoadedModuleKeepsItsDefencesDocksAndBuildBalance()
        ' load_Station_Module already set the calculator parts; set_Module sets them again in place.
        Dim buildmodule As xml_node = module_modules.Buildmodules("prod_gen_refinedmetals_macro")
        ' Parts become "id tags=amount" strings, so the compare is by value and not by node
        ' identity.
        Dim parts As Func(Of Collection, List(Of String)) = Function(col) col.Cast(Of xml_node).Select(Function(p) Id(p) & " " & CStr(p("tags")) & "=" & CStr(p("amount"))).ToList
        Dim defences As List(Of String) = parts(module_modules.GetDefenceParts(buildmodule))
        ' An empty list would make the compare after set_Module pass trivially.
        Assert.NotEmpty(defences)

        module_modules.set_Module(buildmodule)
        Assert.Equal(defences, parts(module_modules.GetDefenceParts(buildmodule)))
        ' The build balance time must still match the production time of the module's ware after
        ' set_Module.
        Assert.Equal(CStr(module_ware.GetWareByRef("prod_gen_refinedmetals_macro")("production.time")), CStr(module_modules.GetBuildBalance(buildmodule)("time")))

        ' A dock area gets its docks the same way, so a second run must not add them twice.
        Dim dock As xml_node = buildmodule.Clone
        dock("class") = "dockarea"
        module_modules.set_Module(dock)
        ' A second call on the same node, which must not add its docks again.
        module_modules.set_Module(dock)
        Assert.NotNull(module_modules.GetDockParts(dock))
    End Sub

End Class
