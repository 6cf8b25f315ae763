Imports System.Reflection

''' <summary>
''' The Map tab on the stub game folder: the galaxy the map loader builds, where the map page places
''' and scales the sectors and how the wheel and a drag move them, what hovering and clicking show, a
''' station being relocated, and what the map search matches.
''' </summary>
Public Class MapTests
    Implements IClassFixture(Of StubGame)

    ''' <summary>The map's panel on a shown form, with mouse events the tests raise as a user would.</summary>
    Private Class MapPanel : Inherits Panel
        Private ReadOnly mForm As New Form With {.Width = 1100, .Height = 800}
        Public Sub New()
            Width = 1000
            Height = 700
            mForm.Controls.Add(Me)
            mForm.Show()
        End Sub
        Public Sub Wheel(at As Point, delta As Integer)
            OnMouseWheel(New MouseEventArgs(MouseButtons.None, 0, at.X, at.Y, delta))
        End Sub
        Public Sub Hover(at As Point)
            OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, at.X, at.Y, 0))
        End Sub
        Public Sub Click(at As Point)
            Hover(at)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0))
            OnMouseClick(New MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0))
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0))
        End Sub
        Public Sub Drag(from As Point, [to] As Point)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, from.X, from.Y, 0))
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, from.X, from.Y, 0))
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, [to].X, [to].Y, 0))
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, [to].X, [to].Y, 0))
        End Sub
        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            If disposing Then mForm.Dispose()
        End Sub
    End Class

    ''' <summary>The map page showing the stub galaxy, with its tracked items open to the tests.</summary>
    Private Class MapPage : Inherits page_Map
        Public Sub New(panel As Panel)
            MyBase.New(panel, New myVScrollBar, Nothing)
            Item = module_map.Galaxy
        End Sub
        Public Function TrackedItem(tag As Object) As uiTRACKED_ITEM
            For Each item As uiTRACKED_ITEM In mTrackedItems
                If tag.Equals(item.Tag) Then Return item
            Next
            Return Nothing
        End Function
    End Class

    Private Shared Function Sector(name As String, Optional universe As xml_node = Nothing) As xml_node
        For Each cluster As xml_node In If(universe, module_map.Galaxy)("connections.clusters").Nodes
            For Each s As xml_node In cluster("connections.sectors").Nodes
                If module_map.GetSectorName(s) = name Then Return s
            Next
        Next
        Return Nothing
    End Function

    Private Shared Function Stations(sector As xml_node) As List(Of xml_node)
        Dim result As New List(Of xml_node)
        For Each zone As xml_node In sector("connections.zones").Nodes
            If zone("connections.stations") Is Nothing Then Continue For
            For Each station As xml_node In zone("connections.stations").Nodes
                result.Add(station)
            Next
        Next
        Return result
    End Function

    ''' <summary>The station counts the map's tooltips show for the sectors, then for the universe.</summary>
    Private Shared Function StationCounts(universe As xml_node, ParamArray sectors() As xml_node) As Integer()
        Dim result As New List(Of Integer)
        For Each s As xml_node In sectors
            module_map.GetSectorExclamations(s, False, Nothing)
            result.Add(CInt(s("analyzer.stations.count")))
        Next
        module_map.GetGalaxyExclamations(universe, False, Nothing)
        result.Add(CInt(universe("analyzer.stations.count")))
        Return result.ToArray
    End Function

    Private Shared Function MapPoint(sector As xml_node) As Point
        Return New Point(CInt(sector("map.x")), CInt(sector("map.y")))
    End Function

    <Fact>
    Public Sub LoadsTheStubGalaxy()
        Dim alpha As xml_node = Sector("Alpha Sector"), beta As xml_node = Sector("Beta Sector"), gamma As xml_node = Sector("Gamma Sector")
        Assert.Equal(2, module_map.Galaxy("connections.clusters").Nodes.Count)
        Assert.Same(alpha("parent"), beta("parent"))
        Assert.NotSame(alpha("parent"), gamma("parent"))
        Assert.Equal(5, module_map.map_Defaults.Count)
        Assert.Equal(1.2F, CType(module_map.map_Defaults("Cluster_01_Sector001_macro"), map_Default).Sunlight)

        ' The jump gate pair joins Alpha and Gamma both ways (gate > zone > sector).
        Dim gate As xml_node = Nothing
        For Each zone As xml_node In alpha("connections.zones").Nodes
            If zone("connections.gates") IsNot Nothing Then gate = zone("connections.gates").Nodes(1)
        Next
        Assert.Equal("gate", gate("class"))
        Assert.Same(gamma, gate("destination")("parent")("parent"))
        Assert.Same(gate, gate("destination")("destination"))
        Assert.True(module_map.MapGlobal.Jumpgates.Contains(gate("name")))

        ' The first cluster's sector highway runs from a zone of Alpha to a zone of Beta, and Alpha
        ' keeps the shape of its zone highway.
        Dim highway As xml_node = CType(alpha("parent"), xml_node)("connections.sechighways").Nodes(1)
        Assert.Same(alpha, highway("entrypoint.destination")("parent"))
        Assert.Same(beta, highway("exitpoint.destination")("parent"))
        Assert.Equal("splinetube", module_map.MapGlobal.Zonehighways(alpha("connections.zonehighways").Nodes(1)("name"))("boundaries.boundary.class"))

        ' The god stations stand in their sectors and claim them: a trading station built from its
        ' faction's plan in Alpha, a defence station from its macro in Gamma.
        Dim trading As xml_node = Stations(alpha).Single
        Assert.Equal("tradestation", trading("tag"))
        Assert.NotEmpty(trading("connections").Nodes)
        Assert.Equal(trading("owner"), alpha("owner"))
        Assert.Equal("defence", Stations(gamma).Single()("tag"))
        Assert.Equal(Stations(gamma).Single()("owner"), gamma("owner"))
        Assert.Empty(Stations(beta))
    End Sub

    <Fact>
    Public Sub ACylinderRegionAtASectorsEdgeTouchesItAndAnEmptyZoneIsCloned()
        ' A cylinder of radius 100 km centred 60 km west of the sector's edge (at x -1040 km)
        ' reaches 40 km into the sector in the top and the side views alike.
        Dim sector As xml_node = parse_xml_data("<sector><offset><position x=""0"" y=""0"" z=""0""/></offset></sector>", New xml_rules("sector"))(1)
        Dim region As xml_node = parse_xml_data("<region><offset><position x=""-1100000"" y=""0"" z=""0""/></offset>" &
                                                "<boundary class=""cylinder""><size r=""100000"" linear=""50000""/></boundary></region>", New xml_rules("region"))(1)
        Assert.True(module_map.SectorIntersectRegion(sector, region))

        ' A zone that holds nothing has no connections; its copy gets an empty stations list.
        Dim universe As xml_node = parse_xml_data("<galaxy><connections><clusters><cluster><connections><sectors><sector><connections><zones><zone/>" &
                                                  "</zones></connections></sector></sectors></connections></cluster></clusters></connections></galaxy>", New xml_rules("galaxy"))(1)
        Dim copy As xml_node = module_map.CloneGalaxy(universe, 0, False)
        Assert.Empty(copy("connections.clusters.cluster.connections.sectors.sector.connections.zones.zone.connections.stations").Nodes)
    End Sub

    <Fact>
    Public Sub PlacesSectorsAndZoomsAndPans()
        Using panel As New MapPanel
            Dim page As New MapPage(panel)
            Dim alpha As xml_node = Sector("Alpha Sector"), beta As xml_node = Sector("Beta Sector"), gamma As xml_node = Sector("Gamma Sector")
            For Each s As xml_node In {alpha, beta, gamma}
                Assert.True(panel.ClientRectangle.IntersectsWith(CType(s("map.rectPaint"), Rectangle)))
            Next

            ' Clusters follow their galaxy offsets with z up the screen; a lone sector takes its
            ' cluster's point; of two sectors, the one lying east and north (Beta) goes right and up.
            Assert.Equal(CSng(gamma("parent")("map.x")), CSng(gamma("map.x")))
            Assert.True(gamma("map.x") > alpha("map.x") AndAlso gamma("map.y") > alpha("map.y"))
            Assert.True(beta("map.x") > alpha("map.x") AndAlso beta("map.y") < alpha("map.y"))

            ' A sector's scale fits the box around its contents, widened by 25000 on each side, into
            ' its rectangle: Beta holds its highway's end zone at (20000, 10000) and an object 8000 east
            ' and 6000 south of it.
            Assert.Equal(New Size(58000, 56000), CType(beta("map.size"), Size))
            Dim rect As Rectangle = beta("map.rectPaint")
            Assert.Equal(Math.Max(58000 / rect.Width, 56000 / rect.Height), CDbl(beta("map.scale")), 2)

            ' The wheel zooms in around the pointer: Alpha stays under it while Gamma moves away.
            Dim at As Point = MapPoint(alpha)
            Dim apart As Integer = MapPoint(gamma).X - at.X
            panel.Wheel(at, 120)
            Assert.InRange(MapPoint(alpha).X, at.X - 2, at.X + 2)
            Assert.InRange(MapPoint(alpha).Y, at.Y - 2, at.Y + 2)
            Assert.True(MapPoint(gamma).X - MapPoint(alpha).X > apart)

            ' A drag moves the map with the pointer.
            Dim before As Point = MapPoint(gamma)
            panel.Drag(New Point(500, 350), New Point(530, 330))
            Assert.Equal(New Point(before.X + 30, before.Y - 20), MapPoint(gamma))
        End Using
    End Sub

    <Fact>
    Public Sub TheMapDrawsAgainAfterItsPanelHadNoHeightAndAGalaxyOfOneClusterOpens()
        ' A minimised window leaves the panel no height, so no frame can be buffered; once it is
        ' back, a drag still moves the map.
        Using panel As New MapPanel
            Dim page As New MapPage(panel)
            Dim gamma As xml_node = Sector("Gamma Sector")
            panel.Height = 0
            panel.Drag(New Point(500, 350), New Point(530, 330))
            panel.Height = 700
            Dim before As Point = MapPoint(gamma)
            panel.Drag(New Point(500, 350), New Point(530, 330))
            Assert.Equal(New Point(before.X + 30, before.Y - 20), MapPoint(gamma))

            ' A galaxy of a single cluster has no extent to fit; it opens all the same.
            Dim universe As xml_node = module_map.CloneGalaxy(module_map.Galaxy)
            universe.RemoveSubNodes({"map"})
            universe("connections.clusters").Nodes.Remove(2)
            page.Item = universe
        End Using
    End Sub

    <Fact>
    Public Sub HoverShowsASectorsInfoAndAClickedStationFillsTheInfoPanel()
        Using panel As New MapPanel
            Dim page As New MapPage(panel)
            Dim alpha As xml_node = Sector("Alpha Sector")

            panel.Hover(MapPoint(alpha))
            Dim tip As Object = page.TrackedItem(alpha).ToolTip.Tag
            Dim rows As Collection = If(TypeOf tip Is Object(), tip(0), tip)
            Assert.Equal("Alpha Sector", CType(rows(1), ui_draw.ToolTipInfoString).Caption)
            Assert.True(rows.Count > 1)

            ' A sector opens full size; its station is then drawn as an item of its own, and a click
            ' on it shows the station in the info panel, whose code line copies the station's id.
            page.ShowSector(alpha, True)
            Dim station As xml_node = Stations(alpha).Single
            Dim icon As Rectangle = page.TrackedItem(station).TrackRect
            Assert.Null(page.TrackedItem(station("id")))
            panel.Click(New Point(icon.X + icon.Width \ 2, icon.Y + icon.Height \ 2))
            Assert.Equal(uiSTYLES_TRACKED_ITEM.ClipboardText, page.TrackedItem(station("id")).Style)
        End Using
    End Sub

    <Fact>
    Public Sub AnImportedShipIsHoveredAndClickedIntoTheInfoPanel()
        ' The stub savegame, gzip-compressed as the game writes it, imported into a complex.
        Dim file As String = StubGame.Compressed(IO.File.ReadAllText(StubGame.SaveXml))
        Dim status As main.OperationStatus
        Dim universe As xml_node = New GameImporter_Ships().ReadSaveGame(file, status, 4)
        Dim complex As xml_node = module_complex.ComplexClone(module_complex.ComplexDefaults("complex"))
        universe.Name = "universe"
        universe("complex") = complex("key")
        complex.Nodes.Add(universe, "universe", complex.Nodes.Count)
        Complexes.Add(complex, complex("key"))

        Using panel As New MapPanel
            Try
                Dim page As New MapPage(panel)
                page.Item = universe
                ' The argon fighter in Alpha; its savegame id [0x60] holds only digits, which the
                ' node reads back as a number.
                Dim ship As xml_node = StubGame.Ships(universe)("60")
                page.ShowSector(ship("parent")("parent"), True)

                ' Hovered, it has its tooltip; clicked, it fills the info panel, whose id line copies.
                Dim icon As Rectangle = page.TrackedItem(ship).TrackRect
                panel.Click(New Point(icon.X + icon.Width \ 2, icon.Y + icon.Height \ 2))
                Assert.Equal(uiSTYLES_TRACKED_ITEM.ClipboardText, page.TrackedItem(ship("id")).Style)
            Finally
                Complexes.Remove(complex("key"))
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ClickingASectorPlacesTheRelocatedStationAtThatPoint()
        ' A new complex's station, which its relocation button hands to the main window's own map.
        Dim window As Form_Main = StubGame.Window
        Dim complex As xml_node = module_complex.ComplexClone(module_complex.ComplexDefaults("complex"))
        module_complex.Complexes.Add(complex, complex("key"))
        Dim station As xml_node = module_complex.ComplexAddNewStation(complex)
        module_Station.StationAddConnection(station, "prod_gen_energycells_macro")
        GetType(Form_Main).GetMethod("SetActiveComplex", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {complex, False, Nothing, True})
        Dim button As MethodInfo = GetType(Form_Main).GetMethod("mComplexList_ButtonClicked", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim map As page_Map = GetType(Form_Main).GetProperty("mMap", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(window)
        Dim universe As xml_node = complex("universe")
        Dim alpha As xml_node = Sector("Alpha Sector", universe), beta As xml_node = Sector("Beta Sector", universe)
        ' Only a planned (virtual) station can be relocated, not Alpha's trading station.
        map.RelocatedStation = Stations(alpha).Single
        Assert.Null(map.RelocatedStation)
        ' The tooltips count Alpha's and Gamma's stations (Alpha, Beta, galaxy) and keep the counts.
        Assert.Equal({1, 0, 2}, StationCounts(universe, alpha, beta))
        button.Invoke(window, {"button_relocation", station, MouseButtons.Left})
        map.ShowSector(alpha, True)

        Dim at As Point = MapPoint(alpha)
        at.Offset(40, -30)
        Dim box As RectangleF = alpha("map.sizeRect")
        Dim unit As Single = alpha("map.scale") * alpha("map.rk")
        Try
            For Each handler As String In {"OnMouseMove", "OnMouseDown", "OnMouseClick", "OnMouseUp"}
                GetType(Control).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(map.Container, {New MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0)})
            Next

            ' The station now stands in a zone of its own in Alpha, at the clicked point in sector
            ' units around the centre of the sector's box (z up the screen); the relocation ended,
            ' and the map counts it in Alpha and in the galaxy.
            Dim zone As xml_node = station("parent")
            Assert.Same(alpha, zone("parent"))
            Assert.Contains(zone, CType(alpha("connections.zones"), xml_node).Nodes.Cast(Of xml_node))
            Assert.Equal(box.X + box.Width / 2 + 40 * unit, CSng(zone("offset.position.x")), 0)
            Assert.Equal(box.Y + box.Height / 2 + 30 * unit, CSng(zone("offset.position.z")), 0)
            Assert.Null(map.RelocatedStation)
            Assert.Equal({2, 0, 3}, StationCounts(universe, alpha, beta))
            ' Its energy cells module makes 6000 an hour at full sunlight, Alpha's 120% gives 7200.
            Assert.Equal(7200.0, CDbl(module_complex.ComplexBalance(complex, ui_draw.uiSortMethods.None, 3600)("energycells")("amount")))

            ' Relocated once more, into Beta, it leaves that zone, which goes with it.
            button.Invoke(window, {"button_relocation", station, MouseButtons.Left})
            map.ShowSector(beta, True)
            For Each handler As String In {"OnMouseMove", "OnMouseDown", "OnMouseClick", "OnMouseUp"}
                GetType(Control).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(map.Container, {New MouseEventArgs(MouseButtons.Left, 1, MapPoint(beta).X, MapPoint(beta).Y, 0)})
            Next
            Assert.DoesNotContain(zone, CType(alpha("connections.zones"), xml_node).Nodes.Cast(Of xml_node))
            zone = station("parent")
            Assert.Same(beta, zone("parent"))
            Assert.Equal({1, 1, 3}, StationCounts(universe, alpha, beta))
            Assert.Equal(5400.0, CDbl(module_complex.ComplexBalance(complex, ui_draw.uiSortMethods.None, 3600)("energycells")("amount")))

            ' Its remove button takes it, and its zone, out of Beta and the complex.
            button.Invoke(window, {"button_remove", station, MouseButtons.Left})
            Assert.DoesNotContain(zone, CType(beta("connections.zones"), xml_node).Nodes.Cast(Of xml_node))
            Assert.Empty(module_complex.GetPlayerStations(complex))
            Assert.Equal({1, 0, 2}, StationCounts(universe, alpha, beta))
        Finally
            module_complex.Complexes.Remove(complex("key"))
            map.Item = module_map.Galaxy
        End Try
    End Sub

    <Fact>
    Public Sub SearchFindsStationsByNameAndAnEmptySearchMatchesAll()
        Dim alpha As xml_node = Sector("Alpha Sector"), gamma As xml_node = Sector("Gamma Sector")
        Dim trading As xml_node = Stations(alpha).Single, defence As xml_node = Stations(gamma).Single
        Try
            module_map.GalaxyUpdateSearchParams(module_map.Galaxy, "Trading")
            Assert.Equal(1, CInt(alpha("map.search.count")))
            Assert.Equal(0, CInt(gamma("map.search.count")))
            Assert.Equal(1, CInt(trading("map.search.enabled")))
            Assert.Equal(0, CInt(defence("map.search.enabled")))
            ' The match is on the name as written.
            module_map.GalaxyUpdateSearchParams(module_map.Galaxy, "trading")
            Assert.Equal(0, CInt(alpha("map.search.count")))

            ' The galaxy tooltip counts the matches and lists the sectors that have them.
            Dim rows As Collection = module_map.GetGalaxySearchExclamation(module_map.Galaxy, "Trading")
            Assert.Equal(2, rows.Count)
            Assert.Equal("1", CType(rows(1), ui_draw.ToolTipInfoString).Status)
            Assert.Equal("Alpha Sector", CType(rows(2), ui_draw.ToolTipInfoString).Caption)

            ' An empty mask matches every name.
            module_map.GalaxyUpdateSearchParams(module_map.Galaxy, "")
            Assert.Equal(1, CInt(trading("map.search.enabled")))
            Assert.Equal(1, CInt(defence("map.search.enabled")))
        Finally
            module_map.GalaxyUpdateSearchParams(module_map.Galaxy, "")
        End Try

        ' On the map a sector with matches gets a sign; a blank search text cannot be switched on.
        Using panel As New MapPanel
            Dim page As New MapPage(panel)
            page.SearchMask = "Trading"
            page.SearchEnabled = True
            Assert.Equal(ui_draw.uiSTYLES_STATE_ICON.BalancePlus, CType(alpha("map.sign"), ui_draw.uiSTYLES_STATE_ICON))
            Assert.NotEqual(ui_draw.uiSTYLES_STATE_ICON.BalancePlus, CType(gamma("map.sign"), ui_draw.uiSTYLES_STATE_ICON))
            page.SearchEnabled = False
            page.SearchMask = " "
            page.SearchEnabled = True
            Assert.False(page.SearchEnabled)
        End Using
    End Sub

End Class
