''' <summary>
''' The game data layer on the stand-in game folder: the catalog index, macros and components,
''' the texts, and main_Initialize with every loader.
''' </summary>
Public Class DataTests
    Implements IClassFixture(Of StubGame)

    ''' <summary>
    ''' Reads a file of the StubGame folder as text, with the parts joined below the folder in
    ''' order, so a test can compare the catalog reader's bytes with the file they were packed from.
    ''' </summary>
    Private Shared Function Source(ParamArray parts() As String) As String
        Return File.ReadAllText(Path.Combine({StubGame.Folder}.Concat(parts).ToArray))
    End Function

    ''' <summary>
    ''' Names are looked up without the .xml extension, and their case need not match the source
    ''' file's: "t\0001-L049" finds the text written as 0001-l049.xml.
    ''' </summary>
    <Fact>
    Public Sub CatalogsIndexEveryPackedFileAndReadItsBytes()
        ' A file in the middle of the first base catalog, one of the last base catalog, one of the
        ' extension's catalog and a file that is not XML.
        Dim factions As data_File = data.data_GetDataFile("libraries\factions")
        ' A positive offset puts this file after at least one other entry of 01.dat, so the read
        ' below checks that the bytes come from the right position and not from the start of the
        ' storage.
        Assert.True(factions.Offset > 0)
        Assert.EndsWith("01.dat", factions.Storage)
        Assert.Equal(Source("catalogs", "01", "libraries", "factions.xml"), data.data_GetData(factions, True))

        Dim german As data_File = data.data_GetDataFile("t\0001-L049")
        Assert.EndsWith("09.dat", german.Storage)
        Assert.Equal(Source("catalogs", "09", "t", "0001-l049.xml"), data.data_GetData(german, True))

        ' A file of an extension's catalog keeps the extension id in PatchId and only its bare
        ' name in Name, without the extensions prefix.
        Dim diff As data_File = data.data_GetDataFile("extensions\ego_dlc_pirate\libraries\factions")
        Assert.Equal("ego_dlc_pirate", diff.PatchId)
        Assert.Equal("factions", diff.Name)
        Assert.Equal(Source("extensions", "ego_dlc_pirate", "catalogs", "ext_01", "libraries", "factions.xml"), data.data_GetData(diff, True))

        ' A file that is not XML is found by its full path, extension included.
        Assert.True(data.data_FileExist("assets\fx\gui\textures\ships\ship_arg_s_fighter_01_a_macro.dds"))
        Assert.Null(data.data_GetDataFile("libraries\missing"))
        ' Lookups by a prefix return every file under it, and an array of prefixes returns the
        ' files of all of them together: one here, then two.
        Assert.Equal(1, data.data_GetDataFiles("character_macros\").Count)
        Assert.Equal(2, data.data_GetDataFiles({"macros\hab_", "macros\storage_arg_m"}).Count)
    End Sub

    <Fact>
    Public Sub AFolderWithoutCatalogsIsRefused()
        ' A fresh folder under the temp path, so it holds no catalogs at all.
        Dim empty As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName)
        Directory.CreateDirectory(empty)
        Try
            ' data_Index refuses both an empty folder and a folder that does not exist.
            Assert.False(data.data_Index(empty))
            Assert.False(data.data_Index(Path.Combine(empty, "missing")))
            ' A refused index leaves the StubGame index in place, so later tests still find its
            ' files.
            Assert.True(data.data_FileExist("libraries\wares"))
        Finally
            ' A plain Delete without recursion is enough, because nothing was written into the
            ' folder.
            Directory.Delete(empty)
        End Try
    End Sub

    <Fact>
    Public Sub MacrosAreFoundThroughTheIndexAndParsedOnce()
        Dim fighter As xml_node = main.GetMacro("ship_arg_s_fighter_01_a_macro")
        ' Numeric properties come back as Long, so the expected value must be 3000L for Equal to
        ' match both type and value.
        Assert.Equal(3000L, fighter("properties.hull.max"))
        ' The lookup ignores case, and Same shows the parsed node is kept and returned again
        ' rather than parsed a second time.
        Assert.Same(fighter, main.GetMacro("SHIP_ARG_S_FIGHTER_01_A_MACRO"))
        Assert.Null(main.GetMacro("ship_unknown_macro"))
        ' A build module comes as load_Modules left it.
        Assert.Same(module_modules.Buildmodules("hab_arg_s_01_macro"), main.GetMacro("hab_arg_s_01_macro"))

        ' A map file holds many macros under one wildcard entry; the one named is returned.
        Dim sector As xml_node = main.data_Macro_Load("Cluster_01_Sector002_macro", New xml_rules("macro"))
        Assert.Equal("Cluster_01_Sector002_macro", sector("name"))
        ' The returned collection is 1-based; both a wildcard pattern and a single zone name
        ' resolve to the map folder holding them.
        Assert.Equal("maps\xu_ep2_universe\clusters", main.data_GetMacroFiles("cluster_*_macro")(1).Path)
        Assert.Equal("maps\xu_ep2_universe\zones", main.data_GetMacroFiles("Zone001_Cluster_01_Sector002_macro")(1).Path)

        ' A macro of a class that libraries\defaults lists starts from that dataset.
        Dim storage As xml_node = main.data_Macro_Load("storage_arg_m_solid_01_macro", New xml_rules("macro"))
        Assert.Equal(50000L, storage("properties.hull.max"))
        Assert.Equal(10000L, storage("properties.cargo.max"))

        ' A component is loaded by its name without the _macro suffix.
        Dim engine As xml_node = main.data_Component_Load("engine_arg_s_allround_01", New xml_rules("component"))
        Assert.Equal("component engine small platformcollision", engine("connections.connection.tags"))
    End Sub

    <Fact>
    Public Sub ComponentMilitaryGroupsTheSlotsAndCountsThem()
        Dim military As xml_node = main.GetComponentMilitary("prod_gen_refinedmetals")
        ' Each groupNN node holds the group's size type, its turret and shield counts, and one
        ' child per slot.
        Dim group1 As xml_node = military.Nodes("group01")
        Assert.Equal("medium", group1("type"))
        Assert.Equal(2L, group1("turrets_max"))
        Assert.Equal(1L, group1("shields_max"))
        ' Nodes(2) is the second slot, since Collection indexes from 1; the tags of a slot come
        ' back as a string array.
        Assert.Equal("con_turret_02", group1.Nodes(2)("connection"))
        Assert.Equal({"turret", "medium", "standard"}, group1.Nodes(1)("tags"))
        Assert.Equal("large", military.Nodes("group02")("type"))

        Dim statistics As xml_node = military("statistics")
        ' Statistics sums slots across all groups under a size.kind key: medium.turret gives 2,
        ' the two turrets of group01.
        Assert.Equal(2L, statistics.Nodes("medium.turret")("max"))
        Assert.Equal(1L, statistics.Nodes("large.shield")("max"))
        ' GetMilitaryConnectionID builds kind, size and type from the tags.
        Assert.Equal("turret.medium.standard", module_military.GetMilitaryConnectionID(statistics.Nodes("medium.turret")("tags")))
        ' A size other than medium is named once.
        Assert.Equal("shield.large.standard", module_military.GetMilitaryConnectionID(statistics.Nodes("large.shield")("tags")))
        ' A second call returns the same node, so the result is kept per component.
        Assert.Same(military, main.GetComponentMilitary("prod_gen_refinedmetals"))
        ' A component without such slots gives an empty node rather than Nothing.
        Assert.Equal(0, main.GetComponentMilitary("hab_arg_s_01").Nodes.Count)
    End Sub

    <Fact>
    Public Sub TextsResolveInTheCurrentLanguage()
        ' Languages.Current is shared state, so it is saved here and restored in Finally for the
        ' tests that follow.
        Dim saved As String = Languages.Current
        ' A class caption of the ware list and a transport name, from the built-in wares defaults.
        Dim wareNames As Func(Of String) = Function() Languages.GetText(module_ware.GetWareGroups(module_ware.Wares)("1_economy").Tag("name")) & "/" & Languages.GetText(ui_draw.ui_WareTransportName("solid"))
        Try
            Languages.Current = "44"
            Assert.Equal("Energy Cells", Languages.GetText("{20201,101}"))
            Assert.Equal("Economy/Solid", wareNames())
            Assert.Equal("Scale Plate Syndicate", Languages.GetText("{20299,101}"))
            ' An id that no page holds stays as written, while a known id in the same string is
            ' still replaced.
            Assert.Equal("{1001,99999}: Ore", Languages.GetText("{1001,99999}: {20201,201}"))
            ' A part in parentheses is a comment; escaped parentheses stay.
            Assert.Equal("Hull (50%)", Languages.GetText("{1001,1} \(50%\)(comment)"))
            Assert.Null(Languages.GetText(Nothing))

            Languages.Current = "49"
            Assert.Equal("Energiezellen", Languages.GetText("{20201,101}"))
            Assert.Equal("Schuppenplatten-Syndikat", Languages.GetText("{20299,101}"))
            Assert.Equal("Wirtschaft/Feststoffe", wareNames())

            ' A language that the folder lacks selects English.
            Languages.Current = "7"
            ' Setting a language the folder lacks falls back to 44, so Current reads back 44, not
            ' 7.
            Assert.Equal("44", Languages.Current)
            Assert.Equal("Economy/Solid", wareNames())
            ' Existing lists exactly the two languages the folder holds.
            Assert.Equal({"44", "49"}, Languages.Existing.Cast(Of translate_Language).Select(Function(l) l.Id))
        Finally
            Languages.Current = saved
        End Try
    End Sub

    ''' <summary>
    ''' The texts of page 99001 as the English texts are read with the optional file t\0002-L044.xml
    ''' beside the catalogs holding that page.
    ''' </summary>
    Private Shared Function LocalPageTexts(pageXml As String) As List(Of String)
        ' The extra file goes into a t folder of the game folder itself, outside the catalogs.
        Dim local As String = Path.Combine(StubGame.Folder, "t", "0002-L044.xml")
        Directory.CreateDirectory(Path.GetDirectoryName(local))
        Try
            File.WriteAllText(local, "<language id=""44""><page id=""99001"">" & pageXml & "</page></language>")
            ' The loaded language is indexed by page id, and the page's Text holds its texts in
            ' the order read.
            Dim page As translate_Page = module_translate.translate_LoadLanguage("44")("99001")
            Return page.Text.Cast(Of String).ToList
        Finally
            ' Removing the file and then the folder leaves the game folder as before; the folder
            ' Delete fails if anything else were left in t.
            File.Delete(local)
            Directory.Delete(Path.GetDirectoryName(local))
        End Try
    End Function

    <Fact>
    Public Sub TextsWithoutSpaceBetweenThemAreAllRead()
        ' Adjacent t elements with no whitespace between them must each be read, not only the
        ' first.
        Assert.Equal({"one", "two", "three"}, LocalPageTexts("<t id=""1"">one</t><t id=""2"">two</t><t id=""3"">three</t>"))
    End Sub

    <Fact>
    Public Sub ATextRightAfterAnElementThatIsNotTextIsRead()
        ' An unknown element between texts is skipped, and the text after it is still read.
        Assert.Equal({"one", "two"}, LocalPageTexts("<t id=""1"">one</t><note>x</note><t id=""2"">two</t>"))
    End Sub

    <Fact>
    Public Sub LanguageSwitchTranslatesControlsFromTheirOriginalCaptions()
        Dim saved As String = Languages.Current
        Using panel As New Panel With {.Name = "Panel_Test"}, tips As New ToolTip
            ' The label's Text is a caption template and its Tag a tip text id; the second
            ' translation below must start from these originals, not from the English already set.
            Dim caption As New Label With {.Name = "Label_Test", .Text = "{1001,2427}:", .Tag = "{20201,101}"}
            Dim filter As New TextBox With {.Name = "TextBox_Test_Filter", .Text = "{1001,2427}"}
            panel.Controls.Add(caption)
            panel.Controls.Add(filter)
            Try
                Languages.Current = "44"
                translate_Controls(panel, tips)
                Assert.Equal("Properties:", caption.Text)
                Assert.Equal("Energy Cells", tips.GetToolTip(caption))

                Languages.Current = "49"
                translate_Controls(panel, tips)
                Assert.Equal("Eigenschaften:", caption.Text)
                Assert.Equal("Energiezellen", tips.GetToolTip(caption))
                ' Text boxes keep what the user typed.
                Assert.Equal("{1001,2427}", filter.Text)
            Finally
                Languages.Current = saved
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub InitializeLoadsEveryPartOfTheFolder()
        Assert.Equal(StubGame.Folder, data.data_Folder)
        ' The version read from the StubGame folder is 9.0.
        Assert.Equal(9.0, main.distVersion)
        Assert.True(ext.Extensions.Contains("ego_dlc_pirate"))
        ' Macros maps a macro name to its index entry, whose value is the file path without .xml.
        Assert.Equal("assets\units\size_s\macros\ship_arg_s_fighter_01_a_macro", main.Macros("ship_arg_s_fighter_01_a_macro")("value"))
        Assert.True(main.Components.Contains("prod_gen_refinedmetals"))

        Assert.True(module_ware.Wares.Contains("refinedmetals"))
        Assert.True(module_faction.Factions.Contains(StubGame.ExtensionFaction))
        ' Faction values are typed as well, colour components included.
        Assert.Equal(40L, module_faction.Factions("argon")("color.r"))
        Assert.True(module_faction.Characters.Contains("character_arg_m_pilot_01_macro"))
        Assert.Equal(3, module_ship.Ships.Count)
        Assert.True(module_modules.Buildmodules.Contains("prod_gen_refinedmetals_macro"))
        Assert.True(module_military.Military.Nodes.Count > 0)
        Assert.NotNull(module_diplomacy.Diplomacy)
        Assert.NotNull(module_equipment_mods.EquipmentMods)
        Assert.NotNull(module_terraforming.Terraforming)
        Assert.NotNull(module_map.Galaxy)
        Assert.True(module_complex.ComplexDefaults.Contains("complex"))
        Assert.True(module_svg.SVGImages.Count > 0)
    End Sub

    <Fact>
    Public Sub ExtensionsOfTheSameDateAreAllLoaded()
        ' Extensions_Init replaces ext.Extensions, so the fixture's list is saved here and put
        ' back in Finally.
        Dim saved As Collection = ext.Extensions
        Dim game As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Try
            For Each id In {"ego_dlc_pirate", "ego_dlc_boron"}
                Directory.CreateDirectory(Path.Combine(game, "extensions", id))
                ' Both content files carry the same date and are enabled; a count of 2 shows
                ' neither displaces the other.
                File.WriteAllText(Path.Combine(game, "extensions", id, "content.xml"), "<content id=""" & id & """ name=""" & id & """ date=""2024-01-01"" enabled=""1""/>")
            Next
            Assert.True(ext.Extensions_Init(game))
            Assert.Equal(2, ext.Extensions.Count)
        Finally
            ext.Extensions = saved
            ' A recursive delete also removes the extension folders and their content files.
            Directory.Delete(game, True)
        End Try
    End Sub

End Class
