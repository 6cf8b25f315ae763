Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form

#Region "Form Processing "

    ''' <summary>
    ''' Builds the whole main window in a fixed order: load the game data, clamp the stored UI scale
    ''' and font, restore window placement, create one page object per tab, apply command-line
    ''' arguments, then show the form and draw the map. The form stays hidden from the start of this
    ''' method until every page exists; it is made visible again just before the first map redraw.
    ''' </summary>
    Private Sub Form_Load(sender As System.Object, e As System.EventArgs)
        Me.Text = "X4 Builder - Loading..."
        Me.Visible = False

        ' Measures only the main_Initialize call and is stopped right after it.
        Dim initializeTimer As New Stopwatch
        initializeTimer.Start()

        ' If data initialization reports failure, End stops the process at once, so none of the
        ' pages below are ever created.
        If Not main.main_Initialize Then End


        initializeTimer.Stop()

        ' Keeps the column width factor in the same 0.5 to 5.0 range that Ctrl+Shift+Left/Right
        ' enforces in Form_KeyUp. A stored 7.3 becomes 5.0, and 0.2 becomes 0.5.
        If uiColumnWidthFactor < 0.5 Then
            uiColumnWidthFactor = 0.5
        ElseIf uiColumnWidthFactor > 5.0 Then
            uiColumnWidthFactor = 5.0
        End If

        ' Font size is held to 8 to 12 points, the same limits as Ctrl+plus/minus. The three
        ' shared fonts are rebuilt together so normal, underline and bold always share one family
        ' and size. Within range, the existing uiF_NORMAL is kept and applied a few lines below.
        If Me.Font.Size < 8 Then
            uiF_NORMAL = New Font(SystemFonts.DialogFont.FontFamily, 8)
            uiF_UNDERLINE = New Font(uiF_NORMAL, FontStyle.Underline)
            uiF_BOLD = New Font(uiF_NORMAL, FontStyle.Bold)
            Me.Font = uiF_NORMAL
        ElseIf Me.Font.Size > 12 Then
            uiF_NORMAL = New Font(SystemFonts.DialogFont.FontFamily, 12)
            uiF_UNDERLINE = New Font(uiF_NORMAL, FontStyle.Underline)
            uiF_BOLD = New Font(uiF_NORMAL, FontStyle.Bold)
            Me.Font = uiF_NORMAL
        End If

        Me.Text = "X4 Builder (" & Application.ProductVersion & ")"
        Me.Font = uiF_NORMAL

        ' GetSetting returns an empty string for a missing key, so the saved position is applied
        ' only when both Top and Left exist; otherwise the designer position stays.
        Dim T As String = GetSetting(Application.ProductName, "MainForm", "Top")
        Dim L As String = GetSetting(Application.ProductName, "MainForm", "Left")
        If Not (T = "" Or L = "") Then
            Me.Top = CInt(T)
            Me.Left = CInt(L)
        End If
        ' Missing width and height fall back to the form's minimum size. The string results are
        ' converted implicitly to Integer and FormWindowState; Form_Closed writes these keys back.
        Me.Width = GetSetting(Application.ProductName, "MainForm", "Width", "" & Me.MinimumSize.Width)
        Me.Height = GetSetting(Application.ProductName, "MainForm", "Height", "" & Me.MinimumSize.Height)
        Me.WindowState = GetSetting(Application.ProductName, "MainForm", "WindowState", "" & FormWindowState.Normal)

        ' Both import flags default to True. The command-line switches below can turn them off,
        ' and Form_Closed saves whatever value is current, so a switch also changes the stored
        ' setting.
        globalImportShips = GetSetting(Application.ProductName, "Settings", "importShips", True)
        globalImportEquipments = GetSetting(Application.ProductName, "Settings", "importEquipments", True)

        ' Each page takes its drawing panel, its scrollbar and, where it has one, a filter text
        ' box. The complex bar and properties page bind to mActiveComplex here, and are rebound if
        ' a file on the command line replaces it.
        mComplexBar = New bar_Complex(Panel_StationsBar) : mComplexBar.Complex = mActiveComplex

        mComplexList = New page_ComplexList(Panel_StationsList, Scroll_StationsList, TextBox_Stations_Filter) : mComplexList.SelectedItemKey = Nothing
        mComplexProperties = New page_ComplexProperies(Panel_ComplexProp, Scroll_ComplexProp, TextBox_ComplexProp) : mComplexProperties.Complex = mActiveComplex : mComplexProperties.Item = mActiveComplex

        mModulesList = New page_ModulesList(Panel_Modules, Scroll_Modules, TextBox_Modules_Filter)
        mBuildCosts = New page_BuildCosts(Panel_BuildProperties, Scroll_BuildProperties, Nothing)

        mWareList = New page_WareList(Panel_WareList, Scroll_WareList, TextBox_WareList_Filter)
        mWareProperties = New page_WareProperties(Panel_WareProp, Scroll_WareProp)

        mFactionList = New page_FactionList(Panel_FactionList, Scroll_FactionList, TextBox_FactionList_Filter)

        ' The faction list preselects "player" only when the faction table is loaded and has that
        ' key, while the properties page is always given the "player" key.
        If Factions IsNot Nothing Then
            If Factions.Contains("player") Then
                mFactionList.Faction = CType(Factions("player"), xml_node)
            End If
        End If
        mFactionProperties = New page_FactionProperties(Panel_FactionProp, Scroll_FactionProp) : mFactionProperties.Faction = "player"

        ' When diplomacy is off, its tab is removed and both diplomacy page fields stay Nothing.
        If DiplomacyEnabled Then
            mDiplomacyList = New page_DiplomacyList(Panel_Diplomacy_List, Scroll_Diplomacy_List, TextBox_Diplomacy_List_Filter) : mDiplomacyList.Complex = mActiveComplex
            mDiplomacyProperties = New page_DiplomacyProperties(Panel_Diplocy_Props, Scroll_Diplomacy_Props)
        Else
            Tab_Groups.TabPages.RemoveByKey("tabDiplomacy")
        End If

        mShipList = New page_ShipList(Panel_ShipList, Scroll_ShipList, TextBox_ShipList_Filter)
        mShipProperties = New page_ShipProperties(Panel_ShipProp, Scroll_ShipProp)
        mShipComparison = New page_ShipComparison(Panel_Comparison, Scroll_Comparison)

        mMap = New page_Map(Panel_Map_Container, ScrollStationInfo, Nothing)
        mMilitaryList = New page_Military(Panel_Military, Scroll_Military, TextBox_MilitaryList_Filter)

        ' The equipment mods page needs both the mods and their defaults; if either is missing the
        ' tab is removed and its pages are never created. SortChanged checks the same condition
        ' before updating them.
        If EquipmentMods Is Nothing Or EquipmentMods_Defaults Is Nothing Then
            Tab_Groups.TabPages.RemoveByKey("TabEquipmentMods")
        Else
            mEquipModsList = New page_EquipModsList(Panel_EquipmentMods_List, Scroll_EquipmentMods_List, TextBox_EquipmentMods_Filter)
            mEquipModsProperties = New page_EquipModsProperties(Panel_EquipmentMods_Properties, Scroll_EquipmentMods_Properties)
        End If

        ' Same pattern for terraforming: no data means no tab and no page objects.
        If Terraforming Is Nothing Then
            Tab_Groups.TabPages.RemoveByKey("tabTerraform")
        Else
            mTerraformingList = New page_TerraformingList(Panel_Terraform_List, Scroll_Teraforming_List, TextBox_Terraforming_Filter)
            mTerraformingProperties = New page_TerraformingProperties(Panel_Terraform_Properties, Scroll_Terraformin_Properties)
        End If

        ' The map defaults tab is always removed at startup; Form_KeyDown calls addMapDefaults
        ' when its Alt key sequence matches.
        Tab_Groups.TabPages.RemoveByKey("tabMapDefaults")

        ' Fills the language box with every known language and selects the one whose Id equals
        ' Languages.Current; DisplayMember makes the box show each item's GetName.
        With Combo_Languages
            .Items.Clear() : .DisplayMember = "GetName"
            For Each lang As translate_Language In Languages.Existing
                .Items.Add(lang)
                If lang.Id = Languages.Current Then
                    .SelectedItem = lang
                End If
            Next
        End With

        ' Index 0 selects name sorting at startup.
        SetComboSort(0)
        Panel_WareList.Focus()

        ' Two switches disable imports, and any other argument is treated as a complex file path.
        ' Paths that do not exist, and files that ComplexLoad cannot load, are skipped without a
        ' message. Each loaded file becomes the active complex in turn, so with several files the
        ' last good one stays active, while all of them are added to Complexes under their "key".
        If My.Application.CommandLineArgs IsNot Nothing Then
            If My.Application.CommandLineArgs.Count > 0 Then
                For Each cmd As String In My.Application.CommandLineArgs
                    Select Case cmd
                        Case "--skip_import_ships"
                            globalImportShips = 0
                        Case "--skip_import_equipments"
                            globalImportEquipments = 0
                        Case Else
                            Dim complexFile As String = cmd

                            If IO.File.Exists(complexFile) Then
                                Dim status As OperationStatus, load As xml_node = ComplexLoad(status, complexFile)
                                If load IsNot Nothing Then
                                    load.Update(False)

                                    ' The loaded complex replaces the active one and is then
                                    ' pushed into the bar, list selection and properties page, so
                                    ' every complex page shows the same complex.
                                    mActiveComplex = load
                                    Complexes.Add(mActiveComplex, mActiveComplex.Item("key"))

                                    mComplexBar.Complex = mActiveComplex
                                    mComplexList.SelectedItemKey = mActiveComplex.Item("key")

                                    mComplexProperties.Complex = mActiveComplex
                                    mComplexProperties.Item = mActiveComplex

                                    mActiveComplex.Update(False)
                                End If
                            End If

                    End Select

                Next
            End If
        End If

        ' Opens on the second tab; the Ctrl shortcuts in Form_KeyUp act only while the first tab
        ' (index 0) is selected.
        Tab_Groups.SelectedIndex = 1

        mMap.Item = Galaxy

        ' The header height always matches the caption image; the font-size shortcuts apply this
        ' again after each font change.
        Panel_Top.Height = My.Resources.builder_caption_back.Height
        mDlcPanel = New ui_dlc_panel(Panel_DLC)

        ' Visibility is restored only now, after all pages and the map item are set; the map is
        ' redrawn after this and a full garbage collection follows.
        Me.Visible = True

        mMap.Redraw(True) : GC.Collect()

        ' Runs after the saved size is applied, so each splitter is centred on the final restored
        ' width.
        NormalizeSplitters(Me)
        mDlcPanel.Extensions = Extensions
    End Sub

    ''' <summary>
    ''' Walks the whole control tree recursively and puts every SplitContainer's splitter at half
    ''' its width, whatever the orientation. Width / 2 is a Double converted implicitly with
    ''' banker's rounding: 801 gives 400.5, which becomes 400, and 803 gives 401.5, which becomes
    ''' 402.
    ''' </summary>
    Private Sub NormalizeSplitters(control As Control)
        If TypeOf control Is SplitContainer Then
            Dim split As SplitContainer = DirectCast(control, SplitContainer)
            split.SplitterDistance = split.Width / 2
        End If
        If control.HasChildren Then
            For Each childControl As Control In control.Controls
                NormalizeSplitters(childControl)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Releases page resources, stops the file watcher and any running operation thread, then saves
    ''' all settings. A missing data folder is stored as an empty string.
    ''' </summary>
    Private Sub Form_Closed(sender As System.Object, e As System.EventArgs)
        If mShipProperties IsNot Nothing Then mShipProperties.Dispose()
        If mWareProperties IsNot Nothing Then mWareProperties.Dispose()

        FileWatcher_Release()
        If taskOperationThread IsNot Nothing Then
            taskOperationThread.Abort()
        End If

        If data_Folder IsNot Nothing Then
            SaveSetting(Application.ProductName, "Settings", "DataPath", data_Folder)
        Else
            SaveSetting(Application.ProductName, "Settings", "DataPath", "")
        End If
        SaveSetting(Application.ProductName, "Settings", "LanguageId", Languages.Current)
        SaveSetting(Application.ProductName, "Settings", "FontSize", Me.Font.Size)
        SaveSetting(Application.ProductName, "Settings", "ColumnWidthFactor", uiColumnWidthFactor)

        ' Size and position are saved only in Normal state, so a maximized window does not
        ' overwrite the restored bounds. Window state is saved unless minimized, so closing while
        ' minimized keeps the state saved last time.
        If Me.WindowState = FormWindowState.Normal Then
            SaveSetting(Application.ProductName, "MainForm", "Width", Me.Width)
            SaveSetting(Application.ProductName, "MainForm", "Height", Me.Height)
            SaveSetting(Application.ProductName, "MainForm", "Top", Me.Top)
            SaveSetting(Application.ProductName, "MainForm", "Left", Me.Left)
        End If
        If Me.WindowState <> FormWindowState.Minimized Then
            SaveSetting(Application.ProductName, "MainForm", "WindowState", Me.WindowState)
        End If

        SaveSetting(Application.ProductName, "Settings", "exclamPlayer", stationExclamationsPlayer)
        SaveSetting(Application.ProductName, "Settings", "exclamNPC", stationExclamationsNPC)

        SaveSetting(Application.ProductName, "Settings", "importShips", globalImportShips)
        SaveSetting(Application.ProductName, "Settings", "importEquipments", globalImportEquipments)
    End Sub

    ''' <summary>
    ''' PageUp and PageDown move whichever scrollbar is currently active by its LargeChange, clamped
    ''' to its range. For example, Value 30 with LargeChange 50 and Minimum 0 gives -20, which
    ''' becomes 0. Home jumps to 0 and End jumps to Maximum.
    ''' </summary>
    Private Sub Form_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs)
        If mActiveScroll IsNot Nothing Then
            Select Case e.KeyValue
                Case Keys.PageUp
                    Dim newValue As Int64 = mActiveScroll.Value - mActiveScroll.LargeChange
                    If newValue < mActiveScroll.Minimum Then newValue = mActiveScroll.Minimum
                    mActiveScroll.Value = newValue

                Case Keys.PageDown
                    Dim newValue As Int64 = mActiveScroll.Value + mActiveScroll.LargeChange
                    If newValue > mActiveScroll.Maximum Then newValue = mActiveScroll.Maximum
                    mActiveScroll.Value = newValue

                Case Keys.End
                    mActiveScroll.Value = mActiveScroll.Maximum

                Case Keys.Home
                    mActiveScroll.Value = 0

            End Select
        End If

        ' Each key pressed with Alt, apart from the Alt key itself, adds the character of its key
        ' code to mCode. Form_KeyUp clears mCode when Alt is not held, so the whole sequence must
        ' be typed while Alt stays down. A full match adds the map defaults and sets mCodeActive.
        If e.Alt AndAlso e.KeyCode <> Keys.Menu Then
            mCode &= ChrW(e.KeyCode)
            If mCode = mSecretCode Then
                addMapDefaults()
                mCodeActive = True
            End If
        End If
    End Sub

    Private Sub Form_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs)
        If e.Control Then
            Select Case e.KeyCode
                Case Keys.I
                    If Tab_Groups.SelectedIndex = 0 Then
                        mComplexList_ButtonClicked("button_import", mActiveComplex, MouseButtons.None)
                    End If
                Case Keys.N
                    If Tab_Groups.SelectedIndex = 0 Then
                        mComplexBar_ButtonClicked("button_open", "complex_new", MouseButtons.None)
                    End If
                Case Keys.O
                    If Tab_Groups.SelectedIndex = 0 Then
                        mComplexBar_ButtonClicked("button_open", "complex_open", MouseButtons.None)
                    End If
                Case Keys.S
                    If mActiveComplex IsNot Nothing AndAlso Tab_Groups.SelectedIndex = 0 Then
                        If e.Shift Then
                            mComplexList_ButtonClicked("button_save_as", mActiveComplex, MouseButtons.None)
                        Else
                            mComplexList_ButtonClicked("button_save", mActiveComplex, MouseButtons.None)
                        End If
                    End If
                ' The font grows by one point up to 12; at 12 the key is ignored. For example, 11
                ' goes to 12, and a further press does nothing. The header and the extension panel
                ' are then redrawn for the new size.
                Case Keys.Add, Keys.Oemplus
                    Dim FontSize As Single = Me.Font.Size
                    If FontSize < 12 Then
                        uiF_NORMAL = New Font(SystemFonts.DialogFont.FontFamily, FontSize + 1)
                        uiF_UNDERLINE = New Font(uiF_NORMAL, FontStyle.Underline)
                        uiF_BOLD = New Font(uiF_NORMAL, FontStyle.Bold)
                        Me.Font = uiF_NORMAL

                        Panel_Top.Height = My.Resources.builder_caption_back.Height
                        ' Panel_Top_Paint does not read its event arguments, so it can be called
                        ' directly with Nothing.
                        Panel_Top_Paint(sender, Nothing)

                        mDlcPanel.Refresh()
                    End If
                ' Mirror of the plus case: the font shrinks by one point down to a minimum of 8.
                Case Keys.Subtract, Keys.OemMinus
                    Dim FontSize As Single = Me.Font.Size
                    If FontSize > 8 Then
                        uiF_NORMAL = New Font(SystemFonts.DialogFont.FontFamily, FontSize - 1)
                        uiF_UNDERLINE = New Font(uiF_NORMAL, FontStyle.Underline)
                        uiF_BOLD = New Font(uiF_NORMAL, FontStyle.Bold)
                        Me.Font = uiF_NORMAL

                        Panel_Top.Height = My.Resources.builder_caption_back.Height
                        Panel_Top_Paint(sender, Nothing)

                        mDlcPanel.Refresh()
                    End If
            End Select
        End If
        ' Compares the full KeyData, so Ctrl and Shift must both be held with the arrow. Left
        ' widens columns and Right narrows them, in 0.1 steps. Rounding to one decimal keeps the
        ' factor an exact tenth, so it does not drift after repeated steps. At 5.0, one more Left
        ' gives 5.1, which is set back to 5.0 without a refresh.
        Select Case e.KeyData
            Case Keys.Left Or Keys.Shift Or Keys.Control
                uiColumnWidthFactor = Math.Round(uiColumnWidthFactor + 0.1, 1)
                If uiColumnWidthFactor > 5.0 Then
                    uiColumnWidthFactor = 5.0
                Else
                    Me.Refresh()
                End If
            Case Keys.Right Or Keys.Shift Or Keys.Control
                uiColumnWidthFactor = Math.Round(uiColumnWidthFactor - 0.1, 1)
                If uiColumnWidthFactor < 0.5 Then
                    uiColumnWidthFactor = 0.5
                Else
                    Me.Refresh()
                End If

            ' Ctrl+Shift+T is matched but has no action.
            Case Keys.T Or Keys.Shift Or Keys.Control
        End Select


        ' Arrow Up and Down move the active scrollbar by SmallChange on key release, one step per
        ' press, clamped the same way as the paging keys.
        If mActiveScroll IsNot Nothing Then
            Select Case e.KeyCode
                Case Keys.Up

                    Dim newValue As Int64 = mActiveScroll.Value - mActiveScroll.SmallChange
                    If newValue < mActiveScroll.Minimum Then newValue = mActiveScroll.Minimum
                    mActiveScroll.Value = newValue
                Case Keys.Down
                    Dim newValue As Int64 = mActiveScroll.Value + mActiveScroll.SmallChange
                    If newValue > mActiveScroll.Maximum Then newValue = mActiveScroll.Maximum
                    mActiveScroll.Value = newValue
            End Select
        End If
        ' Any key released without Alt clears the buffer that Form_KeyDown builds.
        If Not e.Alt Then mCode = ""
    End Sub

    ''' <summary>
    ''' On the first call the form's original caption is kept in a translate_Control stored in Tag.
    ''' Later calls therefore translate from that stored text, not from a caption that is already
    ''' translated. All child controls are then translated with the shared tooltip.
    ''' </summary>
    Private Sub SetFormLocalization()
        Dim formControl As translate_Control = Me.Tag
        If Not (TypeOf Me.Tag Is translate_Control) Then
            formControl = New translate_Control(Me.Name) : formControl.Text = Me.Text
            Me.Tag = formControl
        Else
            formControl = Me.Tag
        End If
        Me.Text = Languages.GetText(formControl.Text)

        If Me.HasChildren Then
            For Each childControl As Control In Me.Controls
                translate_Controls(childControl, Me.ToolTip1)
            Next
        End If
        ' The sort combo is rebuilt with its current index, so its items are created again after
        ' the language changes.
        SetComboSort(Me.Combo_Sort.SelectedIndex)
    End Sub

    ''' <summary>
    ''' The header buffer is allocated at the form's width, so it is repainted whenever the form is
    ''' resized.
    ''' </summary>
    Private Sub Form_Main_Resize(sender As System.Object, e As System.EventArgs)
        Panel_Top_Paint(sender, Nothing)
    End Sub

