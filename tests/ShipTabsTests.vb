''' <summary>
''' The Ships tab on the stub game folder: the ship list's filter and sort, a value of the ship
''' properties page, and an engine and a shield change made through their drop-down lists.
''' </summary>
Public Class ShipTabsTests
    Implements IClassFixture(Of StubGame)

    Private Const Fighter As String = "ship_arg_s_fighter_01_a_macro"

    ''' <summary>
    ''' The ship list as Form_Main builds it, with its groups and its filter hook open to the tests.
    ''' </summary>
    Private Class ShipList : Inherits page_ShipList
        Public Sub New()
            MyBase.New(Nothing, Nothing, Nothing)
        End Sub
        Public Sub SetFilter(mask As String)
            Filtering(mask)
        End Sub
        ''' <summary>Macro names of the listed ships, group by group, in list order.</summary>
        Public Function Listed() As List(Of String)
            Dim result As New List(Of String)
            For Each group As uiGROUP In mGroups
                For Each ship As xml_node In group.Items
                    result.Add(ship("name"))
                Next
            Next
            Return result
        End Function
    End Class

    ''' <summary>
    ''' The ship properties page on a panel, with its tracked items and drop-list hooks open to the
    ''' tests, as ui_Page_Template's mouse click reaches them.
    ''' </summary>
    Private Class ShipProperties : Inherits page_ShipProperties
        Public Sub New(panel As Panel)
            MyBase.New(panel, Nothing)
        End Sub
        ''' <summary>The node of the first drop list whose attribute has the value.</summary>
        Public Function PartList(attribute As String, value As String) As xml_node
            For Each item As uiTRACKED_ITEM In mTrackedItems
                If TypeOf item.Tag Is xml_node AndAlso item.Tag(attribute) = value Then Return item.Tag
            Next
            Return Nothing
        End Function
        Public Function Choices(list As xml_node) As Collection
            Dim index As Integer = 0
            SetDropListItem(list, index)
            Return mDropListItems
        End Function
        Public Sub Choose(item As xml_node)
            DropListSelectChanged(item, 0)
        End Sub
    End Class

    ''' <summary>The ship comparison page on a panel, with the tips of its tracked items open to the tests.</summary>
    Private Class Comparison : Inherits page_ShipComparison
        Public Sub New(panel As Panel)
            MyBase.New(panel, Nothing)
        End Sub
        Public Function Tips() As List(Of String)
            Return mTrackedItems.Cast(Of uiTRACKED_ITEM).Select(Function(item) item.Tip).ToList
        End Function
    End Class

    Private Shared Function Speed(page As page_ShipProperties) As Integer
        Return CInt(page.Ship("statistics.speed"))
    End Function

    <Fact>
    Public Sub FilterNarrowsTheListAndAnEmptyFilterShowsAll()
        Dim list As New ShipList
        Dim all As List(Of String) = list.Listed()
        Assert.True(all.Count >= 3)

        list.SetFilter(Languages.GetText(CStr(module_ship.Ships(Fighter)("properties.identification.name"))))
        Assert.Equal({Fighter}, list.Listed())

        list.SetFilter("")
        Assert.Equal(all, list.Listed())
    End Sub

    <Fact>
    Public Sub SortOrdersShipsWithinAClassByNameOrById()
        Dim saved As uiSortMethods = uiSORT_METHOD
        Try
            uiSORT_METHOD = uiSortMethods.Id
            Dim byId As List(Of String) = New ShipList().Listed()
            uiSORT_METHOD = uiSortMethods.Name
            Dim byName As List(Of String) = New ShipList().Listed()

            Dim small As List(Of String) = byId.Where(Function(macro) module_ship.Ships(macro)("class") = "ship_s").ToList
            Assert.Equal(small.OrderBy(Function(macro) macro, StringComparer.Ordinal), small)
            Dim names As List(Of String) = byName.Where(Function(macro) module_ship.Ships(macro)("class") = "ship_s").Select(Function(macro) CStr(Languages.GetText(CStr(module_ship.Ships(macro)("properties.identification.name"))))).ToList
            Assert.Equal(names.OrderBy(Function(name) name, StringComparer.Ordinal), names)
            Assert.NotEqual(byId, byName)
        Finally
            uiSORT_METHOD = saved
        End Try
    End Sub

    <Fact>
    Public Sub ShownShipGetsItsBestEngineAndItsSpeed()
        Using panel As New Panel With {.Size = New Size(600, 4000)}
            Dim page As New ShipProperties(panel)
            page.Ship = module_ship.Ships(Fighter)
            Dim connections As xml_node = page.Ship("connections")
            Dim engines = connections.Nodes.Cast(Of xml_node).Where(Function(c) CStr(c("tags")).Contains("engine")).ToList
            Assert.Equal(2, engines.Count)
            Assert.All(engines, Sub(c) Assert.Equal("engine_arg_s_allround_01_mk1_macro", c("macro.ref")))
            Assert.Equal(StubGame.FighterSpeed, Speed(page))
        End Using
    End Sub

    <Fact>
    Public Sub ChangingTheEngineRefitsEveryEngineSlotAndTheSpeed()
        Using panel As New Panel With {.Size = New Size(600, 4000)}
            Dim page As New ShipProperties(panel)
            page.Ship = module_ship.Ships(Fighter)
            Dim list As xml_node = page.PartList("tag", "engines")
            Assert.NotNull(list)
            Dim other As xml_node = page.Choices(list).Cast(Of xml_node).Single(Function(engine) engine("name") <> list("name"))

            page.Choose(other)

            For Each connection As xml_node In page.Ship("connections").Nodes
                If CStr(connection("tags")).Contains("engine") Then Assert.Equal(other("name"), connection("macro.ref"))
            Next
            ' Speed is thrust over drag, so it follows the new engine's thrust.
            Assert.Equal(CInt(StubGame.FighterSpeed * CSng(other("properties.thrust.forward")) / CSng(list("properties.thrust.forward"))), Speed(page))
        End Using
    End Sub

    <Fact>
    Public Sub ShieldListOffersTheShieldsOfTheSlotAndFittingOneSetsTheShieldFigure()
        Using panel As New Panel With {.Size = New Size(600, 4000)}
            Dim page As New ShipProperties(panel)
            page.Ship = module_ship.Ships(Fighter)
            Dim fitted As Integer = CInt(page.Ship("statistics.shield"))
            Assert.True(fitted > 0)
            ' The list's kind, as the drop list's click writes it before asking for the items.
            Dim list As xml_node = page.PartList("class", "shieldgenerator")
            list("tag") = "shields"
            Dim shields As Collection = page.Choices(list)
            Assert.Equal({"shield_arg_s_standard_01_mk1_macro"}, shields.Cast(Of xml_node).Select(Function(s) CStr(s("name"))))

            ' Emptied through the list's "Empty" row, then fitted again from the list.
            Dim empty As New xml_node("macro")
            empty("tag") = "shields"
            empty("connection") = list("connection")
            empty("class") = "empty"
            page.Choose(empty)
            Assert.Equal(0, CInt(page.Ship("statistics.shield")))
            page.Choose(shields(1))
            Assert.Equal(fitted, CInt(page.Ship("statistics.shield")))
        End Using
    End Sub

    <Fact>
    Public Sub ComparedShipsWithoutHullStatisticsAreScaledToTheLargestHull()
        Using panel As New Panel With {.Size = New Size(600, 4000)}
            Dim page As New Comparison(panel)
            ' Ships as the properties page prepares them, before its chassis group has been painted.
            page.SetShip(module_ship.PrepareShip(module_ship.Ships(Fighter)))
            page.SetShip(module_ship.PrepareShip(module_ship.Ships("ship_arg_s_heavyfighter_01_a_macro")))
            ' Each hull bar carries the maximum, 5000 of the heavy fighter, as its tip.
            Dim tip As String = Languages.GetText("{1001,19}: ") & (Format(5000, "### ### ### ### ##0.#").Trim & " " & Languages.GetText("{1001,118}")).Trim
            Assert.Equal(2, page.Tips().Where(Function(t) t = tip).Count)
        End Using
    End Sub

End Class
