' Runs the main window's lifecycle and input handling. Form_Load initializes data, clamps the
' stored UI scale values, restores window placement through GetSetting, builds a page object for
' each panel, and applies command-line switches and complex files before the form is shown. Shared
' fields such as mActiveComplex, mActiveScroll, the uiF_ fonts and uiColumnWidthFactor are read by
' the key handlers and by SortChanged, which calls Update on the pages, so those pages must exist
' before the sort combo is first set. Form_Closed writes the same settings back. SetOperationInfo
' and SetCursor may be called from other threads and marshal onto the UI thread.
Imports System.IO
Imports System.Threading

Partial Public Class Form_Main
    Inherits Form

#Region "Form basic events"

    Private Sub Form_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Me.Text = "X4 Builder - Loading..."
        ' The form stays hidden while pages are built and is made visible only near the end of
        ' Form_Load.
        Me.Visible = False

        Dim loadTimer As New Stopwatch
        loadTimer.Start()

        ' If initialization fails, the End statement stops the application at once, so no later
        ' step of the load runs.
        If Not main.main_Initialize Then End

        loadTimer.Stop()


        ' Keeps the column width factor within 0.5 to 5, the same bounds the Ctrl+Shift+Left/Right
        ' handlers in Form_KeyUp enforce; for example a stored 7 becomes 5.
        If uiColumnWidthFactor < 0.5 Then
            uiColumnWidthFactor = 0.5
        ElseIf uiColumnWidthFactor > 5 Then
            uiColumnWidthFactor = 5
        End If

        If Font.Size < 8 Then
            uiF_NORMAL = New Font(SystemFonts.DialogFont.FontFamily, 8)
            uiF_UNDERLINE = New Font(uiF_NORMAL, FontStyle.Underline)
            uiF_BOLD = New Font(uiF_NORMAL, FontStyle.Bold)
            Font = uiF_NORMAL
        ElseIf Font.Size > 12 Then
            uiF_NORMAL = New Font(SystemFonts.DialogFont.FontFamily, 12)
            uiF_UNDERLINE = New Font(uiF_NORMAL, FontStyle.Underline)
            uiF_BOLD = New Font(uiF_NORMAL, FontStyle.Bold)
            Font = uiF_NORMAL
        End If

        Me.Text = "X4 Builder (" & Application.ProductVersion & ")"

        Me.Font = uiF_NORMAL

        ' Position is restored only when both Top and Left were saved; if either is missing the
        ' form keeps its default placement.
        Dim topSetting = GetSetting(Application.ProductName, "MainForm", "Top", Nothing)
        Dim leftSetting = GetSetting(Application.ProductName, "MainForm", "Left", Nothing)
        If topSetting <> "" And leftSetting <> "" Then
            Me.Top = topSetting
            Me.Left = leftSetting
        End If


        ' GetSetting returns strings that are converted implicitly; width and height fall back to
        ' the minimum size when nothing is stored.
        Me.Width = GetSetting(Application.ProductName, "MainForm", "Width", Me.MinimumSize.Width)
        Me.Height = GetSetting(Application.ProductName, "MainForm", "Height", Me.MinimumSize.Height)
        Me.WindowState = GetSetting(Application.ProductName, "MainForm", "WindowState", FormWindowState.Normal)

        ' These flags are written back in Form_Closed, so a command-line skip switch below is also
        ' saved and carries into later runs.
        globalImportShips = GetSetting(Application.ProductName, "Settings", "importShips", True)
        globalImportEquipments = GetSetting(Application.ProductName, "Settings", "importEquipments", True)


        '========================================================================================================================
        mComplexBar = New bar_Complex(Panel_StationsBar)
        mComplexBar.Complex = mActiveComplex


        '========================================================================================================================
        mComplexList = New page_ComplexList(Panel_StationsList, Scroll_StationsList, TextBox_Stations_Filter)
        ' Nothing means no complex is selected in the list at startup.
        mComplexList.SelectedItemKey = Nothing

        '========================================================================================================================
        mComplexProperties = New page_ComplexProperies(Panel_ComplexProp, Scroll_ComplexProp, TextBox_ComplexProp)
        mComplexProperties.Complex = mActiveComplex
        mComplexProperties.Item = mActiveComplex

        '========================================================================================================================
        mModulesList = New page_ModulesList(Panel_Modules, Scroll_Modules, TextBox_Modules_Filter)
        mBuildCosts = New page_BuildCosts(Panel_BuildProperties, Scroll_BuildProperties, Nothing)

        '========================================================================================================================
        mWareList = New page_WareList(Panel_WareList, Scroll_WareList, TextBox_WareList_Filter)
        mWareProperties = New page_WareProperties(Panel_WareProp, Scroll_WareProp)

        '========================================================================================================================
        mFactionList = New page_FactionList(Panel_FactionList, Scroll_FactionList, TextBox_FactionList_Filter)
        ' The player faction is preselected in the list only when the faction table exists and has
        ' a "player" entry, while the properties page is given the key unconditionally.
        If module_faction.Factions IsNot Nothing Then
            If module_faction.Factions.Contains("player") Then
                mFactionList.Faction = module_faction.Factions("player")
            End If
        End If
        mFactionProperties = New page_FactionProperties(Panel_FactionProp, Scroll_FactionProp)
        mFactionProperties.Faction = "player"

        '========================================================================================================================
        If module_diplomacy.DiplomacyEnabled Then
            ' Diplomacy pages are created only when the feature is enabled; otherwise the tab is
            ' removed and the page fields stay Nothing, which SortChanged checks for.
            mDiplomacyList = New page_DiplomacyList(Panel_Diplomacy_List, Scroll_Diplomacy_List, TextBox_Diplomacy_List_Filter)
            mDiplomacyList.Complex = mActiveComplex
            mDiplomacyProperties = New page_DiplomacyProperties(Panel_Diplocy_Props, Scroll_Diplomacy_Props)
        Else
            Me.Tab_Groups.TabPages.RemoveByKey("tabDiplomacy")
        End If

        '========================================================================================================================
        mShipList = New page_ShipList(Panel_ShipList, Scroll_ShipList, TextBox_ShipList_Filter)
        mShipProperties = New page_ShipProperties(Panel_ShipProp, Scroll_ShipProp)
        mShipComparison = New page_ShipComparison(Panel_Comparison, Scroll_Comparison)

        '========================================================================================================================
        mMap = New page_Map(Panel_Map_Container, ScrollStationInfo, Nothing)

        '========================================================================================================================
        mMilitaryList = New page_Military(Panel_Military, Scroll_Military, TextBox_MilitaryList_Filter)

        '========================================================================================================================

        If module_equipment_mods.EquipmentMods Is Nothing Or module_equipment_mods.EquipmentMods_Defaults Is Nothing Then
            ' Without both equipment mod tables the tab is dropped and no pages are built;
            ' SortChanged applies the same condition before updating them.
            Tab_Groups.TabPages.RemoveByKey("TabEquipmentMods")
        Else
            mEquipModsList = New page_EquipModsList(Panel_EquipmentMods_List, Scroll_EquipmentMods_List, TextBox_EquipmentMods_Filter)
            mEquipModsProperties = New page_EquipModsProperties(Panel_EquipmentMods_Properties, Scroll_EquipmentMods_Properties)
        End If

        '========================================================================================================================

        If module_terraforming.Terraforming Is Nothing Then
            ' Terraforming pages exist only when terraforming data loaded; SortChanged checks the
            ' same module value before updating them.
            Me.Tab_Groups.TabPages.RemoveByKey("tabTerraform")
        Else
            mTerraformingList = New page_TerraformingList(Panel_Terraform_List, Scroll_Teraforming_List, TextBox_Terraforming_Filter)
            mTerraformingProperties = New page_TerraformingProperties(Panel_Terraform_Properties, Scroll_Terraformin_Properties)
        End If

        '========================================================================================================================
        Me.Tab_Groups.TabPages.RemoveByKey("tabMapDefaults")

        Dim comboLang = Me.Combo_Languages
        comboLang.Items.Clear()
        comboLang.DisplayMember = "GetName"
        ' Setting SelectedItem for the current language raises ChangeLanguage, which localizes the
        ' form and rebuilds the sort combo during load.
        For Each lang As translate_Language In module_translate.Languages.Existing
            comboLang.Items.Add(lang)
            If lang.Id = module_translate.Languages.Current Then
                comboLang.SelectedItem = lang
            End If
        Next

        ' Must run after every page is constructed, because selecting an index raises SortChanged,
        ' which calls Update on the pages.
        SetComboSort(0)

        Panel_WareList.Focus()


        If My.Application.CommandLineArgs IsNot Nothing Then
            If My.Application.CommandLineArgs.Count > 0 Then
                ' Known switches clear an import flag; any other argument that names an existing
                ' file is loaded as a complex. Each loaded file becomes the active complex, so
                ' with several files the last one that loads stays active.
                For Each arg In My.Application.CommandLineArgs

                    Select Case arg
                        Case "--skip_import_ships"
                            globalImportShips = False

                        Case "--skip_import_equipments"
                            globalImportEquipments = False

                        Case Else
                            If File.Exists(arg) Then
                                Dim opStatus As OperationStatus = OperationStatus.Undefined
                                Dim complex As xml_node = module_complex.ComplexLoad(opStatus, arg)
                                ' A failed load returns Nothing and the argument is skipped
                                ' without a message; opStatus is not inspected here.
                                If complex IsNot Nothing Then
                                    complex.Update(False)
                                    mActiveComplex = complex
                                    ' The complex is registered under its own "key" value, and
                                    ' that same key selects it in the list below.
                                    Complexes.Add(mActiveComplex, mActiveComplex("key"))
                                    mComplexBar.Complex = mActiveComplex

                                    ' Asks the list to rebuild its groups so the newly added
                                    ' complex appears.
                                    mComplexList.NeedUpdateGroups = True
                                    mComplexList.SelectedItemKey = mActiveComplex("key")
                                    mComplexProperties.Complex = mActiveComplex
                                    mComplexProperties.Item = mActiveComplex
                                    mActiveComplex.Update(False)
                                End If
                            End If
                    End Select
                Next
            End If
        End If

        Me.Tab_Groups.SelectedIndex = 1

        ' The map page is handed the galaxy only after any command-line complexes are loaded.
        Me.mMap.Item = module_map.Galaxy

        ' The top panel is sized to the caption image height, and Panel_Top_Paint draws that image
        ' at its natural size.
        Panel_Top.Height = My.Resources.builder_caption_back.Height

        mDlcPanel = New ui_dlc_panel(Panel_DLC)

        Me.Visible = True
        GC.Collect()
        MyBase.Show()

        ' Extensions are handed to the DLC panel only after the form has been shown.
        mDlcPanel.Extensions = ext.Extensions

        ' Runs last, once the form is visible, so the splitters are positioned against the shown
        ' layout.
        NormalizeSplitters(Me)
    End Sub

    ''' <summary>
    ''' Walks the whole control tree recursively and sets every SplitContainer's splitter to half of
    ''' its width, whatever its orientation; for example a width of 800 gives a distance of 400.
    ''' </summary>
    Private Sub NormalizeSplitters(parent As Control)
        If TypeOf (parent) Is SplitContainer Then
            Dim splitter As SplitContainer = CType(parent, SplitContainer)
            splitter.SplitterDistance = splitter.Width / 2
        End If

        If parent.HasChildren Then
            For Each child As Control In parent.Controls
                NormalizeSplitters(child)
            Next
        End If
    End Sub

    Private Sub Form_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed

        FileWatcher_Release()

        ' Stops any background operation still running before settings are saved.
        If taskOperationThread IsNot Nothing Then taskOperationThread.Abort()

        ' A missing data folder is saved as an empty string, so the stored value is cleared rather
        ' than left over from an earlier run.
        If data_Folder IsNot Nothing Then
            SaveSetting(Application.ProductName, "Settings", "DataPath", data_Folder)
        Else
            SaveSetting(Application.ProductName, "Settings", "DataPath", "")
        End If

        SaveSetting(Application.ProductName, "Settings", "LanguageId", module_translate.Languages.Current)

        SaveSetting(Application.ProductName, "Settings", "FontSize", Me.Font.Size)
        SaveSetting(Application.ProductName, "Settings", "ColumnWidthFactor", uiColumnWidthFactor)

        ' Size and position are saved only in the Normal state, so maximized bounds never
        ' overwrite the restored size used on the next load.
        If Me.WindowState = FormWindowState.Normal Then
            SaveSetting(Application.ProductName, "MainForm", "Width", Me.Width)
            SaveSetting(Application.ProductName, "MainForm", "Height", Me.Height)
            SaveSetting(Application.ProductName, "MainForm", "Top", Me.Top)
            SaveSetting(Application.ProductName, "MainForm", "Left", Me.Left)
        End If
        ' A minimized state is never stored, so the next start opens either normal or maximized.
        If Me.WindowState <> FormWindowState.Minimized Then SaveSetting(Application.ProductName, "MainForm", "WindowState", Me.WindowState)

        SaveSetting(Application.ProductName, "Settings", "exclamPlayer", stationExclamationsPlayer)
        SaveSetting(Application.ProductName, "Settings", "exclamNPC", stationExclamationsNPC)
        SaveSetting(Application.ProductName, "Settings", "importShips", globalImportShips)
        SaveSetting(Application.ProductName, "Settings", "importEquipments", globalImportEquipments)

    End Sub