#End Region

#Region "common ui function"

    ''' <summary>
    ''' Can be called from any thread. Off the UI thread it re-enters itself through a synchronous
    ''' Invoke, so the caller waits until the labels are updated. A Nothing caption or value leaves
    ''' that label unchanged. Passing visible False hides the loading panel and clears both label
    ''' tags.
    ''' </summary>
    Public Sub SetOperationInfo(caption As String, value As String, Optional visible As Boolean = True)
        If Not Me.InvokeRequired Then
            If visible Then
                If caption IsNot Nothing Then
                    Label_Loading.Text = caption
                    Label_Loading.Tag = caption
                    Label_Loading.Refresh()
                End If
                If value IsNot Nothing Then
                    Label_LoadValue.Text = value
                    Label_LoadValue.Tag = value
                    Label_LoadValue.Refresh()
                End If
                If Not Panel_Loading.Visible Then
                    Panel_Loading.Visible = True : Panel_Bottom.Refresh()
                End If
            Else
                Panel_Loading.Visible = False : Panel_Bottom.Refresh()
                Label_Loading.Tag = Nothing : Label_LoadValue.Tag = Nothing
            End If
        Else
            Me.Invoke(New OperationInfo(AddressOf SetOperationInfo), {caption, value, visible})
        End If
    End Sub

    ''' <summary>
    ''' The same thread marshalling as SetOperationInfo; only the Wait process shows the wait
    ''' cursor, and every other value restores the default cursor.
    ''' </summary>
    Private Sub SetCursor(proccess As ui_draw.AnimatorProcess)
        If Not Me.InvokeRequired Then
            If proccess = ui_draw.AnimatorProcess.Wait Then
                Me.Cursor = Cursors.WaitCursor
            Else
                Me.Cursor = Cursors.Default
            End If
        Else
            Me.Invoke(New OperationCursor(AddressOf SetCursor), {proccess})
        End If
    End Sub
    ''' <summary>
    ''' Passes Nothing as the caption, so only the value line changes and the current caption stays.
    ''' </summary>
    Public Sub StatusUpdated(value As String)
        SetOperationInfo(Nothing, value)
    End Sub

#End Region

#Region "Form Controls Processing"

    ''' <summary>
    ''' Stores the chosen language as current, then translates the whole form again.
    ''' </summary>
    Private Sub ChangeLanguage(sender As System.Object, e As System.EventArgs)
        Dim selectedItem As translate_Language = DirectCast(Combo_Languages.SelectedItem, translate_Language)
        Languages.Current = selectedItem.Id : SetFormLocalization()
    End Sub

    ''' <summary>
    ''' The item order must match ui_draw.uiSortMethods, because SortChanged casts the selected
    ''' index straight to that enum: 0 means name and 1 means id.
    ''' </summary>
    Private Sub SetComboSort(selectedIndex As Integer)
        With Combo_Sort
            .Items.Clear() : .DisplayMember = "Name"
            .Items.Add(New comboItem("sort_name", "{1001,2809}"))
            .Items.Add(New comboItem("sort_id", "{1001,4823}"))
            .SelectedIndex = selectedIndex
        End With
    End Sub

    ''' <summary>
    ''' Applies the new sort method by updating every page. Optional pages are updated only under
    ''' the same conditions that created them in Form_Load, and the map defaults list only once it
    ''' has been assigned.
    ''' </summary>
    Private Sub SortChanged(sender As System.Object, e As System.EventArgs)
        uiSORT_METHOD = DirectCast(Combo_Sort.SelectedIndex, ui_draw.uiSortMethods)
        mComplexBar.Update()
        mComplexList.Update()
        mComplexProperties.Update()
        mBuildCosts.Update()
        mModulesList.Update()
        mWareList.Update()
        mWareProperties.Update()
        mFactionList.Update()
        mFactionProperties.Update()
        If DiplomacyEnabled Then
            mDiplomacyList.Update()
            mDiplomacyProperties.Update()
        End If
        mShipList.Update()
        mShipProperties.Update()
        mShipComparison.Update()
        mMap.Update()
        Panel_MapSearch_Paint(Nothing, Nothing)
        mMilitaryList.Update()
        If Terraforming IsNot Nothing Then
            mTerraformingList.Update()
            mTerraformingProperties.Update()
        End If
        If EquipmentMods IsNot Nothing And EquipmentMods_Defaults IsNot Nothing Then
            mEquipModsList.Update()
            mEquipModsProperties.Update()
        End If
        If mMapDefaultsList IsNot Nothing Then
            mMapDefaultsList.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Moving a known splitter repaints the panels on both of its sides; the name is read
    ''' late-bound from sender, and splitters with other names need nothing extra.
    ''' </summary>
    Private Sub Split_SplitterMoved(sender As Object, e As System.Windows.Forms.SplitterEventArgs)
        Select Case sender.Name
            Case "Split_Station"
                Panel_StationList_Container.Refresh()
                Panel_Complex_Container.Refresh()
            Case "Split_Ware"
                Panel_WareList_Container.Refresh()
                Panel_Ware_Container.Refresh()
            Case "Split_Faction"
                Panel_FactionList_Container.Refresh()
                Panel_FactionProp_Container.Refresh()
            Case "Split_Ships"
                Panel_ShipList_Container.Refresh()
                Panel_ShipProp_Container.Refresh()
            Case "Split_EquipmentMods"
                Panel_EquipmentMods_List.Refresh()
                Panel_EquipmentMods_Properties.Refresh()
            Case "Split_Terraform"
                Panel_Terraform_List.Refresh()
                Panel_Terraform_Properties.Refresh()
        End Select
    End Sub

    ''' <summary>
    ''' Draws into an off-screen buffer the size of the header but as wide as the form, then copies
    ''' it to the panel in a single render. Any failure while setting up the buffer simply skips
    ''' this paint.
    ''' </summary>
    Private Sub Panel_Top_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        Dim mBufferedGraphics As BufferedGraphics
        Dim mGraphics As Graphics
        Dim panelGraphics As Graphics = Nothing

        Try
            Dim bufferGraphicsManager As BufferedGraphicsContext = BufferedGraphicsManager.Current
            Dim bufferRect As Rectangle = Panel_Top.DisplayRectangle
            bufferRect.Width = Me.Width
            panelGraphics = Panel_Top.CreateGraphics
            mBufferedGraphics = bufferGraphicsManager.Allocate(panelGraphics, bufferRect)
            mGraphics = mBufferedGraphics.Graphics
        Catch ex As Exception
            If panelGraphics IsNot Nothing Then panelGraphics.Dispose()
            Exit Sub
        End Try

        mGraphics.Clear(Panel_Top.BackColor)

        ' caption background
        Dim mBrushBar As New SolidBrush(Color.Black)
        ' A black bar fills the full header width, so any area to the right of the caption image
        ' stays black.
        mGraphics.FillRectangle(mBrushBar, 0, 0, Panel_Top.Width, My.Resources.builder_caption_back.Height)

        ' draw caption background
        Dim rect As Rectangle = uiGetRectangle(0, 0, My.Resources.builder_caption_back.Width, My.Resources.builder_caption_back.Height)
        mGraphics.DrawImage(My.Resources.builder_caption_back, rect)

        mBufferedGraphics.Render(panelGraphics)
        mBrushBar.Dispose() : mGraphics.Dispose() : mBufferedGraphics.Dispose() : panelGraphics.Dispose()
    End Sub

    ''' <summary>
    ''' Tracks hover over each extension icon that has an image and a drawing rectangle. The header
    ''' is repainted only when at least one Focused flag actually changes, so moving within the same
    ''' icon causes no repaint.
    ''' </summary>
    Private Sub Panel_Top_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Dim paint As Boolean = False
        If Extensions IsNot Nothing Then
            For Each ext As Extension In Extensions
                If ext.Image IsNot Nothing AndAlso Not ext.DrawRect.IsEmpty Then
                    If ext.DrawRect.Contains(e.Location) Then
                        If Not ext.Focused Then
                            ext.Focused = True : paint = True
                        End If
                    Else
                        If ext.Focused Then
                            ext.Focused = False : paint = True
                        End If
                    End If
                End If
            Next
        End If
        If paint Then
            Panel_Top_Paint(sender, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Leaving the header clears the hover flag on every extension and repaints once if any flag
    ''' was set.
    ''' </summary>
    Private Sub Panel_Top_MouseLeave(sender As Object, e As System.EventArgs)
        Dim paint As Boolean = False
        If Extensions IsNot Nothing Then
            For Each ext As Extension In Extensions
                If ext.Image IsNot Nothing AndAlso Not ext.DrawRect.IsEmpty Then
                    If ext.Focused Then
                        ext.Focused = False : paint = True
                    End If
                End If
            Next
        End If
        If paint Then
            Panel_Top_Paint(sender, Nothing)
        End If
    End Sub


#End Region

End Class
