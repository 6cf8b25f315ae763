''' <summary>
''' Exercises the program's drawing and list-page code on the stub game loaded by the StubGame
''' fixture. Most page tests build a GroupsPage through NewPage, paint captions with SetGroups, pick
''' a tracked item by style and position with Tracked, and feed the centre of its rectangle to the
''' base class's mouse handlers through Click or Press. The hooks the base class calls are recorded
''' in Masks and Buttons, and group flags are read back through Group. Timer-driven behaviour is
''' reached by pumping the message loop with Application.DoEvents for a fixed time on the test
''' thread. The remaining tests call drawing helpers, forms and loaders directly and check sizes,
''' pixels, tips and keys.
''' </summary>
Public Class UiTests
    Implements IClassFixture(Of StubGame)

    ''' <summary>
    ''' A list page as the program's pages are: it draws one caption per group of mGroups, with the
    ''' group on its collapser and a sort button carrying {id, group node}, and records what the
    ''' base class hands to its hooks.
    ''' </summary>
    Private Class GroupsPage
        Inherits ui_Page_Template

        ''' <summary>
        ''' Each mask the base class passes to Filtering, in call order; the filter test expects
        ''' exactly one entry after typing pauses.
        ''' </summary>
        Public Masks As New List(Of String)
        ''' <summary>
        ''' One {buttonId, obj(0)} pair per GroupButtonClicked call; the tests cast the second entry
        ''' to xml_node and read its Name.
        ''' </summary>
        Public Buttons As New List(Of Object())

        ''' <summary>
        ''' Container, Filter, mGroups and mEventEnabled are set here, so Painting can draw on the
        ''' panel and typing reaches the base class's FilterChanged through the TextChanged handler.
        ''' </summary>
        Public Sub New(panel As Panel, filterBox As TextBox)
            Container = panel
            Filter = filterBox
            mGroups = New Collection
            mEventEnabled = True
            AddHandler Filter.TextChanged, AddressOf FilterChanged
        End Sub

        ''' <summary>
        ''' Starts from a new collection on every call, as pages rebuild their groups on each
        ''' update; the collapse test relies on SetGroup restoring a group's flag when the same id
        ''' comes back.
        ''' </summary>
        Public Sub SetGroups(ParamArray ids() As String)
            mGroups = New Collection
            For Each id In ids
                SetGroup(id)
            Next
            Painting()
        End Sub

        Public ReadOnly Property Group(id As String) As ui_draw.uiGROUP
            Get
                Return mGroups(id)
            End Get
        End Property

        ''' <summary>
        ''' The index counts only items of the given style, in the order Painting added them, so
        ''' index 1 is the second group's item; ElementAt throws if there are fewer.
        ''' </summary>
        Public Function Tracked(style As ui_draw.uiSTYLES_TRACKED_ITEM, index As Integer) As ui_draw.uiTRACKED_ITEM
            Return (From item As ui_draw.uiTRACKED_ITEM In mTrackedItems Where item.Style = style).ElementAt(index)
        End Function

        Public Sub Click(item As ui_draw.uiTRACKED_ITEM, button As MouseButtons)
            ' Centre of the tracked rectangle with integer halves, e.g. a rectangle at (0,0) sized
            ' 21 x 16 gives (10,8).
            Dim p As Point = item.TrackRect.Location + New Size(item.TrackRect.Width \ 2, item.TrackRect.Height \ 2)
            ' Goes through the base class handler with the panel as sender, so hit-testing runs as
            ' for a real click.
            MouseClick(Container, New MouseEventArgs(button, 1, p.X, p.Y, 0))
        End Sub

        Public Sub Press(item As ui_draw.uiTRACKED_ITEM, down As Boolean)
            Dim p As Point = item.TrackRect.Location + New Size(item.TrackRect.Width \ 2, item.TrackRect.Height \ 2)
            Dim args As New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)
            ' Down and up are separate calls so a test can hold a button or press it twice before
            ' releasing it.
            If down Then MouseDown(Container, args) Else MouseUp(Container, args)
        End Sub

        Protected Overrides Sub Painting()
            InitTrackedItems()
            Using g As Graphics = Container.CreateGraphics()
                Dim y As Integer = 0
                For Each group As ui_draw.uiGROUP In mGroups
                    ' Captions are stacked from the top, one row of uiSIZE_GROUP_HEIGHT each and
                    ' 300 wide, inside the 320-wide panel.
                    Dim rect As Rectangle = ui_draw.uiGetRectangle(0, y, 300, ui_draw.uiSIZE_GROUP_HEIGHT)
                    Dim items() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupCaption(True, group.Id, Nothing, group.Collapsed, g, rect, ui_draw.uiF_BOLD,
                                                                                        mGroupBackColor, mForeColor, False, True, {"button_sort_name"})
                    For Each item In items
                        ' The collapser carries its group, and the sort button carries {id, node
                        ' named after the group}; the sort test reads that node's Name back.
                        If item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser Then item.Tag = group
                        If item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton Then item.Tag = {"button_sort_name", New xml_node(group.Id)}
                        mTrackedItems.Add(item)
                    Next
                    y += ui_draw.uiSIZE_GROUP_HEIGHT
                Next
            End Using
        End Sub

        Protected Overrides Sub Filtering(mask As String)
            Masks.Add(mask)
        End Sub

        Public Overrides Sub GroupButtonClicked(buttonId As String, obj() As Object)
            Buttons.Add({buttonId, obj(0)})
        End Sub
    End Class

    Private Shared Function NewPage() As GroupsPage
        ' The sort button is an SVG icon, so the images are loaded before any caption is drawn.
        module_svg.Load_SVGImages()
        Dim panel As New Panel With {.Width = 320, .Height = 200}
        ' Gives the panel a handle without showing it, so Painting's CreateGraphics has a surface.
        panel.CreateControl()
        Return New GroupsPage(panel, New TextBox)
    End Function

    <Fact>
    Public Sub SvgImagesHoldTheIconsTheDrawingCodeAsksFor()
        Assert.True(module_svg.Load_SVGImages())
        For Each id In {"button_add", "button_remove", "button_sort_name", "button_sort_amount", "button_sort_balance", "button_play",
                        "button_pause", "button_forward", "button_reverse", "button_info", "map_object", "unknown", "factory",
                        "jumpgate", "accelerator", "entrygate", "exitgate", "asteroid"}
            Assert.True(module_svg.SVGImages.Contains(id), id)
        Next
        ' The map hit-tests sectors with the first shape of map_object: a hexagon.
        Assert.Equal(6, module_svg.SVGImages("map_object").TrackedPolygon.Length)
        Dim add As svg = module_svg.GetSVG("button_add")
        Assert.Equal(16.0F, add.Width)
        Assert.IsType(Of svg_line)(add.Items(1))
        ' Path data takes relative and absolute commands.
        Dim path As New svg_path("black", Nothing, 0, "M2,2 l10,0 v10 H2 z")
        ' Traced: M2,2 starts at (2,2), l10,0 goes to (12,2), v10 to (12,12), H2 to (2,12), and z
        ' closes, so the bounds are x 2, y 2, width 10, height 10.
        Assert.Equal(New RectangleF(2, 2, 10, 10), path.Path.GetBounds())
    End Sub

    <Fact>
    Public Sub CollapserClickFlipsItsGroupAndTheStateOutlivesARebuild()
        Dim page As GroupsPage = NewPage()
        page.SetGroups("wares", "ships")
        ' The starting flag is read rather than assumed, since stored group states are shared with
        ' other tests.
        Dim collapsedAtStart As Boolean = page.Group("ships").Collapsed

        ' Index 1 is the second caption's collapser, that of ships.
        page.Click(page.Tracked(ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser, 1), MouseButtons.Left)
        Assert.Equal(Not collapsedAtStart, page.Group("ships").Collapsed)
        Assert.Equal(collapsedAtStart, page.Group("wares").Collapsed)

        ' A page rebuilds its groups on every update; the flag comes back from the group states.
        page.SetGroups("wares", "ships")
        Assert.Equal(Not collapsedAtStart, page.Group("ships").Collapsed)

        ' A right click collapses every group.
        page.Click(page.Tracked(ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser, 0), MouseButtons.Right)
        ' The right click lands on the wares collapser, yet both groups must end up collapsed.
        Assert.True(page.Group("wares").Collapsed And page.Group("ships").Collapsed)
    End Sub

    <Fact>
    Public Sub SortButtonClickReportsItsIdAndItsNode()
        Dim page As GroupsPage = NewPage()
        page.SetGroups("wares", "ships")
        Dim clicked As New List(Of Object)
        ' The page event hands over the button id, the node from the tag and the mouse button,
        ' collected here in that order.
        AddHandler page.ButtonClicked, Sub(id, item, button) clicked.AddRange({id, item, button})

        page.Click(page.Tracked(ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton, 1), MouseButtons.Left)

        Assert.Equal(3, clicked.Count)
        Assert.Equal("button_sort_name", clicked(0))
        Assert.Equal("ships", CType(clicked(1), xml_node).Name)
        Assert.Equal(MouseButtons.Left, clicked(2))
        ' GroupButtonClicked must also have been called exactly once, with the same button id.
        Assert.Equal("button_sort_name", page.Buttons.Single()(0))
    End Sub

    <Fact>
    Public Sub FilterRunsOnceWithTheTrimmedTextWhenTypingPauses()
        Dim page As GroupsPage = NewPage()
        ' Three texts are set in quick succession; only the last one, " arg ", should reach
        ' Filtering.
        For Each typed In {"a", "ar", " arg "}
            page.Filter.Text = typed
        Next
        ' Nothing is filtered while typing goes on, so the call must wait for a pause.
        Assert.Empty(page.Masks)
        Dim wait As Stopwatch = Stopwatch.StartNew()
        ' Pumps messages for 600 ms so the delay can elapse and fire on this thread.
        While wait.ElapsedMilliseconds < 600
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        ' A single call, with the last text trimmed from " arg " to "arg".
        Assert.Equal({"arg"}, page.Masks)
    End Sub

    <Fact>
    Public Sub HeldButtonRepeatsOnlyItsOwnCommandAfterADoublePress()
        Dim page As GroupsPage = NewPage()
        page.SetGroups("wares", "ships")
        ' Buttons whose payload is an array led by a node (the pages' +/- buttons) repeat while held.
        Dim holdable = Function(index As Integer) As ui_draw.uiTRACKED_ITEM
                           Dim item As ui_draw.uiTRACKED_ITEM = page.Tracked(ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton, index)
                           ' Rewraps the tag as {"button_add", {group node}}, an array led by a
                           ' node, which is the payload shape that repeats while held.
                           item.Tag = {"button_add", New Object() {item.Tag(1)}}
                           Return item
                       End Function
        ' A second button goes down before the first is released, then both are released.
        Dim wares As ui_draw.uiTRACKED_ITEM = holdable(0)
        ' Wares goes down twice before it is released, and the test then expects no report for
        ' wares.
        page.Press(wares, True)
        page.Press(wares, True)
        page.Press(wares, False)

        Dim ships As ui_draw.uiTRACKED_ITEM = holdable(1)
        page.Press(ships, True)
        Dim wait As Stopwatch = Stopwatch.StartNew()
        ' Ships is held for 900 ms while messages are pumped, so repeats can occur before the
        ' release.
        While wait.ElapsedMilliseconds < 900
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        page.Press(ships, False)
        Assert.NotEmpty(page.Buttons)
        ' Every recorded call must carry the ships node, none the wares node.
        Assert.All(page.Buttons, Sub(b) Assert.Equal("ships", CType(b(1), xml_node).Name))
    End Sub

    <Fact>
    Public Sub WholeHoursFromADayOnAreCountedPastTheDays()
        ' The hours text is looked up with a leading space and appended straight after the number.
        Dim hours As String = module_translate.Languages.GetText(" {1001,102}")
        ' 25 * 3600 = 90000 s, which is one day plus one hour, and is expected as "1 <days text>
        ' 1<hours text>".
        Assert.Equal("1 " & module_translate.Languages.GetText("{1001,104}") & " 1" & hours, ui_draw.ui_FormatTime(25 * 3600))
        ' Adding 60 s appends the one-minute text after a space.
        Assert.Equal("1 " & module_translate.Languages.GetText("{1001,104}") & " 1" & hours & " " & ui_draw.ui_FormatTime(60), ui_draw.ui_FormatTime(25 * 3600 + 60))
    End Sub

    <Fact>
    Public Sub ExtensionPanelRepaintsAfterItsListIsEmptied()
        Dim panel As New Panel With {.Width = 400, .Height = 80}
        panel.CreateControl()
        Dim dlc As New ui_dlc_panel(panel)
        dlc.Extensions = ext.Extensions
        ' A panel given the loaded extensions has a PatchId.
        Assert.NotNull(dlc.PatchId)
        ' An empty collection and Nothing must both clear PatchId once the panel repaints.
        For Each emptied As Collection In {New Collection, Nothing}
            dlc.Extensions = emptied
            dlc.Refresh()
            Assert.Null(dlc.PatchId)
        Next
    End Sub

    <Fact>
    Public Sub DefaultResourcesHoldWhatTheirReadersLookUp()
        Assert.True(module_complex.load_ComplexDefaults())
        ' The module list looks up a group for the class of every module.
        Dim moduleGroups As Collection = module_complex.ComplexDefaults("modules")("groups").Nodes
        For Each moduleClass In {"production", "storage", "habitation", "dockarea", "pier", "defencemodule", "buildmodule", "welfaremodule", "radar", "connectionmodule"}
            Assert.True(moduleGroups.Contains(moduleClass), moduleClass)
        Next
        Assert.NotNull(module_complex.ComplexDefaults("complex")("connections.stations"))

        ' Every military group that takes items names a column set, and every set keeps the "name"
        ' and "id" columns that the Military tab puts back after the column editor.
        Dim military As xml_node = module_military.GetMilitaryDefaults()
        For Each group As xml_node In military("groups").Nodes
            If group("tags") Is Nothing Then Continue For
            ' The group's columns_group value is used as the key into the column sets.
            Assert.True(military("columns").Nodes.Contains(group("columns_group")), group("id"))
        Next
        For Each columns As xml_node In military("columns").Nodes
            Assert.True(columns.Nodes.Contains("name") And columns.Nodes.Contains("id"), columns("id"))
        Next
    End Sub

    <Fact>
    Public Sub CaptionButtonsLeaveTheVisibleAreaAsTheyFoundIt()
        module_svg.Load_SVGImages()
        ' Pages size and skip their rows by g.VisibleClipBounds after drawing each caption.
        Using bmp As New Bitmap(400, 100), g As Graphics = Graphics.FromImage(bmp)
            ' The visible area is captured before drawing and must be equal afterwards.
            Dim before As RectangleF = g.VisibleClipBounds
            ui_draw.uiDraw_GroupCaption(True, "caption", Nothing, False, g, New Rectangle(0, 0, 400, ui_draw.uiSIZE_GROUP_HEIGHT), ui_draw.uiF_BOLD,
                                        Color.White, Color.Black, False, True, {"button_remove", "button_save", "button_open"})
            Assert.Equal(before, g.VisibleClipBounds)
        End Using
    End Sub

    <Fact>
    Public Sub DropListOpensWithItsRowsAtThePointAsked()
        Dim rows As New Collection
        For n = 0 To 2
            rows.Add(New Form_DropList.DropListItem With {.Name = "row " & n, .Index = n, .ForeColor = Color.Black})
        Next
        Using list As New Form_DropList
            list.SetList(rows, 0, Nothing)
            list.ShowDropList(200, 50, 60)
            Assert.True(list.Visible)
            Assert.Equal(New Point(50, 60), list.Location)
            ' The width is the one asked for, and the height is three rows of uiSIZE_CELL_HEIGHT
            ' plus 2, e.g. 3 * h + 2 for the three rows.
            Assert.Equal(New Size(200, 3 * ui_draw.uiSIZE_CELL_HEIGHT + 2), list.ClientSize)
            list.CloseList(False)
        End Using
    End Sub

    <Fact>
    Public Sub ShipPictureComesFromItsDdsTexture()
        ' The stub texture is 8 x 8, red on the left half and blue on the right.
        Using picture As Bitmap = module_dds.DDS_GetBitmap("ship_arg_s_fighter_01_a_macro")
            Assert.Equal(New Size(8, 8), picture.Size)
            Assert.Equal(Color.Red.ToArgb, picture.GetPixel(0, 0).ToArgb)
            Assert.Equal(Color.Blue.ToArgb, picture.GetPixel(7, 7).ToArgb)
        End Using
        ' A macro with no texture gives no picture, though its macro file has the same name.
        Assert.Null(module_dds.DDS_GetBitmap("ship_arg_m_trans_container_01_a_macro"))
    End Sub

    <Fact>
    Public Sub CompatibilityMarksFollowTheSlotTagsAndTheChosenKinds()
        Using bmp As New Bitmap(100, 30), g As Graphics = Graphics.FromImage(bmp)
            ' The tag string has a doubled space and leads with "weapon", yet only medium,
            ' standard and argon are expected as marks.
            Dim marks As Collection = ui_draw.uiDRAW_Military_Compatibility(g, 0, 0, "weapon medium  standard", "argon")
            Assert.Equal({"medium", "standard", "argon"}, (From m As ui_draw.uiTRACKED_ITEM In marks Select m.Tip).ToArray)
            ' A Collection index is 1-based, so marks(2) is the "standard" mark, expected at X 15.
            Assert.Equal(15, marks(2).TrackRect.X)
            ' The drop list rows show the kinds only.
            Assert.Equal(1, ui_draw.uiDRAW_Military_Compatibility(g, 0, 0, "weapon medium standard", "argon", False, True, False).Count)
            ' No tags and no kinds give an empty collection.
            Assert.Empty(ui_draw.uiDRAW_Military_Compatibility(g, 0, 0, Nothing, Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub MapSignsDrawOffersFilledAndGreyedSignsGrey()
        Dim centre = Function(state As ui_draw.uiSTYLES_STATE_ICON) As Color
                         Using bmp As New Bitmap(20, 20), g As Graphics = Graphics.FromImage(bmp)
                             ui_draw.uiDRAW_StateIcon(state, g, New Rectangle(0, 0, 20, 20), Color.White)
                             ' A pixel of the disk beside the sign's cross.
                             Return bmp.GetPixel(7, 7)
                         End Using
                     End Function
        ' Balance signs are expected to keep the passed colour, white, while offer signs are
        ' filled green or dark red, and greyed ones grey.
        Assert.Equal(Color.White.ToArgb, centre(ui_draw.uiSTYLES_STATE_ICON.BalancePlus).ToArgb)
        Assert.Equal(Color.LimeGreen.ToArgb, centre(ui_draw.uiSTYLES_STATE_ICON.OfferPlus).ToArgb)
        Assert.Equal(Color.Gray.ToArgb, centre(ui_draw.uiSTYLES_STATE_ICON.OfferMinusGray).ToArgb)
        Assert.Equal(Color.DarkRed.ToArgb, centre(ui_draw.uiSTYLES_STATE_ICON.OfferMinus).ToArgb)
    End Sub

End Class
