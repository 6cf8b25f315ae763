''' <summary>
''' The data tabs on the stub game folder: the faction list's own filter and sort, the group states a
''' filter opens and restores, the military tab's groups and filter, a ware picked in the ware list
''' shown on the ware properties page, and the XML viewer.
''' </summary>
Public Class DataTabsTests
    Implements IClassFixture(Of StubGame)

    ''' <summary>
    ''' The faction list as Form_Main builds it, with its filter hook and its listed factions open to
    ''' the tests.
    ''' </summary>
    Private Class FactionList : Inherits page_FactionList
        Public Sub New()
            MyBase.New(Nothing, Nothing, Nothing)
        End Sub
        Public Sub SetFilter(mask As String)
            Filtering(mask)
        End Sub
        ''' <summary>
        ''' The listed faction ids in blocks: first the factions ahead of the groups, then one block
        ''' per race group, in list order.
        ''' </summary>
        Public Function Blocks() As List(Of List(Of String))
            Dim result As New List(Of List(Of String)) From {New List(Of String)}
            For Each item In mGroups
                If TypeOf item Is xml_node Then
                    result(0).Add(item("id"))
                ElseIf TypeOf item Is uiGROUP Then
                    result.Add(CType(item, uiGROUP).Items.Cast(Of xml_node).Select(Function(f) CStr(f("id"))).ToList)
                End If
            Next
            Return result
        End Function
        Public Function Ids() As List(Of String)
            Return Blocks.SelectMany(Function(b) b).ToList
        End Function
    End Class

    ''' <summary>The terraforming list on a panel, with its filter hook and its groups open.</summary>
    Private Class TerraformingList : Inherits page_TerraformingList
        Public Sub New(panel As Panel)
            MyBase.New(panel, Nothing, Nothing)
        End Sub
        Public Sub SetFilter(mask As String)
            Filtering(mask)
        End Sub
        Public Function Group(id As String) As uiGROUP
            Return mGroups(id)
        End Function
        Public Function FirstGroup() As uiGROUP
            Return mGroups(1)
        End Function
    End Class

    ''' <summary>The equipment mods list on a filter box, with its filter hook and its groups.</summary>
    Private Class EquipModsList : Inherits page_EquipModsList
        Public Sub New(filter As TextBox)
            MyBase.New(Nothing, Nothing, filter)
        End Sub
        Public Sub SetFilter(mask As String)
            Filtering(mask)
        End Sub
        Public Function Groups() As Collection
            Return mGroups
        End Function
    End Class

    ''' <summary>The military list, with its filter hook and the ids it lists per group.</summary>
    Private Class MilitaryList : Inherits page_Military
        Public Sub New()
            MyBase.New(Nothing, Nothing, Nothing)
        End Sub
        Public Sub SetFilter(mask As String)
            Filtering(mask)
        End Sub
        ''' <summary>Group id and item id of every listed item, subgroups included.</summary>
        Public Function Listed() As List(Of String)
            Dim result As New List(Of String)
            Dim walk As Action(Of uiGROUP) = Nothing
            walk = Sub(group As uiGROUP)
                       For Each item In group.Items
                           If TypeOf item Is uiGROUP Then
                               walk(item)
                           Else
                               result.Add(group.Id & "/" & CStr(item("id")))
                           End If
                       Next
                   End Sub
            For Each group As uiGROUP In mGroups
                walk(group)
            Next
            Return result
        End Function
    End Class

    ''' <summary>The ware list on a panel, clicked where a ware row was drawn.</summary>
    Private Class WareList : Inherits page_WareList
        Public Sub New(panel As Panel, scroll As myVScrollBar)
            MyBase.New(panel, scroll, Nothing)
        End Sub
        Public Sub ClickOn(wareId As String)
            For Each item As uiTRACKED_ITEM In mTrackedItems
                If item.Style = uiSTYLES_TRACKED_ITEM.Ware AndAlso item.Tag("id") = wareId Then
                    Dim r As Rectangle = item.TrackRect
                    MouseClick(Container, New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0))
                    Return
                End If
            Next
            Throw New InvalidOperationException(wareId & " is not drawn")
        End Sub
    End Class

    ''' <summary>A page on a panel with the tags of its tracked items of one style open.</summary>
    Private Class WareProperties : Inherits page_WareProperties
        Public Sub New(panel As Panel)
            MyBase.New(panel, Nothing)
        End Sub
        Public Function Links() As List(Of String)
            Return mTrackedItems.Cast(Of uiTRACKED_ITEM).Where(Function(t) t.Style = uiSTYLES_TRACKED_ITEM.Ware).Select(Function(t) CStr(t.Tag("id"))).ToList
        End Function
    End Class

    Private Class XMLViewer : Inherits page_XMLViewer
        Public Sub New(panel As Panel)
            MyBase.New(panel, Nothing, New HScrollBar, Nothing)
        End Sub
        Public Function Shown() As List(Of String)
            Return mTrackedItems.Cast(Of uiTRACKED_ITEM).Where(Function(t) t.Style = uiSTYLES_TRACKED_ITEM.ClipboardText).Select(Function(t) CStr(t.Tag)).ToList
        End Function
    End Class

    Private Shared Function Text(item As xml_node) As String
        Dim name As String = Languages.GetText(CStr(item("name")))
        If name Is Nothing Then name = item("id")
        Return name
    End Function

    <Fact>
    Public Sub FactionListSortsEachBlockByNameOrIdWithTheRacelessFactionsFirst()
        Dim saved As uiSortMethods = uiSORT_METHOD
        Try
            Dim list As New FactionList
            ' Sorting by id or by name goes through Update, as the sort box does.
            uiSORT_METHOD = uiSortMethods.Id
            list.Update()
            Dim byId As List(Of List(Of String)) = list.Blocks()
            uiSORT_METHOD = uiSortMethods.Name
            list.Update()
            Dim byName As List(Of List(Of String)) = list.Blocks()

            Dim raceless = module_faction.Factions.Cast(Of xml_node).Where(Function(f) f("primaryrace") Is Nothing).Select(Function(f) CStr(f("id")))
            Assert.NotEmpty(byId(0))
            Assert.Equal(raceless.OrderBy(Function(id) id, StringComparer.CurrentCulture), byId(0))
            For Each block In byId
                Assert.Equal(block.OrderBy(Function(id) id, StringComparer.CurrentCulture), block)
            Next
            For Each block In byName
                Assert.Equal(block.OrderBy(Function(id) Text(module_faction.Factions(id)) & "_" & id, StringComparer.CurrentCulture), block)
            Next
            ' The stub has a race whose factions come in another order by name than by id.
            Assert.Contains(Enumerable.Range(0, byId.Count), Function(n) Not byId(n).SequenceEqual(byName(n)))
        Finally
            uiSORT_METHOD = saved
        End Try
    End Sub

    <Fact>
    Public Sub FactionListMaskNarrowsByNameOrIdAndAnEmptyMaskShowsAll()
        Dim list As New FactionList
        Dim all As List(Of String) = list.Ids()
        Dim raceless As xml_node = module_faction.Factions.Cast(Of xml_node).First(Function(f) f("primaryrace") Is Nothing)
        Dim member As xml_node = module_faction.Factions.Cast(Of xml_node).First(Function(f) f("primaryrace") IsNot Nothing)

        ' A name in another case, or "id=" and a part of the id, finds a faction in a race group and
        ' one ahead of the groups alike.
        For Each masked In {({Text(member).ToUpper, CStr(member("id"))}), ({Text(raceless).ToUpper, CStr(raceless("id"))}), ({"id=" & CStr(raceless("id")), CStr(raceless("id"))})}
            list.SetFilter(masked(0))
            Dim shown As List(Of String) = list.Ids()
            Assert.Contains(masked(1), shown)
            Assert.True(shown.Count < all.Count, masked(0))
        Next

        list.SetFilter("")
        Assert.Equal(all, list.Ids())
    End Sub

    <Fact>
    Public Sub FactionListCentresTheSelectedFactionWhateverTheScroll()
        Using panel As New Panel With {.Width = 300, .Height = uiSIZE_GROUP_HEIGHT * 3}
            Dim scroll As New myVScrollBar
            Dim list As New page_FactionList(panel, scroll, Nothing)
            list.SetSelection("alliance")
            Dim centred As Integer = scroll.Value
            Assert.InRange(centred, 1, scroll.Maximum - 1)
            ' Selected again from the bottom of the list, as a click on a relation does.
            scroll.Value = scroll.Maximum
            list.SetSelection("alliance")
            Assert.Equal(centred, scroll.Value)
        End Using
    End Sub

    ''' <summary>The faction page on a panel, with the ids it draws open to the tests.</summary>
    Private Class FactionProperties : Inherits page_FactionProperties
        Public Sub New(panel As Panel)
            MyBase.New(panel, Nothing)
        End Sub
        Public Function Shown() As List(Of String)
            Return mTrackedItems.Cast(Of uiTRACKED_ITEM).Where(Function(t) t.Style = uiSTYLES_TRACKED_ITEM.ClipboardText).Select(Function(t) CStr(t.Tag)).ToList
        End Function
    End Class

    <Fact>
    Public Sub FactionPageShowsAFactionWithoutRelations()
        Dim faction As New xml_node("faction")
        faction("id") = "ownerless"
        Using panel As New Panel With {.Width = 600, .Height = 1000}
            Dim page As New FactionProperties(panel)
            page.Faction = faction
            Assert.Contains("ownerless", page.Shown())
        End Using
    End Sub

    <Fact>
    Public Sub FilteringOpensTheGroupsAndAnEmptyFilterClosesThemAgain()
        Using panel As New Panel With {.Width = 400, .Height = 600}
            Dim list As New TerraformingList(panel)
            list.Update()
            Dim group As uiGROUP = list.FirstGroup()
            Assert.True(group.Collapsed)

            list.SetFilter(Text(group.Items(1)))
            Assert.False(list.Group(group.Id).Collapsed)

            list.SetFilter("")
            Assert.True(list.Group(group.Id).Collapsed)
        End Using
    End Sub

    ''' <summary>
    ''' The terraforming project page on a panel, with the texts of its value columns open: drawn in
    ''' columns narrower than any text, each column keeps its whole text as its tip.
    ''' </summary>
    Private Class TerraformingProperties : Inherits page_TerraformingProperties
        Public Sub New(panel As Panel, scroll As myVScrollBar)
            MyBase.New(panel, scroll)
        End Sub
        Public Function Columns() As List(Of String)
            Return mTrackedItems.Cast(Of uiTRACKED_ITEM).Where(Function(t) t.Style = uiSTYLES_TRACKED_ITEM.GroupColumn).Select(Function(t) t.Tip).ToList
        End Function
    End Class

    ''' <summary>A project node with one section of child nodes, each with the given attributes.</summary>
    Private Shared Function NewProject(section As String, ParamArray children As String()()) As xml_node
        Dim node As New xml_node("project")
        node("id") = "test_project"
        node("name") = "test project"
        node.Nodes.Add(New xml_node(section))
        For Each attributes In children
            Dim child As New xml_node(attributes(0))
            For n = 1 To attributes.Length - 1 Step 2
                child(attributes(n)) = attributes(n + 1)
            Next
            CType(node(section), xml_node).Nodes.Add(child)
        Next
        Return node
    End Function

    <Fact>
    Public Sub TerraformingResourcesBelowTheirPriceShowTheBaseAmountsAndTheTotalOfEveryRow()
        ' Base cost 10 x 22 + 20 x 60 + 5 x 180 + 50 x 40 + 10 x 70 = 5 020, above the price asked.
        Dim resources As xml_node = NewProject("resources", {"ware", "ware", "energycells", "amount", "10"}, {"ware", "ware", "ore", "amount", "20"},
                                            {"ware", "ware", "refinedmetals", "amount", "5"}, {"ware", "ware", "foodrations", "amount", "50"}, {"ware", "ware", "medicalsupplies", "amount", "10"})
        resources("resources")("price") = 1000
        Dim saved As Single = uiColumnWidthFactor
        uiColumnWidthFactor = 0.01
        Try
            Using panel As New Panel With {.Width = 600, .Height = uiSIZE_GROUP_HEIGHT * 3}
                Dim scroll As New myVScrollBar
                Dim page As New TerraformingProperties(panel, scroll)
                page.Project = resources
                Dim credits As String = " " & Languages.GetText("{1001,101}").Trim
                Assert.Contains("10", page.Columns())
                Assert.Contains("220" & credits, page.Columns())
                ' Scrolled down to the total, the first rows are above the view.
                scroll.Value = scroll.Maximum
                Assert.DoesNotContain("220" & credits, page.Columns())
                Assert.Contains("5 020" & credits, page.Columns())
            End Using
        Finally
            uiColumnWidthFactor = saved
        End Try
    End Sub

    <Fact>
    Public Sub TerraformingProjectRemovingAnUnknownProjectListsOnlyTheKnownOne()
        Dim heights As New List(Of Integer)
        For Each removing In {NewProject("removedprojects", {"project", "id", "atmo_heating"}),
                              NewProject("removedprojects", {"project", "id", "no_such_project"}, {"project", "id", "atmo_heating"})}
            Using panel As New Panel With {.Width = 600, .Height = uiSIZE_GROUP_HEIGHT * 2}
                Dim scroll As New myVScrollBar
                Dim page As New TerraformingProperties(panel, scroll)
                page.Project = removing
                heights.Add(scroll.Maximum)
            End Using
        Next
        Assert.NotEqual(0, heights(0))
        Assert.Equal(heights(0), heights(1))
    End Sub

    <Fact>
    Public Sub TerraformingConditionOnAStatWithRangesShowsNoNumberOfTheConditionAbove()
        ' A stat with two ranges; the stub's temperature has none and shows its lower bound.
        Dim stat As New xml_node("stat")
        stat("id") = "test_stat"
        stat("name") = "test stat"
        For state = 1 To 2
            Dim range As New xml_node("range")
            range("state") = state
            range("end") = state * 2
            stat.Nodes.Add(range)
        Next
        Dim stats As Collection = CType(Terraforming("stats"), xml_node).Nodes
        stats.Add(stat, "test_stat")
        Dim saved As Single = uiColumnWidthFactor
        uiColumnWidthFactor = 0.01
        Try
            Dim conditions As xml_node = NewProject("conditions", {"condition", "stat", "temperature", "minvalue", "3"}, {"condition", "stat", "test_stat", "min", "1", "max", "2"})
            Using panel As New Panel With {.Width = 600, .Height = 400}
                Dim page As New TerraformingProperties(panel, New myVScrollBar)
                page.Project = conditions
                Assert.Equal({"3"}, page.Columns())
            End Using
        Finally
            uiColumnWidthFactor = saved
            stats.Remove("test_stat")
        End Try
    End Sub

    <Fact>
    Public Sub MilitaryListsWeaponsUnderTheirGroupAndKeepsItsFilterOnUpdate()
        Const weapon As String = "weapons_small/weapon_arg_s_pulse_01_mk1_macro"
        Dim list As New MilitaryList
        list.Update()
        Assert.Contains(weapon, list.Listed())
        ' The launcher and its missile under their groups, which the columns editor fills from.
        Assert.Contains("launchers_small/weapon_gen_s_dumbfire_01_mk1_macro", list.Listed())
        Assert.Contains("missiles/missile_dumbfire_light_mk1_macro", list.Listed())

        list.SetFilter("no such weapon")
        Assert.Empty(list.Listed())
        ' The sort box updates every page; the filter still in the box stays applied.
        list.Update()
        Assert.Empty(list.Listed())

        list.SetFilter("")
        Assert.Contains(weapon, list.Listed())
    End Sub

    <Fact>
    Public Sub EquipModsListDropsItsFilterWhenAModIsSelected()
        Using box As New TextBox
            Dim list As New EquipModsList(box)
            list.SetFilter("no such modification")
            list.SetSelection("mod_weapon_damage_01_mk1")
            list.Update()
            Assert.NotNull(list.Groups())
        End Using
    End Sub

    <Fact>
    Public Sub AWareClickedInTheListShowsItsResourcesOnThePropertiesPage()
        Const wareId As String = "refinedmetals"
        Dim ware As xml_node = module_ware.GetWare(wareId)
        Dim productions As Collection = ware.GetNodes("production", True)
        Dim resources As List(Of String) = productions.Cast(Of xml_node) _
            .Where(Function(p) p("primary") IsNot Nothing) _
            .SelectMany(Function(p) CType(p("primary"), xml_node).Nodes.Cast(Of xml_node)) _
            .Select(Function(r) CStr(r("ware"))).Distinct.ToList
        Assert.NotEmpty(resources)

        Using listPanel As New Panel With {.Width = 400, .Height = 600}, propertiesPanel As New Panel With {.Width = 600, .Height = 3000}
            Dim list As New WareList(listPanel, New myVScrollBar)
            Dim properties As New WareProperties(propertiesPanel)
            ' Joined as Form_Main joins the ware list to the properties page.
            AddHandler list.ItemClicked, Sub(item As Object)
                                             list.Ware = item
                                             properties.Ware = item
                                         End Sub
            list.SetSelection(wareId)
            list.ClickOn(wareId)

            Assert.Equal(wareId, CStr(properties.Ware("id")))
            For Each resource In resources
                Assert.Contains(resource, properties.Links())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub XmlViewerShowsTheNodeItsAttributesAndItsChildren()
        Dim ware As xml_node = module_ware.GetWare("refinedmetals")
        Using panel As New Panel With {.Width = 800, .Height = 3000}
            Dim viewer As New XMLViewer(panel)
            viewer.Item = ware

            Dim shown As List(Of String) = viewer.Shown()
            Assert.Contains(ware.Name, shown)
            For Each attribute As xml_attribute In ware.Attributes
                Assert.Contains(attribute.Name, shown)
                If TypeOf attribute.Value Is String Then Assert.Contains(CStr(attribute.Value), shown)
            Next
            For Each child As xml_node In ware.Nodes
                Assert.Contains(child.Name, shown)
            Next
        End Using
    End Sub

End Class