#End Region

#Region "Key events"

    ''' <summary>
    ''' PageUp and PageDown move the active scrollbar by LargeChange on key-down, clamped to its
    ''' Minimum and Maximum; for example a value of 30 with LargeChange 50 and Minimum 0 goes to 0.
    ''' Home sets 0 and End sets Maximum.
    ''' </summary>
    Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If mActiveScroll IsNot Nothing Then
            Select Case e.KeyValue
                Case Keys.PageUp
                    Dim v = mActiveScroll.Value
                    v -= mActiveScroll.LargeChange
                    If v < mActiveScroll.Minimum Then v = mActiveScroll.Minimum
                    mActiveScroll.Value = v
                Case Keys.PageDown
                    Dim v = mActiveScroll.Value
                    v += mActiveScroll.LargeChange
                    If v > mActiveScroll.Maximum Then v = mActiveScroll.Maximum
                    mActiveScroll.Value = v
                Case Keys.End
                    mActiveScroll.Value = mActiveScroll.Maximum
                Case Keys.Home
                    mActiveScroll.Value = 0
            End Select
        End If

        ' While Alt is held, each key code except Alt itself is appended to mCode as a character.
        ' The comparison needs an exact match, so a wrong key blocks a match until Form_KeyUp
        ' clears the buffer on a key-up without Alt.
        If e.Alt AndAlso e.KeyCode <> Keys.Menu Then
            mCode &= ChrW(e.KeyCode)
            ' A match adds the map defaults and XML viewer tabs and sets mCodeActive.
            If mCode = mSecretCode Then
                addMapDefaults()
                addXMLViewer()
                mCodeActive = True
            End If
        End If

    End Sub


    ''' <summary>
    ''' Ctrl shortcuts for import, new, open and save act only on the first tab; save also needs an
    ''' active complex, and Shift turns it into save-as. The font size shortcuts work on every tab.
    ''' </summary>
    Private Sub Form_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp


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
                Case Keys.Oemplus, Keys.Add
                    Dim fontSize = Me.Font.Size
                    ' Each press grows the font by one point while it is below 12, then rebuilds
                    ' the underline and bold variants from the new normal font so all three stay
                    ' the same size.
                    If fontSize < 12 Then
                        uiF_NORMAL = New Font(SystemFonts.DialogFont.FontFamily, fontSize + 1)
                        uiF_UNDERLINE = New Font(uiF_NORMAL, FontStyle.Underline)
                        uiF_BOLD = New Font(uiF_NORMAL, FontStyle.Bold)
                        Me.Font = uiF_NORMAL
                        ' The caption strip height and drawing are redone and the DLC panel
                        ' refreshed so they follow the new font.
                        Panel_Top.Height = My.Resources.builder_caption_back.Height
                        Panel_Top_Paint(sender, Nothing)
                        mDlcPanel.Refresh()
                    End If
                Case Keys.OemMinus, Keys.Subtract
                    Dim fontSize = Me.Font.Size
                    ' Shrinks by one point while the size is above 8, mirroring the grow branch;
                    ' at 8 a press does nothing.
                    If fontSize > 8 Then
                        uiF_NORMAL = New Font(SystemFonts.DialogFont.FontFamily, fontSize - 1)
                        uiF_UNDERLINE = New Font(uiF_NORMAL, FontStyle.Underline)
                        uiF_BOLD = New Font(uiF_NORMAL, FontStyle.Bold)
                        Me.Font = uiF_NORMAL
                        Panel_Top.Height = My.Resources.builder_caption_back.Height
                        Panel_Top_Paint(sender, Nothing)
                        mDlcPanel.Refresh()
                    End If
            End Select
        End If


        ' KeyData holds the whole combination, so these cases match only exactly Ctrl+Shift+Left
        ' (LButton, MButton and Space sum to the Left key code 37) and Ctrl+Shift+Right (adding
        ' RButton gives 39).
        Select Case e.KeyData
            Case Keys.Control Or Keys.Shift Or Keys.MButton Or Keys.LButton Or Keys.Space
                ' Steps the factor by 0.1, rounded to one decimal so repeated steps do not drift;
                ' going from 5.0 gives 5.1, which is clamped back to 5 without a refresh.
                uiColumnWidthFactor = Math.Round(uiColumnWidthFactor + 0.1, 1)
                If uiColumnWidthFactor > 5 Then
                    uiColumnWidthFactor = 5
                Else
                    Me.Refresh()
                End If

            Case Keys.Control Or Keys.Shift Or Keys.MButton Or Keys.RButton Or Keys.LButton Or Keys.Space
                ' Steps down by 0.1; going from 0.5 gives 0.4, which is clamped back to 0.5
                ' without a refresh.
                uiColumnWidthFactor = Math.Round(uiColumnWidthFactor - 0.1, 1)
                If uiColumnWidthFactor < 0.5 Then
                    uiColumnWidthFactor = 0.5
                Else
                    Me.Refresh()
                End If
        End Select


        ' Up and Down scroll by SmallChange on key-up, so each release moves one step, clamped to
        ' the scrollbar's range.
        If mActiveScroll IsNot Nothing Then
            Select Case e.KeyCode
                Case Keys.Up
                    Dim v = mActiveScroll.Value
                    v -= mActiveScroll.SmallChange
                    If v < mActiveScroll.Minimum Then v = mActiveScroll.Minimum
                    mActiveScroll.Value = v
                Case Keys.Down
                    Dim v = mActiveScroll.Value
                    v += mActiveScroll.SmallChange
                    If v > mActiveScroll.Maximum Then v = mActiveScroll.Maximum
                    mActiveScroll.Value = v
            End Select
        End If

        ' Any key-up without Alt held clears the Alt sequence buffer used in Form_KeyDown.
        If e.Alt = False Then
            mCode = ""
        End If

    End Sub

#End Region

#Region "Language and fonts"

    ''' <summary>
    ''' The form's Tag keeps a translate_Control holding the untranslated caption, created on the
    ''' first call from the current Text. Later calls translate from that stored text, not from the
    ''' caption already shown, so switching languages repeatedly keeps working.
    ''' </summary>
    Private Sub SetFormLocalization()
        Dim trCtr As translate_Control = Me.Tag

        If TypeOf Me.Tag Is translate_Control Then
            trCtr = CType(Me.Tag, translate_Control)
        Else
            trCtr = New translate_Control(Me.Name)
            trCtr.Text = Me.Text
            Me.Tag = trCtr
        End If

        Me.Text = module_translate.Languages.GetText(trCtr.Text)

        If Me.HasChildren = True Then
            For Each ctl As Control In Me.Controls
                ' Each top-level child is passed to translate_Controls together with the form's
                ' tooltip component.
                translate_Controls(ctl, Me.ToolTip1)
            Next
        End If
        ' Rebuilds the sort combo items and keeps the current selection index.
        SetComboSort(Me.Combo_Sort.SelectedIndex)
    End Sub

#End Region

#Region "Form resized event"

    Private Sub Form_Main_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The caption strip's black fill spans the panel width, so it is redrawn whenever the form
        ' size changes.
        Panel_Top_Paint(sender, Nothing)
    End Sub

#End Region

#Region "Language and fonts"

    Private Sub ChangeLanguage(sender As Object, e As System.EventArgs) Handles Combo_Languages.SelectedIndexChanged
        Dim language As translate_Language = Combo_Languages.SelectedItem
        ' The chosen language becomes current before SetFormLocalization reads texts through
        ' module_translate.
        module_translate.Languages.Current = language.Id

        SetFormLocalization()
    End Sub

#End Region

#Region "Operation info"

    ''' <summary>
    ''' When called from another thread the call is re-sent through Invoke to the UI thread with the
    ''' same arguments. A Nothing caption or value leaves that label unchanged. Hiding clears both
    ''' Tags, which otherwise mirror the shown texts.
    ''' </summary>
    Public Sub SetOperationInfo(ByVal caption As String, ByVal value As String, Optional ByVal visible As Boolean = True)
        If Me.InvokeRequired = False Then

            If visible = True Then
                If caption IsNot Nothing Then
                    Me.Label_Loading.Text = caption
                    Me.Label_Loading.Tag = caption
                    Me.Label_Loading.Refresh()
                End If
                If value IsNot Nothing Then
                    Me.Label_LoadValue.Text = value
                    Me.Label_LoadValue.Tag = value
                    Me.Label_LoadValue.Refresh()
                End If
                ' The bottom panel is refreshed only when the loading panel actually changes
                ' visibility.
                If Me.Panel_Loading.Visible = False Then
                    Me.Panel_Loading.Visible = True
                    Me.Panel_Bottom.Refresh()
                End If
            Else
                Me.Panel_Loading.Visible = False
                Me.Panel_Bottom.Refresh()
                Me.Label_Loading.Tag = Nothing
                Me.Label_LoadValue.Tag = Nothing
            End If

        Else
            Me.Invoke(New OperationInfo(AddressOf SetOperationInfo), New Object() {caption, value, visible})
        End If


    End Sub

    ''' <summary>
    ''' Wait shows the wait cursor and every other process value restores the default; cross-thread
    ''' calls are marshalled like SetOperationInfo.
    ''' </summary>
    Private Sub SetCursor(ByVal proccess As ui_draw.AnimatorProcess)
        If Me.InvokeRequired = False Then
            If proccess = ui_draw.AnimatorProcess.Wait Then
                Me.Cursor = Cursors.WaitCursor
            Else
                Me.Cursor = Cursors.Default
            End If
        Else
            Me.Invoke(New OperationCursor(AddressOf SetCursor), New Object() {proccess})
        End If
    End Sub

    Public Sub StatusUpdated(ByVal value As String)
        ' Passing Nothing as the caption changes only the value line and makes the loading panel
        ' visible.
        SetOperationInfo(Nothing, value)
    End Sub

#End Region

#Region "Combo sort"

    Private Sub SetComboSort(ByVal selectedIndex As Integer)
        With Me.Combo_Sort
            .Items.Clear()
            .DisplayMember = "Name"
            .Items.Add(New comboItem("sort_name", "{1001,2809}"))
            .Items.Add(New comboItem("sort_id", "{1001,4823}"))

            ' Setting SelectedIndex raises SortChanged when the index changes, which refreshes
            ' every page.
            .SelectedIndex = selectedIndex
        End With

    End Sub

    Private Sub SortChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Combo_Sort.SelectedIndexChanged

        ' The combo index becomes the sort method: 0 for the name item and 1 for the id item, in
        ' the order they were added.
        uiSORT_METHOD = Combo_Sort.SelectedIndex

        mComplexBar.Update()
        mComplexList.Update()
        mComplexProperties.Update()
        mBuildCosts.Update()
        mModulesList.Update()

        mWareList.Update()
        mWareProperties.Update()

        mFactionList.Update()
        mFactionProperties.Update()

        ' Optional pages are updated only under the same conditions Form_Load used to create them,
        ' so a removed tab's Nothing fields are never touched.
        If mDiplomacyList IsNot Nothing Then
            mDiplomacyList.Update()
            mDiplomacyProperties.Update()
        End If

        mShipList.Update()
        mShipProperties.Update()
        mShipComparison.Update()

        mMap.Update()
        ' Called with Nothing arguments so the map search panel is redrawn with the new sort.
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

#End Region

#Region "Splitters"

    Private Sub Split_SplitterMoved(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles Split_Ware.SplitterMoved, Split_Faction.SplitterMoved, Split_Ships.SplitterMoved, Split_Station.SplitterMoved, Split_Terraform.SplitterMoved, Split_EquipmentMods.SplitterMoved
        ' sender is late-bound and dispatched on its Name; for each splitter, both sides are
        ' refreshed so their contents follow the new split.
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

#End Region

#Region "Top panel"

    ''' <summary>
    ''' Draws into an off-screen buffer and renders it onto the panel in one step. The
    ''' PaintEventArgs are not used, so other handlers call this with Nothing to force a redraw.
    ''' </summary>
    Private Sub Panel_Top_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel_Top.Paint
        Dim bufGraph As BufferedGraphics
        Dim mainGraph As Graphics
        Dim panelGraph As Graphics = Nothing
        Try
            panelGraph = Panel_Top.CreateGraphics()
            bufGraph = BufferedGraphicsManager.Current.Allocate(panelGraph, Panel_Top.DisplayRectangle)
            mainGraph = bufGraph.Graphics
        Catch ex As Exception
            If panelGraph IsNot Nothing Then panelGraph.Dispose()
            Return
        End Try
        mainGraph.Clear(Panel_Top.BackColor)

        '------------------------------------------------------------------------------------------------------
        Dim dxBrushBgd As New SolidBrush(Color.Black)
        ' Fills a black strip across the full panel width at the caption image's height before
        ' drawing the image at its natural size from the top-left corner.
        mainGraph.FillRectangle(dxBrushBgd, 0, 0, Panel_Top.Width, My.Resources.builder_caption_back.Height)

        Dim dxRectBackground = ui_draw.uiGetRectangle(0, 0, My.Resources.builder_caption_back.Width, My.Resources.builder_caption_back.Height)

        '------------------------------------------------------------------------------------------------------
        mainGraph.DrawImage(My.Resources.builder_caption_back, dxRectBackground)

        ' The buffer is rendered before any object is disposed, and the brush and all graphics
        ' objects are released on every normal pass.
        bufGraph.Render(panelGraph)
        dxBrushBgd.Dispose()
        mainGraph.Dispose()
        bufGraph.Dispose()
        panelGraph.Dispose()
    End Sub

    Private Sub Panel_Top_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Panel_Top.MouseMove
        ' Sets Focused on extensions with an image and a non-empty draw rectangle when the pointer
        ' is inside that rectangle, and clears it when outside. The panel is repainted only when
        ' at least one flag changed, so plain movement does not redraw.
        Dim draw As Boolean = False
        If ext.Extensions IsNot Nothing Then
            For Each extItem As ext.Extension In ext.Extensions
                If extItem.Image IsNot Nothing Then
                    If extItem.DrawRect.IsEmpty = False Then

                        If extItem.DrawRect.Contains(e.Location) Then
                            If extItem.Focused = False Then
                                extItem.Focused = True
                                draw = True
                            End If
                        ElseIf extItem.Focused Then
                            extItem.Focused = False
                            draw = True
                        End If

                    End If
                End If
            Next
        End If

        If draw Then Panel_Top_Paint(sender, Nothing)
    End Sub

    Private Sub Panel_Top_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Panel_Top.MouseLeave
        ' On leaving the panel every focused extension is unfocused, with one repaint only if some
        ' flag changed.
        Dim draw As Boolean = False

        If ext.Extensions IsNot Nothing Then
            For Each extItem As ext.Extension In ext.Extensions
                If extItem.Image IsNot Nothing Then
                    If extItem.DrawRect.IsEmpty = False Then
                        If extItem.Focused Then
                            extItem.Focused = False
                            draw = True
                        End If
                    End If
                End If
            Next
        End If

        If draw Then Panel_Top_Paint(sender, Nothing)
    End Sub


#End Region



End Class
