Partial Class Form_Main
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form_Main))
        Me.Panel_Top = New System.Windows.Forms.Panel()
        Me.Panel_DLC = New System.Windows.Forms.Panel()
        Me.Panel_Bottom = New System.Windows.Forms.Panel()
        Me.Panel_Loading = New System.Windows.Forms.Panel()
        Me.Label_LoadValue = New System.Windows.Forms.Label()
        Me.Label_Loading = New System.Windows.Forms.Label()
        Me.Panel_Animation = New System.Windows.Forms.Panel()
        Me.Combo_Sort = New System.Windows.Forms.ComboBox()
        Me.Label_Language = New System.Windows.Forms.Label()
        Me.Combo_Languages = New System.Windows.Forms.ComboBox()
        Me.Label_Sort = New System.Windows.Forms.Label()
        Me.Tab_Groups = New System.Windows.Forms.TabControl()
        Me.tabComplex = New System.Windows.Forms.TabPage()
        Me.Split_Station = New System.Windows.Forms.SplitContainer()
        Me.Panel_StationList_Container = New System.Windows.Forms.Panel()
        Me.Panel_StationsList = New System.Windows.Forms.Panel()
        Me.Scroll_StationsList = New X4Builder.myVScrollBar()
        Me.Panel_Stations_Filter = New System.Windows.Forms.Panel()
        Me.TextBox_Stations_Filter = New System.Windows.Forms.TextBox()
        Me.Label_Stations_Filter = New System.Windows.Forms.Label()
        Me.Panel_StationsBar = New System.Windows.Forms.Panel()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tabProperties = New System.Windows.Forms.TabPage()
        Me.Panel_Complex_Container = New System.Windows.Forms.Panel()
        Me.Panel_ComplexProp = New System.Windows.Forms.Panel()
        Me.Scroll_ComplexProp = New X4Builder.myVScrollBar()
        Me.Panel_Complex_Name = New System.Windows.Forms.Panel()
        Me.TextBox_ComplexProp = New System.Windows.Forms.TextBox()
        Me.Label_Complex_Name = New System.Windows.Forms.Label()
        Me.tabBuildmodules = New System.Windows.Forms.TabPage()
        Me.Panel_Modules_Container = New System.Windows.Forms.Panel()
        Me.Panel_Modules = New System.Windows.Forms.Panel()
        Me.Scroll_Modules = New X4Builder.myVScrollBar()
        Me.Panel_Modules_Filter = New System.Windows.Forms.Panel()
        Me.TextBox_Modules_Filter = New System.Windows.Forms.TextBox()
        Me.Label_Modules_Filter = New System.Windows.Forms.Label()
        Me.tabBuild = New System.Windows.Forms.TabPage()
        Me.Panel_Build_Container = New System.Windows.Forms.Panel()
        Me.Panel_BuildProperties = New System.Windows.Forms.Panel()
        Me.Scroll_BuildProperties = New X4Builder.myVScrollBar()
        Me.tabMap = New System.Windows.Forms.TabPage()
        Me.Panel_Map_Container = New System.Windows.Forms.Panel()
        Me.ScrollStationInfo = New X4Builder.myVScrollBar()
        Me.Panel_MapBar = New System.Windows.Forms.Panel()
        Me.Label_MapInfo = New System.Windows.Forms.Label()
        Me.Panel_MapSearch = New System.Windows.Forms.Panel()
        Me.Text_MapSearch = New System.Windows.Forms.TextBox()
        Me.tabWares = New System.Windows.Forms.TabPage()
        Me.Split_Ware = New System.Windows.Forms.SplitContainer()
        Me.Panel_WareList_Container = New System.Windows.Forms.Panel()
        Me.Panel_WareList = New System.Windows.Forms.Panel()
        Me.Scroll_WareList = New X4Builder.myVScrollBar()
        Me.Panel_WareList_Filter = New System.Windows.Forms.Panel()
        Me.TextBox_WareList_Filter = New System.Windows.Forms.TextBox()
        Me.Label_WareList_Filter = New System.Windows.Forms.Label()
        Me.Panel_Ware_Container = New System.Windows.Forms.Panel()
        Me.Panel_WareProp = New System.Windows.Forms.Panel()
        Me.Scroll_WareProp = New X4Builder.myVScrollBar()
        Me.tabFaction = New System.Windows.Forms.TabPage()
        Me.Split_Faction = New System.Windows.Forms.SplitContainer()
        Me.Panel_FactionList_Container = New System.Windows.Forms.Panel()
        Me.Panel_FactionList = New System.Windows.Forms.Panel()
        Me.Scroll_FactionList = New X4Builder.myVScrollBar()
        Me.Panel_FactionList_Filter = New System.Windows.Forms.Panel()
        Me.TextBox_FactionList_Filter = New System.Windows.Forms.TextBox()
        Me.Label_FactionList_Filter = New System.Windows.Forms.Label()
        Me.Panel_FactionProp_Container = New System.Windows.Forms.Panel()
        Me.Panel_FactionProp = New System.Windows.Forms.Panel()
        Me.Scroll_FactionProp = New X4Builder.myVScrollBar()
        Me.tabDiplomacy = New System.Windows.Forms.TabPage()
        Me.Split_Diplomacy = New System.Windows.Forms.SplitContainer()
        Me.Panel_Diplomacy_List_Container = New System.Windows.Forms.Panel()
        Me.Panel_Diplomacy_List = New System.Windows.Forms.Panel()
        Me.Scroll_Diplomacy_List = New X4Builder.myVScrollBar()
        Me.Panel_Diplomacy_List_Filter = New System.Windows.Forms.Panel()
        Me.TextBox_Diplomacy_List_Filter = New System.Windows.Forms.TextBox()
        Me.Label_Diplomacy_List_Filter = New System.Windows.Forms.Label()
        Me.Panel_Diplomacy_Props_Container = New System.Windows.Forms.Panel()
        Me.Panel_Diplocy_Props = New System.Windows.Forms.Panel()
        Me.Scroll_Diplomacy_Props = New X4Builder.myVScrollBar()
        Me.tabShips = New System.Windows.Forms.TabPage()
        Me.Split_Ships = New System.Windows.Forms.SplitContainer()
        Me.Panel_ShipList_Container = New System.Windows.Forms.Panel()
        Me.Panel_ShipList = New System.Windows.Forms.Panel()
        Me.Scroll_ShipList = New X4Builder.myVScrollBar()
        Me.Panel_ShipList_Filter = New System.Windows.Forms.Panel()
        Me.TextBox_ShipList_Filter = New System.Windows.Forms.TextBox()
        Me.Label_ShipList_Filter = New System.Windows.Forms.Label()
        Me.TabShipProps = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Panel_ShipProp_Container = New System.Windows.Forms.Panel()
        Me.Panel_ShipProp = New System.Windows.Forms.Panel()
        Me.Scroll_ShipProp = New X4Builder.myVScrollBar()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Panel_Comparison_Container = New System.Windows.Forms.Panel()
        Me.Panel_Comparison = New System.Windows.Forms.Panel()
        Me.Scroll_Comparison = New X4Builder.myVScrollBar()
        Me.tabMilitary = New System.Windows.Forms.TabPage()
        Me.Panel_Military = New System.Windows.Forms.Panel()
        Me.Panel_MilitaryList_Filter = New System.Windows.Forms.Panel()
        Me.TextBox_MilitaryList_Filter = New System.Windows.Forms.TextBox()
        Me.Label_MilitaryList_Filter = New System.Windows.Forms.Label()
        Me.Scroll_Military = New X4Builder.myVScrollBar()
        Me.TabEquipmentMods = New System.Windows.Forms.TabPage()
        Me.Split_EquipmentMods = New System.Windows.Forms.SplitContainer()
        Me.Panel_EquipmentMods = New System.Windows.Forms.Panel()
        Me.Panel_EquipmentMods_List = New System.Windows.Forms.Panel()
        Me.Scroll_EquipmentMods_List = New X4Builder.myVScrollBar()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.TextBox_EquipmentMods_Filter = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel_EquipmentMods_Properties = New System.Windows.Forms.Panel()
        Me.Scroll_EquipmentMods_Properties = New X4Builder.myVScrollBar()
        Me.tabTerraform = New System.Windows.Forms.TabPage()
        Me.Split_Terraform = New System.Windows.Forms.SplitContainer()
        Me.Panel_Terraforming = New System.Windows.Forms.Panel()
        Me.Panel_Terraform_List = New System.Windows.Forms.Panel()
        Me.Scroll_Teraforming_List = New X4Builder.myVScrollBar()
        Me.Panel_Terraforming_Filter = New System.Windows.Forms.Panel()
        Me.TextBox_Terraforming_Filter = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel_Terraform_Properties = New System.Windows.Forms.Panel()
        Me.Scroll_Terraformin_Properties = New X4Builder.myVScrollBar()
        Me.tabMapDefaults = New System.Windows.Forms.TabPage()
        Me.Panel_MapDefauls_Container = New System.Windows.Forms.Panel()
        Me.Panel_MapDefaults = New System.Windows.Forms.Panel()
        Me.Scroll_MapDefaults = New X4Builder.myVScrollBar()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel_Tabs = New System.Windows.Forms.Panel()
        Me.StationToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel_Top.SuspendLayout()
        Me.Panel_Bottom.SuspendLayout()
        Me.Panel_Loading.SuspendLayout()
        Me.Tab_Groups.SuspendLayout()
        Me.tabComplex.SuspendLayout()
        CType(Me.Split_Station, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Split_Station.Panel1.SuspendLayout()
        Me.Split_Station.Panel2.SuspendLayout()
        Me.Split_Station.SuspendLayout()
        Me.Panel_StationList_Container.SuspendLayout()
        Me.Panel_Stations_Filter.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.tabProperties.SuspendLayout()
        Me.Panel_Complex_Container.SuspendLayout()
        Me.Panel_Complex_Name.SuspendLayout()
        Me.tabBuildmodules.SuspendLayout()
        Me.Panel_Modules_Container.SuspendLayout()
        Me.Panel_Modules_Filter.SuspendLayout()
        Me.tabBuild.SuspendLayout()
        Me.Panel_Build_Container.SuspendLayout()
        Me.tabMap.SuspendLayout()
        Me.Panel_Map_Container.SuspendLayout()
        Me.Panel_MapBar.SuspendLayout()
        Me.Panel_MapSearch.SuspendLayout()
        Me.tabWares.SuspendLayout()
        CType(Me.Split_Ware, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Split_Ware.Panel1.SuspendLayout()
        Me.Split_Ware.Panel2.SuspendLayout()
        Me.Split_Ware.SuspendLayout()
        Me.Panel_WareList_Container.SuspendLayout()
        Me.Panel_WareList_Filter.SuspendLayout()
        Me.Panel_Ware_Container.SuspendLayout()
        Me.tabFaction.SuspendLayout()
        CType(Me.Split_Faction, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Split_Faction.Panel1.SuspendLayout()
        Me.Split_Faction.Panel2.SuspendLayout()
        Me.Split_Faction.SuspendLayout()
        Me.Panel_FactionList_Container.SuspendLayout()
        Me.Panel_FactionList_Filter.SuspendLayout()
        Me.Panel_FactionProp_Container.SuspendLayout()
        Me.tabDiplomacy.SuspendLayout()
        CType(Me.Split_Diplomacy, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Split_Diplomacy.Panel1.SuspendLayout()
        Me.Split_Diplomacy.Panel2.SuspendLayout()
        Me.Split_Diplomacy.SuspendLayout()
        Me.Panel_Diplomacy_List_Container.SuspendLayout()
        Me.Panel_Diplomacy_List_Filter.SuspendLayout()
        Me.Panel_Diplomacy_Props_Container.SuspendLayout()
        Me.tabShips.SuspendLayout()
        CType(Me.Split_Ships, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Split_Ships.Panel1.SuspendLayout()
        Me.Split_Ships.Panel2.SuspendLayout()
        Me.Split_Ships.SuspendLayout()
        Me.Panel_ShipList_Container.SuspendLayout()
        Me.Panel_ShipList_Filter.SuspendLayout()
        Me.TabShipProps.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.Panel_ShipProp_Container.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.Panel_Comparison_Container.SuspendLayout()
        Me.tabMilitary.SuspendLayout()
        Me.Panel_MilitaryList_Filter.SuspendLayout()
        Me.TabEquipmentMods.SuspendLayout()
        CType(Me.Split_EquipmentMods, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Split_EquipmentMods.Panel1.SuspendLayout()
        Me.Split_EquipmentMods.Panel2.SuspendLayout()
        Me.Split_EquipmentMods.SuspendLayout()
        Me.Panel_EquipmentMods.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.tabTerraform.SuspendLayout()
        CType(Me.Split_Terraform, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Split_Terraform.Panel1.SuspendLayout()
        Me.Split_Terraform.Panel2.SuspendLayout()
        Me.Split_Terraform.SuspendLayout()
        Me.Panel_Terraforming.SuspendLayout()
        Me.Panel_Terraforming_Filter.SuspendLayout()
        Me.tabMapDefaults.SuspendLayout()
        Me.Panel_MapDefauls_Container.SuspendLayout()
        Me.Panel_Tabs.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel_Top
        '
        Me.Panel_Top.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.Panel_Top.Controls.Add(Me.Panel_DLC)
        Me.Panel_Top.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel_Top.Location = New System.Drawing.Point(0, 0)
        Me.Panel_Top.Name = "Panel_Top"
        Me.Panel_Top.Padding = New System.Windows.Forms.Padding(0, 0, 11, 0)
        Me.Panel_Top.Size = New System.Drawing.Size(1174, 46)
        Me.Panel_Top.TabIndex = 0
        '
        'Panel_DLC
        '
        Me.Panel_DLC.BackColor = System.Drawing.Color.Black
        Me.Panel_DLC.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel_DLC.Location = New System.Drawing.Point(938, 0)
        Me.Panel_DLC.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel_DLC.Name = "Panel_DLC"
        Me.Panel_DLC.Size = New System.Drawing.Size(225, 46)
        Me.Panel_DLC.TabIndex = 0
        '
        'Panel_Bottom
        '
        Me.Panel_Bottom.Controls.Add(Me.Panel_Loading)
        Me.Panel_Bottom.Controls.Add(Me.Combo_Sort)
        Me.Panel_Bottom.Controls.Add(Me.Label_Language)
        Me.Panel_Bottom.Controls.Add(Me.Combo_Languages)
        Me.Panel_Bottom.Controls.Add(Me.Label_Sort)
        Me.Panel_Bottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_Bottom.Location = New System.Drawing.Point(0, 535)
        Me.Panel_Bottom.Name = "Panel_Bottom"
        Me.Panel_Bottom.Padding = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.Panel_Bottom.Size = New System.Drawing.Size(1174, 26)
        Me.Panel_Bottom.TabIndex = 1
        '
        'Panel_Loading
        '
        Me.Panel_Loading.Controls.Add(Me.Label_LoadValue)
        Me.Panel_Loading.Controls.Add(Me.Label_Loading)
        Me.Panel_Loading.Controls.Add(Me.Panel_Animation)
        Me.Panel_Loading.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Loading.Location = New System.Drawing.Point(179, 3)
        Me.Panel_Loading.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel_Loading.Name = "Panel_Loading"
        Me.Panel_Loading.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_Loading.Size = New System.Drawing.Size(766, 20)
        Me.Panel_Loading.TabIndex = 7
        Me.Panel_Loading.Visible = False
        '
        'Label_LoadValue
        '
        Me.Label_LoadValue.AutoSize = True
        Me.Label_LoadValue.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label_LoadValue.Location = New System.Drawing.Point(69, 0)
        Me.Label_LoadValue.Name = "Label_LoadValue"
        Me.Label_LoadValue.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.Label_LoadValue.Size = New System.Drawing.Size(21, 17)
        Me.Label_LoadValue.TabIndex = 8
        Me.Label_LoadValue.Text = "0%"
        '
        'Label_Loading
        '
        Me.Label_Loading.AutoSize = True
        Me.Label_Loading.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label_Loading.Location = New System.Drawing.Point(25, 0)
        Me.Label_Loading.Name = "Label_Loading"
        Me.Label_Loading.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.Label_Loading.Size = New System.Drawing.Size(44, 17)
        Me.Label_Loading.TabIndex = 7
        Me.Label_Loading.Text = "loading:"
        '
        'Panel_Animation
        '
        Me.Panel_Animation.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel_Animation.Location = New System.Drawing.Point(5, 0)
        Me.Panel_Animation.Name = "Panel_Animation"
        Me.Panel_Animation.Size = New System.Drawing.Size(20, 20)
        Me.Panel_Animation.TabIndex = 9
        '
        'Combo_Sort
        '
        Me.Combo_Sort.Dock = System.Windows.Forms.DockStyle.Left
        Me.Combo_Sort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Combo_Sort.FormattingEnabled = True
        Me.Combo_Sort.Location = New System.Drawing.Point(79, 3)
        Me.Combo_Sort.Name = "Combo_Sort"
        Me.Combo_Sort.Size = New System.Drawing.Size(100, 21)
        Me.Combo_Sort.TabIndex = 5
        '
        'Label_Language
        '
        Me.Label_Language.AutoSize = True
        Me.Label_Language.Dock = System.Windows.Forms.DockStyle.Right
        Me.Label_Language.Location = New System.Drawing.Point(945, 3)
        Me.Label_Language.Name = "Label_Language"
        Me.Label_Language.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.Label_Language.Size = New System.Drawing.Size(69, 17)
        Me.Label_Language.TabIndex = 2
        Me.Label_Language.Text = "{1001,7236}:"
        '
        'Combo_Languages
        '
        Me.Combo_Languages.Dock = System.Windows.Forms.DockStyle.Right
        Me.Combo_Languages.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Combo_Languages.FormattingEnabled = True
        Me.Combo_Languages.Location = New System.Drawing.Point(1014, 3)
        Me.Combo_Languages.Name = "Combo_Languages"
        Me.Combo_Languages.Size = New System.Drawing.Size(150, 21)
        Me.Combo_Languages.TabIndex = 3
        '
        'Label_Sort
        '
        Me.Label_Sort.AutoSize = True
        Me.Label_Sort.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label_Sort.Location = New System.Drawing.Point(10, 3)
        Me.Label_Sort.Name = "Label_Sort"
        Me.Label_Sort.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.Label_Sort.Size = New System.Drawing.Size(69, 17)
        Me.Label_Sort.TabIndex = 6
        Me.Label_Sort.Text = "{1001,2906}:"
        '
        'Tab_Groups
        '
        Me.Tab_Groups.Controls.Add(Me.tabComplex)
        Me.Tab_Groups.Controls.Add(Me.tabMap)
        Me.Tab_Groups.Controls.Add(Me.tabWares)
        Me.Tab_Groups.Controls.Add(Me.tabFaction)
        Me.Tab_Groups.Controls.Add(Me.tabDiplomacy)
        Me.Tab_Groups.Controls.Add(Me.tabShips)
        Me.Tab_Groups.Controls.Add(Me.tabMilitary)
        Me.Tab_Groups.Controls.Add(Me.TabEquipmentMods)
        Me.Tab_Groups.Controls.Add(Me.tabTerraform)
        Me.Tab_Groups.Controls.Add(Me.tabMapDefaults)
        Me.Tab_Groups.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Tab_Groups.Location = New System.Drawing.Point(5, 0)
        Me.Tab_Groups.Name = "Tab_Groups"
        Me.Tab_Groups.SelectedIndex = 0
        Me.Tab_Groups.Size = New System.Drawing.Size(1164, 489)
        Me.Tab_Groups.TabIndex = 2
        '
        'tabComplex
        '
        Me.tabComplex.BackColor = System.Drawing.SystemColors.Control
        Me.tabComplex.Controls.Add(Me.Split_Station)
        Me.tabComplex.Location = New System.Drawing.Point(4, 22)
        Me.tabComplex.Name = "tabComplex"
        Me.tabComplex.Padding = New System.Windows.Forms.Padding(10)
        Me.tabComplex.Size = New System.Drawing.Size(1156, 463)
        Me.tabComplex.TabIndex = 4
        Me.tabComplex.Text = "{20102,1011}"
        '
        'Split_Station
        '
        Me.Split_Station.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Split_Station.Location = New System.Drawing.Point(10, 10)
        Me.Split_Station.Name = "Split_Station"
        '
        'Split_Station.Panel1
        '
        Me.Split_Station.Panel1.Controls.Add(Me.Panel_StationList_Container)
        Me.Split_Station.Panel1.Controls.Add(Me.Panel_Stations_Filter)
        Me.Split_Station.Panel1.Controls.Add(Me.Panel_StationsBar)
        Me.Split_Station.Panel1MinSize = 280
        '
        'Split_Station.Panel2
        '
        Me.Split_Station.Panel2.Controls.Add(Me.TabControl1)
        Me.Split_Station.Panel2MinSize = 280
        Me.Split_Station.Size = New System.Drawing.Size(1136, 443)
        Me.Split_Station.SplitterDistance = 528
        Me.Split_Station.SplitterWidth = 10
        Me.Split_Station.TabIndex = 0
        '
        'Panel_StationList_Container
        '
        Me.Panel_StationList_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_StationList_Container.Controls.Add(Me.Panel_StationsList)
        Me.Panel_StationList_Container.Controls.Add(Me.Scroll_StationsList)
        Me.Panel_StationList_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_StationList_Container.Location = New System.Drawing.Point(0, 30)
        Me.Panel_StationList_Container.Name = "Panel_StationList_Container"
        Me.Panel_StationList_Container.Size = New System.Drawing.Size(528, 387)
        Me.Panel_StationList_Container.TabIndex = 0
        '
        'Panel_StationsList
        '
        Me.Panel_StationsList.BackColor = System.Drawing.Color.White
        Me.Panel_StationsList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_StationsList.Location = New System.Drawing.Point(0, 0)
        Me.Panel_StationsList.Name = "Panel_StationsList"
        Me.Panel_StationsList.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_StationsList.Size = New System.Drawing.Size(510, 383)
        Me.Panel_StationsList.TabIndex = 1
        '
        'Scroll_StationsList
        '
        Me.Scroll_StationsList.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_StationsList.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_StationsList.LargeChange = 10
        Me.Scroll_StationsList.Location = New System.Drawing.Point(510, 0)
        Me.Scroll_StationsList.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_StationsList.Maximum = CType(100, Long)
        Me.Scroll_StationsList.Minimum = CType(0, Long)
        Me.Scroll_StationsList.Name = "Scroll_StationsList"
        Me.Scroll_StationsList.Size = New System.Drawing.Size(14, 383)
        Me.Scroll_StationsList.SmallChange = 1
        Me.Scroll_StationsList.TabIndex = 0
        Me.Scroll_StationsList.Value = CType(50, Long)
        '
        'Panel_Stations_Filter
        '
        Me.Panel_Stations_Filter.Controls.Add(Me.TextBox_Stations_Filter)
        Me.Panel_Stations_Filter.Controls.Add(Me.Label_Stations_Filter)
        Me.Panel_Stations_Filter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_Stations_Filter.Location = New System.Drawing.Point(0, 417)
        Me.Panel_Stations_Filter.Name = "Panel_Stations_Filter"
        Me.Panel_Stations_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 5)
        Me.Panel_Stations_Filter.Size = New System.Drawing.Size(528, 26)
        Me.Panel_Stations_Filter.TabIndex = 5
        '
        'TextBox_Stations_Filter
        '
        Me.TextBox_Stations_Filter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_Stations_Filter.Location = New System.Drawing.Point(69, 3)
        Me.TextBox_Stations_Filter.Name = "TextBox_Stations_Filter"
        Me.TextBox_Stations_Filter.Size = New System.Drawing.Size(459, 20)
        Me.TextBox_Stations_Filter.TabIndex = 6
        '
        'Label_Stations_Filter
        '
        Me.Label_Stations_Filter.AutoSize = True
        Me.Label_Stations_Filter.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label_Stations_Filter.Location = New System.Drawing.Point(0, 3)
        Me.Label_Stations_Filter.Name = "Label_Stations_Filter"
        Me.Label_Stations_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label_Stations_Filter.Size = New System.Drawing.Size(69, 16)
        Me.Label_Stations_Filter.TabIndex = 5
        Me.Label_Stations_Filter.Text = "{1001,3223}:"
        '
        'Panel_StationsBar
        '
        Me.Panel_StationsBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel_StationsBar.Location = New System.Drawing.Point(0, 0)
        Me.Panel_StationsBar.Name = "Panel_StationsBar"
        Me.Panel_StationsBar.Size = New System.Drawing.Size(528, 30)
        Me.Panel_StationsBar.TabIndex = 2
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tabProperties)
        Me.TabControl1.Controls.Add(Me.tabBuildmodules)
        Me.TabControl1.Controls.Add(Me.tabBuild)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(598, 443)
        Me.TabControl1.TabIndex = 0
        '
        'tabProperties
        '
        Me.tabProperties.BackColor = System.Drawing.SystemColors.Control
        Me.tabProperties.Controls.Add(Me.Panel_Complex_Container)
        Me.tabProperties.Controls.Add(Me.Panel_Complex_Name)
        Me.tabProperties.Location = New System.Drawing.Point(4, 22)
        Me.tabProperties.Name = "tabProperties"
        Me.tabProperties.Padding = New System.Windows.Forms.Padding(10)
        Me.tabProperties.Size = New System.Drawing.Size(590, 417)
        Me.tabProperties.TabIndex = 0
        Me.tabProperties.Text = "{1001,2427}"
        '
        'Panel_Complex_Container
        '
        Me.Panel_Complex_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Complex_Container.Controls.Add(Me.Panel_ComplexProp)
        Me.Panel_Complex_Container.Controls.Add(Me.Scroll_ComplexProp)
        Me.Panel_Complex_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Complex_Container.Location = New System.Drawing.Point(10, 10)
        Me.Panel_Complex_Container.Name = "Panel_Complex_Container"
        Me.Panel_Complex_Container.Size = New System.Drawing.Size(570, 371)
        Me.Panel_Complex_Container.TabIndex = 7
        '
        'Panel_ComplexProp
        '
        Me.Panel_ComplexProp.BackColor = System.Drawing.Color.White
        Me.Panel_ComplexProp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_ComplexProp.Location = New System.Drawing.Point(0, 0)
        Me.Panel_ComplexProp.Name = "Panel_ComplexProp"
        Me.Panel_ComplexProp.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_ComplexProp.Size = New System.Drawing.Size(552, 367)
        Me.Panel_ComplexProp.TabIndex = 1
        '
        'Scroll_ComplexProp
        '
        Me.Scroll_ComplexProp.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_ComplexProp.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_ComplexProp.LargeChange = 10
        Me.Scroll_ComplexProp.Location = New System.Drawing.Point(552, 0)
        Me.Scroll_ComplexProp.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_ComplexProp.Maximum = CType(100, Long)
        Me.Scroll_ComplexProp.Minimum = CType(0, Long)
        Me.Scroll_ComplexProp.Name = "Scroll_ComplexProp"
        Me.Scroll_ComplexProp.Size = New System.Drawing.Size(14, 367)
        Me.Scroll_ComplexProp.SmallChange = 1
        Me.Scroll_ComplexProp.TabIndex = 0
        Me.Scroll_ComplexProp.Value = CType(50, Long)
        '
        'Panel_Complex_Name
        '
        Me.Panel_Complex_Name.Controls.Add(Me.TextBox_ComplexProp)
        Me.Panel_Complex_Name.Controls.Add(Me.Label_Complex_Name)
        Me.Panel_Complex_Name.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_Complex_Name.Location = New System.Drawing.Point(10, 381)
        Me.Panel_Complex_Name.Name = "Panel_Complex_Name"
        Me.Panel_Complex_Name.Padding = New System.Windows.Forms.Padding(0, 3, 0, 5)
        Me.Panel_Complex_Name.Size = New System.Drawing.Size(570, 26)
        Me.Panel_Complex_Name.TabIndex = 6
        '
        'TextBox_ComplexProp
        '
        Me.TextBox_ComplexProp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_ComplexProp.Location = New System.Drawing.Point(69, 3)
        Me.TextBox_ComplexProp.Name = "TextBox_ComplexProp"
        Me.TextBox_ComplexProp.Size = New System.Drawing.Size(501, 20)
        Me.TextBox_ComplexProp.TabIndex = 6
        '
        'Label_Complex_Name
        '
        Me.Label_Complex_Name.AutoSize = True
        Me.Label_Complex_Name.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label_Complex_Name.Location = New System.Drawing.Point(0, 3)
        Me.Label_Complex_Name.Name = "Label_Complex_Name"
        Me.Label_Complex_Name.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label_Complex_Name.Size = New System.Drawing.Size(69, 16)
        Me.Label_Complex_Name.TabIndex = 5
        Me.Label_Complex_Name.Text = "{1001,2809}:"
        '
        'tabBuildmodules
        '
        Me.tabBuildmodules.BackColor = System.Drawing.SystemColors.Control
        Me.tabBuildmodules.Controls.Add(Me.Panel_Modules_Container)
        Me.tabBuildmodules.Controls.Add(Me.Panel_Modules_Filter)
        Me.tabBuildmodules.Location = New System.Drawing.Point(4, 22)
        Me.tabBuildmodules.Name = "tabBuildmodules"
        Me.tabBuildmodules.Padding = New System.Windows.Forms.Padding(10)
        Me.tabBuildmodules.Size = New System.Drawing.Size(590, 417)
        Me.tabBuildmodules.TabIndex = 1
        Me.tabBuildmodules.Text = "{1001,2439}"
        '
        'Panel_Modules_Container
        '
        Me.Panel_Modules_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Modules_Container.Controls.Add(Me.Panel_Modules)
        Me.Panel_Modules_Container.Controls.Add(Me.Scroll_Modules)
        Me.Panel_Modules_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Modules_Container.Location = New System.Drawing.Point(10, 10)
        Me.Panel_Modules_Container.Name = "Panel_Modules_Container"
        Me.Panel_Modules_Container.Size = New System.Drawing.Size(570, 371)
        Me.Panel_Modules_Container.TabIndex = 0
        '
        'Panel_Modules
        '
        Me.Panel_Modules.BackColor = System.Drawing.Color.White
        Me.Panel_Modules.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Modules.Location = New System.Drawing.Point(0, 0)
        Me.Panel_Modules.Name = "Panel_Modules"
        Me.Panel_Modules.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_Modules.Size = New System.Drawing.Size(552, 367)
        Me.Panel_Modules.TabIndex = 1
        '
        'Scroll_Modules
        '
        Me.Scroll_Modules.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_Modules.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_Modules.LargeChange = 10
        Me.Scroll_Modules.Location = New System.Drawing.Point(552, 0)
        Me.Scroll_Modules.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_Modules.Maximum = CType(100, Long)
        Me.Scroll_Modules.Minimum = CType(0, Long)
        Me.Scroll_Modules.Name = "Scroll_Modules"
        Me.Scroll_Modules.Size = New System.Drawing.Size(14, 367)
        Me.Scroll_Modules.SmallChange = 1
        Me.Scroll_Modules.TabIndex = 0
        Me.Scroll_Modules.Value = CType(50, Long)
        '
        'Panel_Modules_Filter
        '
        Me.Panel_Modules_Filter.Controls.Add(Me.TextBox_Modules_Filter)
        Me.Panel_Modules_Filter.Controls.Add(Me.Label_Modules_Filter)
        Me.Panel_Modules_Filter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_Modules_Filter.Location = New System.Drawing.Point(10, 381)
        Me.Panel_Modules_Filter.Name = "Panel_Modules_Filter"
        Me.Panel_Modules_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 5)
        Me.Panel_Modules_Filter.Size = New System.Drawing.Size(570, 26)
        Me.Panel_Modules_Filter.TabIndex = 4
        '
        'TextBox_Modules_Filter
        '
        Me.TextBox_Modules_Filter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_Modules_Filter.Location = New System.Drawing.Point(69, 3)
        Me.TextBox_Modules_Filter.Name = "TextBox_Modules_Filter"
        Me.TextBox_Modules_Filter.Size = New System.Drawing.Size(501, 20)
        Me.TextBox_Modules_Filter.TabIndex = 6
        '
        'Label_Modules_Filter
        '
        Me.Label_Modules_Filter.AutoSize = True
        Me.Label_Modules_Filter.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label_Modules_Filter.Location = New System.Drawing.Point(0, 3)
        Me.Label_Modules_Filter.Name = "Label_Modules_Filter"
        Me.Label_Modules_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label_Modules_Filter.Size = New System.Drawing.Size(69, 16)
        Me.Label_Modules_Filter.TabIndex = 5
        Me.Label_Modules_Filter.Text = "{1001,3223}:"
        '
        'tabBuild
        '
        Me.tabBuild.BackColor = System.Drawing.SystemColors.Control
        Me.tabBuild.Controls.Add(Me.Panel_Build_Container)
        Me.tabBuild.Location = New System.Drawing.Point(4, 22)
        Me.tabBuild.Name = "tabBuild"
        Me.tabBuild.Padding = New System.Windows.Forms.Padding(10)
        Me.tabBuild.Size = New System.Drawing.Size(590, 417)
        Me.tabBuild.TabIndex = 2
        Me.tabBuild.Text = "{1001,2440}"
        '
        'Panel_Build_Container
        '
        Me.Panel_Build_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Build_Container.Controls.Add(Me.Panel_BuildProperties)
        Me.Panel_Build_Container.Controls.Add(Me.Scroll_BuildProperties)
        Me.Panel_Build_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Build_Container.Location = New System.Drawing.Point(10, 10)
        Me.Panel_Build_Container.Name = "Panel_Build_Container"
        Me.Panel_Build_Container.Size = New System.Drawing.Size(570, 397)
        Me.Panel_Build_Container.TabIndex = 8
        '
        'Panel_BuildProperties
        '
        Me.Panel_BuildProperties.BackColor = System.Drawing.Color.White
        Me.Panel_BuildProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_BuildProperties.Location = New System.Drawing.Point(0, 0)
        Me.Panel_BuildProperties.Name = "Panel_BuildProperties"
        Me.Panel_BuildProperties.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_BuildProperties.Size = New System.Drawing.Size(552, 393)
        Me.Panel_BuildProperties.TabIndex = 1
        '
        'Scroll_BuildProperties
        '
        Me.Scroll_BuildProperties.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_BuildProperties.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_BuildProperties.LargeChange = 10
        Me.Scroll_BuildProperties.Location = New System.Drawing.Point(552, 0)
        Me.Scroll_BuildProperties.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_BuildProperties.Maximum = CType(100, Long)
        Me.Scroll_BuildProperties.Minimum = CType(0, Long)
        Me.Scroll_BuildProperties.Name = "Scroll_BuildProperties"
        Me.Scroll_BuildProperties.Size = New System.Drawing.Size(14, 393)
        Me.Scroll_BuildProperties.SmallChange = 1
        Me.Scroll_BuildProperties.TabIndex = 0
        Me.Scroll_BuildProperties.Value = CType(50, Long)
        '
        'tabMap
        '
        Me.tabMap.BackColor = System.Drawing.SystemColors.Control
        Me.tabMap.Controls.Add(Me.Panel_Map_Container)
        Me.tabMap.Controls.Add(Me.Panel_MapBar)
        Me.tabMap.Location = New System.Drawing.Point(4, 22)
        Me.tabMap.Name = "tabMap"
        Me.tabMap.Padding = New System.Windows.Forms.Padding(10)
        Me.tabMap.Size = New System.Drawing.Size(1156, 463)
        Me.tabMap.TabIndex = 5
        Me.tabMap.Text = "{1001,3245}"
        '
        'Panel_Map_Container
        '
        Me.Panel_Map_Container.BackColor = System.Drawing.Color.Black
        Me.Panel_Map_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Map_Container.Controls.Add(Me.ScrollStationInfo)
        Me.Panel_Map_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Map_Container.Location = New System.Drawing.Point(10, 40)
        Me.Panel_Map_Container.Name = "Panel_Map_Container"
        Me.Panel_Map_Container.Size = New System.Drawing.Size(1136, 413)
        Me.Panel_Map_Container.TabIndex = 0
        '
        'ScrollStationInfo
        '
        Me.ScrollStationInfo.BackColor = System.Drawing.Color.Black
        Me.ScrollStationInfo.ForeColor = System.Drawing.Color.DodgerBlue
        Me.ScrollStationInfo.LargeChange = 10
        Me.ScrollStationInfo.Location = New System.Drawing.Point(59, 76)
        Me.ScrollStationInfo.Margin = New System.Windows.Forms.Padding(4)
        Me.ScrollStationInfo.Maximum = CType(100, Long)
        Me.ScrollStationInfo.Minimum = CType(0, Long)
        Me.ScrollStationInfo.Name = "ScrollStationInfo"
        Me.ScrollStationInfo.Size = New System.Drawing.Size(14, 97)
        Me.ScrollStationInfo.SmallChange = 1
        Me.ScrollStationInfo.TabIndex = 0
        Me.ScrollStationInfo.Value = CType(50, Long)
        Me.ScrollStationInfo.Visible = False
        '
        'Panel_MapBar
        '
        Me.Panel_MapBar.Controls.Add(Me.Label_MapInfo)
        Me.Panel_MapBar.Controls.Add(Me.Panel_MapSearch)
        Me.Panel_MapBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel_MapBar.Location = New System.Drawing.Point(10, 10)
        Me.Panel_MapBar.Name = "Panel_MapBar"
        Me.Panel_MapBar.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        Me.Panel_MapBar.Size = New System.Drawing.Size(1136, 30)
        Me.Panel_MapBar.TabIndex = 1
        '
        'Label_MapInfo
        '
        Me.Label_MapInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label_MapInfo.Location = New System.Drawing.Point(2, 4)
        Me.Label_MapInfo.Name = "Label_MapInfo"
        Me.Label_MapInfo.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.Label_MapInfo.Size = New System.Drawing.Size(857, 22)
        Me.Label_MapInfo.TabIndex = 8
        '
        'Panel_MapSearch
        '
        Me.Panel_MapSearch.Controls.Add(Me.Text_MapSearch)
        Me.Panel_MapSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel_MapSearch.Location = New System.Drawing.Point(859, 4)
        Me.Panel_MapSearch.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel_MapSearch.Name = "Panel_MapSearch"
        Me.Panel_MapSearch.Size = New System.Drawing.Size(275, 22)
        Me.Panel_MapSearch.TabIndex = 9
        '
        'Text_MapSearch
        '
        Me.Text_MapSearch.Location = New System.Drawing.Point(29, 0)
        Me.Text_MapSearch.Name = "Text_MapSearch"
        Me.Text_MapSearch.Size = New System.Drawing.Size(200, 20)
        Me.Text_MapSearch.TabIndex = 0
        '
        'tabWares
        '
        Me.tabWares.BackColor = System.Drawing.SystemColors.Control
        Me.tabWares.Controls.Add(Me.Split_Ware)
        Me.tabWares.Location = New System.Drawing.Point(4, 22)
        Me.tabWares.Name = "tabWares"
        Me.tabWares.Padding = New System.Windows.Forms.Padding(10)
        Me.tabWares.Size = New System.Drawing.Size(1156, 463)
        Me.tabWares.TabIndex = 0
        Me.tabWares.Text = "{1001,46}"
        '
        'Split_Ware
        '
        Me.Split_Ware.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Split_Ware.Location = New System.Drawing.Point(10, 10)
        Me.Split_Ware.Name = "Split_Ware"
        '
        'Split_Ware.Panel1
        '
        Me.Split_Ware.Panel1.Controls.Add(Me.Panel_WareList_Container)
        Me.Split_Ware.Panel1.Controls.Add(Me.Panel_WareList_Filter)
        Me.Split_Ware.Panel1MinSize = 280
        '
        'Split_Ware.Panel2
        '
        Me.Split_Ware.Panel2.Controls.Add(Me.Panel_Ware_Container)
        Me.Split_Ware.Panel2MinSize = 280
        Me.Split_Ware.Size = New System.Drawing.Size(1136, 443)
        Me.Split_Ware.SplitterDistance = 563
        Me.Split_Ware.SplitterWidth = 10
        Me.Split_Ware.TabIndex = 0
        '
        'Panel_WareList_Container
        '
        Me.Panel_WareList_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_WareList_Container.Controls.Add(Me.Panel_WareList)
        Me.Panel_WareList_Container.Controls.Add(Me.Scroll_WareList)
        Me.Panel_WareList_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_WareList_Container.Location = New System.Drawing.Point(0, 0)
        Me.Panel_WareList_Container.Name = "Panel_WareList_Container"
        Me.Panel_WareList_Container.Size = New System.Drawing.Size(563, 417)
        Me.Panel_WareList_Container.TabIndex = 1
        '
        'Panel_WareList
        '
        Me.Panel_WareList.BackColor = System.Drawing.Color.White
        Me.Panel_WareList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_WareList.Location = New System.Drawing.Point(0, 0)
        Me.Panel_WareList.Name = "Panel_WareList"
        Me.Panel_WareList.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_WareList.Size = New System.Drawing.Size(545, 413)
        Me.Panel_WareList.TabIndex = 0
        '
        'Scroll_WareList
        '
        Me.Scroll_WareList.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_WareList.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_WareList.LargeChange = 10
        Me.Scroll_WareList.Location = New System.Drawing.Point(545, 0)
        Me.Scroll_WareList.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_WareList.Maximum = CType(100, Long)
        Me.Scroll_WareList.Minimum = CType(0, Long)
        Me.Scroll_WareList.Name = "Scroll_WareList"
        Me.Scroll_WareList.Size = New System.Drawing.Size(14, 413)
        Me.Scroll_WareList.SmallChange = 1
        Me.Scroll_WareList.TabIndex = 2
        Me.Scroll_WareList.Value = CType(50, Long)
        '
        'Panel_WareList_Filter
        '
        Me.Panel_WareList_Filter.Controls.Add(Me.TextBox_WareList_Filter)
        Me.Panel_WareList_Filter.Controls.Add(Me.Label_WareList_Filter)
        Me.Panel_WareList_Filter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_WareList_Filter.Location = New System.Drawing.Point(0, 417)
        Me.Panel_WareList_Filter.Name = "Panel_WareList_Filter"
        Me.Panel_WareList_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 5)
        Me.Panel_WareList_Filter.Size = New System.Drawing.Size(563, 26)
        Me.Panel_WareList_Filter.TabIndex = 3
        '
        'TextBox_WareList_Filter
        '
        Me.TextBox_WareList_Filter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_WareList_Filter.Location = New System.Drawing.Point(69, 3)
        Me.TextBox_WareList_Filter.Name = "TextBox_WareList_Filter"
        Me.TextBox_WareList_Filter.Size = New System.Drawing.Size(494, 20)
        Me.TextBox_WareList_Filter.TabIndex = 6
        '
        'Label_WareList_Filter
        '
        Me.Label_WareList_Filter.AutoSize = True
        Me.Label_WareList_Filter.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label_WareList_Filter.Location = New System.Drawing.Point(0, 3)
        Me.Label_WareList_Filter.Name = "Label_WareList_Filter"
        Me.Label_WareList_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label_WareList_Filter.Size = New System.Drawing.Size(69, 16)
        Me.Label_WareList_Filter.TabIndex = 5
        Me.Label_WareList_Filter.Text = "{1001,3223}:"
        '
        'Panel_Ware_Container
        '
        Me.Panel_Ware_Container.BackColor = System.Drawing.SystemColors.Control
        Me.Panel_Ware_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Ware_Container.Controls.Add(Me.Panel_WareProp)
        Me.Panel_Ware_Container.Controls.Add(Me.Scroll_WareProp)
        Me.Panel_Ware_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Ware_Container.Location = New System.Drawing.Point(0, 0)
        Me.Panel_Ware_Container.Name = "Panel_Ware_Container"
        Me.Panel_Ware_Container.Size = New System.Drawing.Size(563, 443)
        Me.Panel_Ware_Container.TabIndex = 0
        '
        'Panel_WareProp
        '
        Me.Panel_WareProp.BackColor = System.Drawing.Color.White
        Me.Panel_WareProp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_WareProp.ForeColor = System.Drawing.Color.Black
        Me.Panel_WareProp.Location = New System.Drawing.Point(0, 0)
        Me.Panel_WareProp.Name = "Panel_WareProp"
        Me.Panel_WareProp.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_WareProp.Size = New System.Drawing.Size(545, 439)
        Me.Panel_WareProp.TabIndex = 1
        '
        'Scroll_WareProp
        '
        Me.Scroll_WareProp.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_WareProp.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_WareProp.LargeChange = 10
        Me.Scroll_WareProp.Location = New System.Drawing.Point(545, 0)
        Me.Scroll_WareProp.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_WareProp.Maximum = CType(100, Long)
        Me.Scroll_WareProp.Minimum = CType(0, Long)
        Me.Scroll_WareProp.Name = "Scroll_WareProp"
        Me.Scroll_WareProp.Size = New System.Drawing.Size(14, 439)
        Me.Scroll_WareProp.SmallChange = 1
        Me.Scroll_WareProp.TabIndex = 0
        Me.Scroll_WareProp.Value = CType(50, Long)
        '
        'tabFaction
        '
        Me.tabFaction.BackColor = System.Drawing.SystemColors.Control
        Me.tabFaction.Controls.Add(Me.Split_Faction)
        Me.tabFaction.Location = New System.Drawing.Point(4, 22)
        Me.tabFaction.Name = "tabFaction"
        Me.tabFaction.Padding = New System.Windows.Forms.Padding(10)
        Me.tabFaction.Size = New System.Drawing.Size(1156, 463)
        Me.tabFaction.TabIndex = 2
        Me.tabFaction.Text = "{1001,44}"
        '
        'Split_Faction
        '
        Me.Split_Faction.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Split_Faction.Location = New System.Drawing.Point(10, 10)
        Me.Split_Faction.Name = "Split_Faction"
        '
        'Split_Faction.Panel1
        '
        Me.Split_Faction.Panel1.Controls.Add(Me.Panel_FactionList_Container)
        Me.Split_Faction.Panel1.Controls.Add(Me.Panel_FactionList_Filter)
        Me.Split_Faction.Panel1MinSize = 280
        '
        'Split_Faction.Panel2
        '
        Me.Split_Faction.Panel2.Controls.Add(Me.Panel_FactionProp_Container)
        Me.Split_Faction.Panel2MinSize = 280
        Me.Split_Faction.Size = New System.Drawing.Size(1136, 443)
        Me.Split_Faction.SplitterDistance = 563
        Me.Split_Faction.SplitterWidth = 10
        Me.Split_Faction.TabIndex = 1
        '
        'Panel_FactionList_Container
        '
        Me.Panel_FactionList_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_FactionList_Container.Controls.Add(Me.Panel_FactionList)
        Me.Panel_FactionList_Container.Controls.Add(Me.Scroll_FactionList)
        Me.Panel_FactionList_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_FactionList_Container.Location = New System.Drawing.Point(0, 0)
        Me.Panel_FactionList_Container.Name = "Panel_FactionList_Container"
        Me.Panel_FactionList_Container.Size = New System.Drawing.Size(563, 417)
        Me.Panel_FactionList_Container.TabIndex = 1
        '
        'Panel_FactionList
        '
        Me.Panel_FactionList.BackColor = System.Drawing.Color.White
        Me.Panel_FactionList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_FactionList.Location = New System.Drawing.Point(0, 0)
        Me.Panel_FactionList.Name = "Panel_FactionList"
        Me.Panel_FactionList.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_FactionList.Size = New System.Drawing.Size(545, 413)
        Me.Panel_FactionList.TabIndex = 0
        '
        'Scroll_FactionList
        '
        Me.Scroll_FactionList.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_FactionList.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_FactionList.LargeChange = 10
        Me.Scroll_FactionList.Location = New System.Drawing.Point(545, 0)
        Me.Scroll_FactionList.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_FactionList.Maximum = CType(100, Long)
        Me.Scroll_FactionList.Minimum = CType(0, Long)
        Me.Scroll_FactionList.Name = "Scroll_FactionList"
        Me.Scroll_FactionList.Size = New System.Drawing.Size(14, 413)
        Me.Scroll_FactionList.SmallChange = 1
        Me.Scroll_FactionList.TabIndex = 2
        Me.Scroll_FactionList.Value = CType(50, Long)
        '
        'Panel_FactionList_Filter
        '
        Me.Panel_FactionList_Filter.Controls.Add(Me.TextBox_FactionList_Filter)
        Me.Panel_FactionList_Filter.Controls.Add(Me.Label_FactionList_Filter)
        Me.Panel_FactionList_Filter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_FactionList_Filter.Location = New System.Drawing.Point(0, 417)
        Me.Panel_FactionList_Filter.Name = "Panel_FactionList_Filter"
        Me.Panel_FactionList_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 5)
        Me.Panel_FactionList_Filter.Size = New System.Drawing.Size(563, 26)
        Me.Panel_FactionList_Filter.TabIndex = 4
        '
        'TextBox_FactionList_Filter
        '
        Me.TextBox_FactionList_Filter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_FactionList_Filter.Location = New System.Drawing.Point(69, 3)
        Me.TextBox_FactionList_Filter.Name = "TextBox_FactionList_Filter"
        Me.TextBox_FactionList_Filter.Size = New System.Drawing.Size(494, 20)
        Me.TextBox_FactionList_Filter.TabIndex = 6
        '
        'Label_FactionList_Filter
        '
        Me.Label_FactionList_Filter.AutoSize = True
        Me.Label_FactionList_Filter.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label_FactionList_Filter.Location = New System.Drawing.Point(0, 3)
        Me.Label_FactionList_Filter.Name = "Label_FactionList_Filter"
        Me.Label_FactionList_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label_FactionList_Filter.Size = New System.Drawing.Size(69, 16)
        Me.Label_FactionList_Filter.TabIndex = 5
        Me.Label_FactionList_Filter.Text = "{1001,3223}:"
        '
        'Panel_FactionProp_Container
        '
        Me.Panel_FactionProp_Container.BackColor = System.Drawing.SystemColors.Control
        Me.Panel_FactionProp_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_FactionProp_Container.Controls.Add(Me.Panel_FactionProp)
        Me.Panel_FactionProp_Container.Controls.Add(Me.Scroll_FactionProp)
        Me.Panel_FactionProp_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_FactionProp_Container.Location = New System.Drawing.Point(0, 0)
        Me.Panel_FactionProp_Container.Name = "Panel_FactionProp_Container"
        Me.Panel_FactionProp_Container.Size = New System.Drawing.Size(563, 443)
        Me.Panel_FactionProp_Container.TabIndex = 0
        '
        'Panel_FactionProp
        '
        Me.Panel_FactionProp.BackColor = System.Drawing.Color.White
        Me.Panel_FactionProp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_FactionProp.ForeColor = System.Drawing.Color.Black
        Me.Panel_FactionProp.Location = New System.Drawing.Point(0, 0)
        Me.Panel_FactionProp.Name = "Panel_FactionProp"
        Me.Panel_FactionProp.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_FactionProp.Size = New System.Drawing.Size(545, 439)
        Me.Panel_FactionProp.TabIndex = 1
        '
        'Scroll_FactionProp
        '
        Me.Scroll_FactionProp.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_FactionProp.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_FactionProp.LargeChange = 10
        Me.Scroll_FactionProp.Location = New System.Drawing.Point(545, 0)
        Me.Scroll_FactionProp.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_FactionProp.Maximum = CType(100, Long)
        Me.Scroll_FactionProp.Minimum = CType(0, Long)
        Me.Scroll_FactionProp.Name = "Scroll_FactionProp"
        Me.Scroll_FactionProp.Size = New System.Drawing.Size(14, 439)
        Me.Scroll_FactionProp.SmallChange = 1
        Me.Scroll_FactionProp.TabIndex = 0
        Me.Scroll_FactionProp.Value = CType(50, Long)
        '
        'tabDiplomacy
        '
        Me.tabDiplomacy.BackColor = System.Drawing.SystemColors.Control
        Me.tabDiplomacy.Controls.Add(Me.Split_Diplomacy)
        Me.tabDiplomacy.Location = New System.Drawing.Point(4, 22)
        Me.tabDiplomacy.Name = "tabDiplomacy"
        Me.tabDiplomacy.Padding = New System.Windows.Forms.Padding(10)
        Me.tabDiplomacy.Size = New System.Drawing.Size(1156, 463)
        Me.tabDiplomacy.TabIndex = 9
        Me.tabDiplomacy.Text = "{1001,11204}"
        '
        'Split_Diplomacy
        '
        Me.Split_Diplomacy.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Split_Diplomacy.Location = New System.Drawing.Point(10, 10)
        Me.Split_Diplomacy.Margin = New System.Windows.Forms.Padding(2)
        Me.Split_Diplomacy.Name = "Split_Diplomacy"
        '
        'Split_Diplomacy.Panel1
        '
        Me.Split_Diplomacy.Panel1.Controls.Add(Me.Panel_Diplomacy_List_Container)
        Me.Split_Diplomacy.Panel1.Controls.Add(Me.Panel_Diplomacy_List_Filter)
        Me.Split_Diplomacy.Panel1MinSize = 280
        '
        'Split_Diplomacy.Panel2
        '
        Me.Split_Diplomacy.Panel2.Controls.Add(Me.Panel_Diplomacy_Props_Container)
        Me.Split_Diplomacy.Panel2MinSize = 280
        Me.Split_Diplomacy.Size = New System.Drawing.Size(1136, 443)
        Me.Split_Diplomacy.SplitterDistance = 562
        Me.Split_Diplomacy.SplitterWidth = 10
        Me.Split_Diplomacy.TabIndex = 0
        '
        'Panel_Diplomacy_List_Container
        '
        Me.Panel_Diplomacy_List_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Diplomacy_List_Container.Controls.Add(Me.Panel_Diplomacy_List)
        Me.Panel_Diplomacy_List_Container.Controls.Add(Me.Scroll_Diplomacy_List)
        Me.Panel_Diplomacy_List_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Diplomacy_List_Container.Location = New System.Drawing.Point(0, 0)
        Me.Panel_Diplomacy_List_Container.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel_Diplomacy_List_Container.Name = "Panel_Diplomacy_List_Container"
        Me.Panel_Diplomacy_List_Container.Size = New System.Drawing.Size(562, 417)
        Me.Panel_Diplomacy_List_Container.TabIndex = 6
        '
        'Panel_Diplomacy_List
        '
        Me.Panel_Diplomacy_List.BackColor = System.Drawing.Color.White
        Me.Panel_Diplomacy_List.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Diplomacy_List.Location = New System.Drawing.Point(0, 0)
        Me.Panel_Diplomacy_List.Name = "Panel_Diplomacy_List"
        Me.Panel_Diplomacy_List.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_Diplomacy_List.Size = New System.Drawing.Size(544, 413)
        Me.Panel_Diplomacy_List.TabIndex = 1
        '
        'Scroll_Diplomacy_List
        '
        Me.Scroll_Diplomacy_List.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_Diplomacy_List.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_Diplomacy_List.LargeChange = 10
        Me.Scroll_Diplomacy_List.Location = New System.Drawing.Point(544, 0)
        Me.Scroll_Diplomacy_List.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_Diplomacy_List.Maximum = CType(100, Long)
        Me.Scroll_Diplomacy_List.Minimum = CType(0, Long)
        Me.Scroll_Diplomacy_List.Name = "Scroll_Diplomacy_List"
        Me.Scroll_Diplomacy_List.Size = New System.Drawing.Size(14, 413)
        Me.Scroll_Diplomacy_List.SmallChange = 1
        Me.Scroll_Diplomacy_List.TabIndex = 4
        Me.Scroll_Diplomacy_List.Value = CType(50, Long)
        '
        'Panel_Diplomacy_List_Filter
        '
        Me.Panel_Diplomacy_List_Filter.Controls.Add(Me.TextBox_Diplomacy_List_Filter)
        Me.Panel_Diplomacy_List_Filter.Controls.Add(Me.Label_Diplomacy_List_Filter)
        Me.Panel_Diplomacy_List_Filter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_Diplomacy_List_Filter.Location = New System.Drawing.Point(0, 417)
        Me.Panel_Diplomacy_List_Filter.Name = "Panel_Diplomacy_List_Filter"
        Me.Panel_Diplomacy_List_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 5)
        Me.Panel_Diplomacy_List_Filter.Size = New System.Drawing.Size(562, 26)
        Me.Panel_Diplomacy_List_Filter.TabIndex = 7
        '
        'TextBox_Diplomacy_List_Filter
        '
        Me.TextBox_Diplomacy_List_Filter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_Diplomacy_List_Filter.Location = New System.Drawing.Point(69, 3)
        Me.TextBox_Diplomacy_List_Filter.Name = "TextBox_Diplomacy_List_Filter"
        Me.TextBox_Diplomacy_List_Filter.Size = New System.Drawing.Size(493, 20)
        Me.TextBox_Diplomacy_List_Filter.TabIndex = 6
        '
        'Label_Diplomacy_List_Filter
        '
        Me.Label_Diplomacy_List_Filter.AutoSize = True
        Me.Label_Diplomacy_List_Filter.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label_Diplomacy_List_Filter.Location = New System.Drawing.Point(0, 3)
        Me.Label_Diplomacy_List_Filter.Name = "Label_Diplomacy_List_Filter"
        Me.Label_Diplomacy_List_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label_Diplomacy_List_Filter.Size = New System.Drawing.Size(69, 16)
        Me.Label_Diplomacy_List_Filter.TabIndex = 5
        Me.Label_Diplomacy_List_Filter.Text = "{1001,3223}:"
        '
        'Panel_Diplomacy_Props_Container
        '
        Me.Panel_Diplomacy_Props_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Diplomacy_Props_Container.Controls.Add(Me.Panel_Diplocy_Props)
        Me.Panel_Diplomacy_Props_Container.Controls.Add(Me.Scroll_Diplomacy_Props)
        Me.Panel_Diplomacy_Props_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Diplomacy_Props_Container.Location = New System.Drawing.Point(0, 0)
        Me.Panel_Diplomacy_Props_Container.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel_Diplomacy_Props_Container.Name = "Panel_Diplomacy_Props_Container"
        Me.Panel_Diplomacy_Props_Container.Size = New System.Drawing.Size(564, 443)
        Me.Panel_Diplomacy_Props_Container.TabIndex = 0
        '
        'Panel_Diplocy_Props
        '
        Me.Panel_Diplocy_Props.BackColor = System.Drawing.Color.White
        Me.Panel_Diplocy_Props.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Diplocy_Props.Location = New System.Drawing.Point(0, 0)
        Me.Panel_Diplocy_Props.Name = "Panel_Diplocy_Props"
        Me.Panel_Diplocy_Props.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_Diplocy_Props.Size = New System.Drawing.Size(546, 439)
        Me.Panel_Diplocy_Props.TabIndex = 6
        '
        'Scroll_Diplomacy_Props
        '
        Me.Scroll_Diplomacy_Props.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_Diplomacy_Props.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_Diplomacy_Props.LargeChange = 10
        Me.Scroll_Diplomacy_Props.Location = New System.Drawing.Point(546, 0)
        Me.Scroll_Diplomacy_Props.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_Diplomacy_Props.Maximum = CType(100, Long)
        Me.Scroll_Diplomacy_Props.Minimum = CType(0, Long)
        Me.Scroll_Diplomacy_Props.Name = "Scroll_Diplomacy_Props"
        Me.Scroll_Diplomacy_Props.Size = New System.Drawing.Size(14, 439)
        Me.Scroll_Diplomacy_Props.SmallChange = 1
        Me.Scroll_Diplomacy_Props.TabIndex = 5
        Me.Scroll_Diplomacy_Props.Value = CType(50, Long)
        '
        'tabShips
        '
        Me.tabShips.BackColor = System.Drawing.SystemColors.Control
        Me.tabShips.Controls.Add(Me.Split_Ships)
        Me.tabShips.Location = New System.Drawing.Point(4, 22)
        Me.tabShips.Name = "tabShips"
        Me.tabShips.Padding = New System.Windows.Forms.Padding(10)
        Me.tabShips.Size = New System.Drawing.Size(1156, 463)
        Me.tabShips.TabIndex = 3
        Me.tabShips.Text = "{1001,6}"
        '
        'Split_Ships
        '
        Me.Split_Ships.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Split_Ships.Location = New System.Drawing.Point(10, 10)
        Me.Split_Ships.Name = "Split_Ships"
        '
        'Split_Ships.Panel1
        '
        Me.Split_Ships.Panel1.Controls.Add(Me.Panel_ShipList_Container)
        Me.Split_Ships.Panel1.Controls.Add(Me.Panel_ShipList_Filter)
        Me.Split_Ships.Panel1MinSize = 280
        '
        'Split_Ships.Panel2
        '
        Me.Split_Ships.Panel2.Controls.Add(Me.TabShipProps)
        Me.Split_Ships.Panel2MinSize = 280
        Me.Split_Ships.Size = New System.Drawing.Size(1136, 443)
        Me.Split_Ships.SplitterDistance = 566
        Me.Split_Ships.SplitterWidth = 10
        Me.Split_Ships.TabIndex = 2
        '
        'Panel_ShipList_Container
        '
        Me.Panel_ShipList_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_ShipList_Container.Controls.Add(Me.Panel_ShipList)
        Me.Panel_ShipList_Container.Controls.Add(Me.Scroll_ShipList)
        Me.Panel_ShipList_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_ShipList_Container.Location = New System.Drawing.Point(0, 0)
        Me.Panel_ShipList_Container.Name = "Panel_ShipList_Container"
        Me.Panel_ShipList_Container.Size = New System.Drawing.Size(566, 417)
        Me.Panel_ShipList_Container.TabIndex = 1
        '
        'Panel_ShipList
        '
        Me.Panel_ShipList.BackColor = System.Drawing.Color.White
        Me.Panel_ShipList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_ShipList.Location = New System.Drawing.Point(0, 0)
        Me.Panel_ShipList.Name = "Panel_ShipList"
        Me.Panel_ShipList.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_ShipList.Size = New System.Drawing.Size(548, 413)
        Me.Panel_ShipList.TabIndex = 0
        '
        'Scroll_ShipList
        '
        Me.Scroll_ShipList.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_ShipList.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_ShipList.LargeChange = 10
        Me.Scroll_ShipList.Location = New System.Drawing.Point(548, 0)
        Me.Scroll_ShipList.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_ShipList.Maximum = CType(100, Long)
        Me.Scroll_ShipList.Minimum = CType(0, Long)
        Me.Scroll_ShipList.Name = "Scroll_ShipList"
        Me.Scroll_ShipList.Size = New System.Drawing.Size(14, 413)
        Me.Scroll_ShipList.SmallChange = 1
        Me.Scroll_ShipList.TabIndex = 2
        Me.Scroll_ShipList.Value = CType(50, Long)
        '
        'Panel_ShipList_Filter
        '
        Me.Panel_ShipList_Filter.Controls.Add(Me.TextBox_ShipList_Filter)
        Me.Panel_ShipList_Filter.Controls.Add(Me.Label_ShipList_Filter)
        Me.Panel_ShipList_Filter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_ShipList_Filter.Location = New System.Drawing.Point(0, 417)
        Me.Panel_ShipList_Filter.Name = "Panel_ShipList_Filter"
        Me.Panel_ShipList_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 5)
        Me.Panel_ShipList_Filter.Size = New System.Drawing.Size(566, 26)
        Me.Panel_ShipList_Filter.TabIndex = 4
        '
        'TextBox_ShipList_Filter
        '
        Me.TextBox_ShipList_Filter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_ShipList_Filter.Location = New System.Drawing.Point(69, 3)
        Me.TextBox_ShipList_Filter.Name = "TextBox_ShipList_Filter"
        Me.TextBox_ShipList_Filter.Size = New System.Drawing.Size(497, 20)
        Me.TextBox_ShipList_Filter.TabIndex = 6
        '
        'Label_ShipList_Filter
        '
        Me.Label_ShipList_Filter.AutoSize = True
        Me.Label_ShipList_Filter.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label_ShipList_Filter.Location = New System.Drawing.Point(0, 3)
        Me.Label_ShipList_Filter.Name = "Label_ShipList_Filter"
        Me.Label_ShipList_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label_ShipList_Filter.Size = New System.Drawing.Size(69, 16)
        Me.Label_ShipList_Filter.TabIndex = 5
        Me.Label_ShipList_Filter.Text = "{1001,3223}:"
        '
        'TabShipProps
        '
        Me.TabShipProps.Controls.Add(Me.TabPage1)
        Me.TabShipProps.Controls.Add(Me.TabPage2)
        Me.TabShipProps.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabShipProps.Location = New System.Drawing.Point(0, 0)
        Me.TabShipProps.Name = "TabShipProps"
        Me.TabShipProps.SelectedIndex = 0
        Me.TabShipProps.Size = New System.Drawing.Size(560, 443)
        Me.TabShipProps.TabIndex = 1
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.Panel_ShipProp_Container)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(552, 417)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "{1001,8336}"
        '
        'Panel_ShipProp_Container
        '
        Me.Panel_ShipProp_Container.BackColor = System.Drawing.SystemColors.Control
        Me.Panel_ShipProp_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_ShipProp_Container.Controls.Add(Me.Panel_ShipProp)
        Me.Panel_ShipProp_Container.Controls.Add(Me.Scroll_ShipProp)
        Me.Panel_ShipProp_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_ShipProp_Container.Location = New System.Drawing.Point(3, 3)
        Me.Panel_ShipProp_Container.Name = "Panel_ShipProp_Container"
        Me.Panel_ShipProp_Container.Size = New System.Drawing.Size(546, 411)
        Me.Panel_ShipProp_Container.TabIndex = 0
        '
        'Panel_ShipProp
        '
        Me.Panel_ShipProp.BackColor = System.Drawing.Color.White
        Me.Panel_ShipProp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_ShipProp.ForeColor = System.Drawing.Color.Black
        Me.Panel_ShipProp.Location = New System.Drawing.Point(0, 0)
        Me.Panel_ShipProp.Name = "Panel_ShipProp"
        Me.Panel_ShipProp.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_ShipProp.Size = New System.Drawing.Size(528, 407)
        Me.Panel_ShipProp.TabIndex = 1
        '
        'Scroll_ShipProp
        '
        Me.Scroll_ShipProp.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_ShipProp.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_ShipProp.LargeChange = 10
        Me.Scroll_ShipProp.Location = New System.Drawing.Point(528, 0)
        Me.Scroll_ShipProp.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_ShipProp.Maximum = CType(100, Long)
        Me.Scroll_ShipProp.Minimum = CType(0, Long)
        Me.Scroll_ShipProp.Name = "Scroll_ShipProp"
        Me.Scroll_ShipProp.Size = New System.Drawing.Size(14, 407)
        Me.Scroll_ShipProp.SmallChange = 1
        Me.Scroll_ShipProp.TabIndex = 0
        Me.Scroll_ShipProp.Value = CType(50, Long)
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.Panel_Comparison_Container)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(552, 417)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "{1001,3700}"
        '
        'Panel_Comparison_Container
        '
        Me.Panel_Comparison_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Comparison_Container.Controls.Add(Me.Panel_Comparison)
        Me.Panel_Comparison_Container.Controls.Add(Me.Scroll_Comparison)
        Me.Panel_Comparison_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Comparison_Container.Location = New System.Drawing.Point(3, 3)
        Me.Panel_Comparison_Container.Name = "Panel_Comparison_Container"
        Me.Panel_Comparison_Container.Size = New System.Drawing.Size(546, 411)
        Me.Panel_Comparison_Container.TabIndex = 0
        '
        'Panel_Comparison
        '
        Me.Panel_Comparison.BackColor = System.Drawing.Color.White
        Me.Panel_Comparison.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Comparison.Location = New System.Drawing.Point(0, 0)
        Me.Panel_Comparison.Name = "Panel_Comparison"
        Me.Panel_Comparison.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_Comparison.Size = New System.Drawing.Size(528, 407)
        Me.Panel_Comparison.TabIndex = 1
        '
        'Scroll_Comparison
        '
        Me.Scroll_Comparison.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_Comparison.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_Comparison.LargeChange = 10
        Me.Scroll_Comparison.Location = New System.Drawing.Point(528, 0)
        Me.Scroll_Comparison.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_Comparison.Maximum = CType(100, Long)
        Me.Scroll_Comparison.Minimum = CType(0, Long)
        Me.Scroll_Comparison.Name = "Scroll_Comparison"
        Me.Scroll_Comparison.Size = New System.Drawing.Size(14, 407)
        Me.Scroll_Comparison.SmallChange = 1
        Me.Scroll_Comparison.TabIndex = 0
        Me.Scroll_Comparison.Value = CType(50, Long)
        '
        'tabMilitary
        '
        Me.tabMilitary.BackColor = System.Drawing.SystemColors.Control
        Me.tabMilitary.Controls.Add(Me.Panel_Military)
        Me.tabMilitary.Controls.Add(Me.Panel_MilitaryList_Filter)
        Me.tabMilitary.Controls.Add(Me.Scroll_Military)
        Me.tabMilitary.Location = New System.Drawing.Point(4, 22)
        Me.tabMilitary.Name = "tabMilitary"
        Me.tabMilitary.Padding = New System.Windows.Forms.Padding(10, 10, 1, 10)
        Me.tabMilitary.Size = New System.Drawing.Size(1156, 463)
        Me.tabMilitary.TabIndex = 6
        Me.tabMilitary.Text = "{1001,1301}"
        '
        'Panel_Military
        '
        Me.Panel_Military.BackColor = System.Drawing.SystemColors.Window
        Me.Panel_Military.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Military.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Military.Location = New System.Drawing.Point(10, 10)
        Me.Panel_Military.Name = "Panel_Military"
        Me.Panel_Military.Size = New System.Drawing.Size(1131, 417)
        Me.Panel_Military.TabIndex = 0
        '
        'Panel_MilitaryList_Filter
        '
        Me.Panel_MilitaryList_Filter.Controls.Add(Me.TextBox_MilitaryList_Filter)
        Me.Panel_MilitaryList_Filter.Controls.Add(Me.Label_MilitaryList_Filter)
        Me.Panel_MilitaryList_Filter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_MilitaryList_Filter.Location = New System.Drawing.Point(10, 427)
        Me.Panel_MilitaryList_Filter.Name = "Panel_MilitaryList_Filter"
        Me.Panel_MilitaryList_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 5)
        Me.Panel_MilitaryList_Filter.Size = New System.Drawing.Size(1131, 26)
        Me.Panel_MilitaryList_Filter.TabIndex = 5
        '
        'TextBox_MilitaryList_Filter
        '
        Me.TextBox_MilitaryList_Filter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_MilitaryList_Filter.Location = New System.Drawing.Point(69, 3)
        Me.TextBox_MilitaryList_Filter.Name = "TextBox_MilitaryList_Filter"
        Me.TextBox_MilitaryList_Filter.Size = New System.Drawing.Size(1062, 20)
        Me.TextBox_MilitaryList_Filter.TabIndex = 6
        '
        'Label_MilitaryList_Filter
        '
        Me.Label_MilitaryList_Filter.AutoSize = True
        Me.Label_MilitaryList_Filter.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label_MilitaryList_Filter.Location = New System.Drawing.Point(0, 3)
        Me.Label_MilitaryList_Filter.Name = "Label_MilitaryList_Filter"
        Me.Label_MilitaryList_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label_MilitaryList_Filter.Size = New System.Drawing.Size(69, 16)
        Me.Label_MilitaryList_Filter.TabIndex = 5
        Me.Label_MilitaryList_Filter.Text = "{1001,3223}:"
        '
        'Scroll_Military
        '
        Me.Scroll_Military.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_Military.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_Military.LargeChange = 10
        Me.Scroll_Military.Location = New System.Drawing.Point(1141, 10)
        Me.Scroll_Military.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_Military.Maximum = CType(100, Long)
        Me.Scroll_Military.Minimum = CType(0, Long)
        Me.Scroll_Military.Name = "Scroll_Military"
        Me.Scroll_Military.Size = New System.Drawing.Size(14, 443)
        Me.Scroll_Military.SmallChange = 1
        Me.Scroll_Military.TabIndex = 1
        Me.Scroll_Military.Value = CType(50, Long)
        '
        'TabEquipmentMods
        '
        Me.TabEquipmentMods.BackColor = System.Drawing.SystemColors.Control
        Me.TabEquipmentMods.Controls.Add(Me.Split_EquipmentMods)
        Me.TabEquipmentMods.Location = New System.Drawing.Point(4, 22)
        Me.TabEquipmentMods.Name = "TabEquipmentMods"
        Me.TabEquipmentMods.Size = New System.Drawing.Size(1156, 463)
        Me.TabEquipmentMods.TabIndex = 8
        Me.TabEquipmentMods.Text = "{1001,8031}"
        '
        'Split_EquipmentMods
        '
        Me.Split_EquipmentMods.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Split_EquipmentMods.Location = New System.Drawing.Point(0, 0)
        Me.Split_EquipmentMods.Name = "Split_EquipmentMods"
        '
        'Split_EquipmentMods.Panel1
        '
        Me.Split_EquipmentMods.Panel1.Controls.Add(Me.Panel_EquipmentMods)
        Me.Split_EquipmentMods.Panel1.Controls.Add(Me.Panel3)
        Me.Split_EquipmentMods.Panel1.Padding = New System.Windows.Forms.Padding(10, 10, 0, 10)
        Me.Split_EquipmentMods.Panel1MinSize = 250
        '
        'Split_EquipmentMods.Panel2
        '
        Me.Split_EquipmentMods.Panel2.Controls.Add(Me.Panel_EquipmentMods_Properties)
        Me.Split_EquipmentMods.Panel2.Controls.Add(Me.Scroll_EquipmentMods_Properties)
        Me.Split_EquipmentMods.Panel2.Padding = New System.Windows.Forms.Padding(0, 10, 0, 10)
        Me.Split_EquipmentMods.Panel2MinSize = 400
        Me.Split_EquipmentMods.Size = New System.Drawing.Size(1156, 463)
        Me.Split_EquipmentMods.SplitterDistance = 559
        Me.Split_EquipmentMods.SplitterWidth = 10
        Me.Split_EquipmentMods.TabIndex = 0
        '
        'Panel_EquipmentMods
        '
        Me.Panel_EquipmentMods.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_EquipmentMods.Controls.Add(Me.Panel_EquipmentMods_List)
        Me.Panel_EquipmentMods.Controls.Add(Me.Scroll_EquipmentMods_List)
        Me.Panel_EquipmentMods.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_EquipmentMods.Location = New System.Drawing.Point(10, 10)
        Me.Panel_EquipmentMods.Name = "Panel_EquipmentMods"
        Me.Panel_EquipmentMods.Size = New System.Drawing.Size(549, 417)
        Me.Panel_EquipmentMods.TabIndex = 10
        '
        'Panel_EquipmentMods_List
        '
        Me.Panel_EquipmentMods_List.BackColor = System.Drawing.Color.White
        Me.Panel_EquipmentMods_List.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_EquipmentMods_List.Location = New System.Drawing.Point(0, 0)
        Me.Panel_EquipmentMods_List.Name = "Panel_EquipmentMods_List"
        Me.Panel_EquipmentMods_List.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_EquipmentMods_List.Size = New System.Drawing.Size(531, 413)
        Me.Panel_EquipmentMods_List.TabIndex = 9
        '
        'Scroll_EquipmentMods_List
        '
        Me.Scroll_EquipmentMods_List.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_EquipmentMods_List.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_EquipmentMods_List.LargeChange = 10
        Me.Scroll_EquipmentMods_List.Location = New System.Drawing.Point(531, 0)
        Me.Scroll_EquipmentMods_List.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_EquipmentMods_List.Maximum = CType(100, Long)
        Me.Scroll_EquipmentMods_List.Minimum = CType(0, Long)
        Me.Scroll_EquipmentMods_List.Name = "Scroll_EquipmentMods_List"
        Me.Scroll_EquipmentMods_List.Size = New System.Drawing.Size(14, 413)
        Me.Scroll_EquipmentMods_List.SmallChange = 1
        Me.Scroll_EquipmentMods_List.TabIndex = 7
        Me.Scroll_EquipmentMods_List.Value = CType(50, Long)
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.TextBox_EquipmentMods_Filter)
        Me.Panel3.Controls.Add(Me.Label2)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel3.Location = New System.Drawing.Point(10, 427)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Padding = New System.Windows.Forms.Padding(0, 3, 0, 5)
        Me.Panel3.Size = New System.Drawing.Size(549, 26)
        Me.Panel3.TabIndex = 8
        '
        'TextBox_EquipmentMods_Filter
        '
        Me.TextBox_EquipmentMods_Filter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_EquipmentMods_Filter.Location = New System.Drawing.Point(69, 3)
        Me.TextBox_EquipmentMods_Filter.Name = "TextBox_EquipmentMods_Filter"
        Me.TextBox_EquipmentMods_Filter.Size = New System.Drawing.Size(480, 20)
        Me.TextBox_EquipmentMods_Filter.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label2.Location = New System.Drawing.Point(0, 3)
        Me.Label2.Name = "Label2"
        Me.Label2.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label2.Size = New System.Drawing.Size(69, 16)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "{1001,3223}:"
        '
        'Panel_EquipmentMods_Properties
        '
        Me.Panel_EquipmentMods_Properties.BackColor = System.Drawing.Color.White
        Me.Panel_EquipmentMods_Properties.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_EquipmentMods_Properties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_EquipmentMods_Properties.Location = New System.Drawing.Point(0, 10)
        Me.Panel_EquipmentMods_Properties.Name = "Panel_EquipmentMods_Properties"
        Me.Panel_EquipmentMods_Properties.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_EquipmentMods_Properties.Size = New System.Drawing.Size(573, 443)
        Me.Panel_EquipmentMods_Properties.TabIndex = 2
        '
        'Scroll_EquipmentMods_Properties
        '
        Me.Scroll_EquipmentMods_Properties.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_EquipmentMods_Properties.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_EquipmentMods_Properties.LargeChange = 10
        Me.Scroll_EquipmentMods_Properties.Location = New System.Drawing.Point(573, 10)
        Me.Scroll_EquipmentMods_Properties.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_EquipmentMods_Properties.Maximum = CType(100, Long)
        Me.Scroll_EquipmentMods_Properties.Minimum = CType(0, Long)
        Me.Scroll_EquipmentMods_Properties.Name = "Scroll_EquipmentMods_Properties"
        Me.Scroll_EquipmentMods_Properties.Size = New System.Drawing.Size(14, 443)
        Me.Scroll_EquipmentMods_Properties.SmallChange = 1
        Me.Scroll_EquipmentMods_Properties.TabIndex = 3
        Me.Scroll_EquipmentMods_Properties.Value = CType(50, Long)
        '
        'tabTerraform
        '
        Me.tabTerraform.BackColor = System.Drawing.SystemColors.Control
        Me.tabTerraform.Controls.Add(Me.Split_Terraform)
        Me.tabTerraform.Location = New System.Drawing.Point(4, 22)
        Me.tabTerraform.Name = "tabTerraform"
        Me.tabTerraform.Size = New System.Drawing.Size(1156, 463)
        Me.tabTerraform.TabIndex = 7
        Me.tabTerraform.Text = "{1001,3800}"
        '
        'Split_Terraform
        '
        Me.Split_Terraform.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Split_Terraform.Location = New System.Drawing.Point(0, 0)
        Me.Split_Terraform.Name = "Split_Terraform"
        '
        'Split_Terraform.Panel1
        '
        Me.Split_Terraform.Panel1.Controls.Add(Me.Panel_Terraforming)
        Me.Split_Terraform.Panel1.Controls.Add(Me.Panel_Terraforming_Filter)
        Me.Split_Terraform.Panel1.Padding = New System.Windows.Forms.Padding(10, 10, 0, 10)
        Me.Split_Terraform.Panel1MinSize = 250
        '
        'Split_Terraform.Panel2
        '
        Me.Split_Terraform.Panel2.Controls.Add(Me.Panel_Terraform_Properties)
        Me.Split_Terraform.Panel2.Controls.Add(Me.Scroll_Terraformin_Properties)
        Me.Split_Terraform.Panel2.Padding = New System.Windows.Forms.Padding(0, 10, 0, 10)
        Me.Split_Terraform.Panel2MinSize = 400
        Me.Split_Terraform.Size = New System.Drawing.Size(1156, 463)
        Me.Split_Terraform.SplitterDistance = 559
        Me.Split_Terraform.SplitterWidth = 10
        Me.Split_Terraform.TabIndex = 0
        '
        'Panel_Terraforming
        '
        Me.Panel_Terraforming.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Terraforming.Controls.Add(Me.Panel_Terraform_List)
        Me.Panel_Terraforming.Controls.Add(Me.Scroll_Teraforming_List)
        Me.Panel_Terraforming.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Terraforming.Location = New System.Drawing.Point(10, 10)
        Me.Panel_Terraforming.Name = "Panel_Terraforming"
        Me.Panel_Terraforming.Size = New System.Drawing.Size(549, 417)
        Me.Panel_Terraforming.TabIndex = 7
        '
        'Panel_Terraform_List
        '
        Me.Panel_Terraform_List.BackColor = System.Drawing.Color.White
        Me.Panel_Terraform_List.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Terraform_List.Location = New System.Drawing.Point(0, 0)
        Me.Panel_Terraform_List.Name = "Panel_Terraform_List"
        Me.Panel_Terraform_List.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_Terraform_List.Size = New System.Drawing.Size(531, 413)
        Me.Panel_Terraform_List.TabIndex = 6
        '
        'Scroll_Teraforming_List
        '
        Me.Scroll_Teraforming_List.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_Teraforming_List.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_Teraforming_List.LargeChange = 10
        Me.Scroll_Teraforming_List.Location = New System.Drawing.Point(531, 0)
        Me.Scroll_Teraforming_List.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_Teraforming_List.Maximum = CType(100, Long)
        Me.Scroll_Teraforming_List.Minimum = CType(0, Long)
        Me.Scroll_Teraforming_List.Name = "Scroll_Teraforming_List"
        Me.Scroll_Teraforming_List.Size = New System.Drawing.Size(14, 413)
        Me.Scroll_Teraforming_List.SmallChange = 1
        Me.Scroll_Teraforming_List.TabIndex = 3
        Me.Scroll_Teraforming_List.Value = CType(50, Long)
        '
        'Panel_Terraforming_Filter
        '
        Me.Panel_Terraforming_Filter.Controls.Add(Me.TextBox_Terraforming_Filter)
        Me.Panel_Terraforming_Filter.Controls.Add(Me.Label1)
        Me.Panel_Terraforming_Filter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_Terraforming_Filter.Location = New System.Drawing.Point(10, 427)
        Me.Panel_Terraforming_Filter.Name = "Panel_Terraforming_Filter"
        Me.Panel_Terraforming_Filter.Padding = New System.Windows.Forms.Padding(0, 3, 0, 5)
        Me.Panel_Terraforming_Filter.Size = New System.Drawing.Size(549, 26)
        Me.Panel_Terraforming_Filter.TabIndex = 5
        '
        'TextBox_Terraforming_Filter
        '
        Me.TextBox_Terraforming_Filter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_Terraforming_Filter.Location = New System.Drawing.Point(69, 3)
        Me.TextBox_Terraforming_Filter.Name = "TextBox_Terraforming_Filter"
        Me.TextBox_Terraforming_Filter.Size = New System.Drawing.Size(480, 20)
        Me.TextBox_Terraforming_Filter.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label1.Location = New System.Drawing.Point(0, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label1.Size = New System.Drawing.Size(69, 16)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "{1001,3223}:"
        '
        'Panel_Terraform_Properties
        '
        Me.Panel_Terraform_Properties.BackColor = System.Drawing.Color.White
        Me.Panel_Terraform_Properties.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Terraform_Properties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Terraform_Properties.Location = New System.Drawing.Point(0, 10)
        Me.Panel_Terraform_Properties.Name = "Panel_Terraform_Properties"
        Me.Panel_Terraform_Properties.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_Terraform_Properties.Size = New System.Drawing.Size(573, 443)
        Me.Panel_Terraform_Properties.TabIndex = 0
        '
        'Scroll_Terraformin_Properties
        '
        Me.Scroll_Terraformin_Properties.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_Terraformin_Properties.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_Terraformin_Properties.LargeChange = 10
        Me.Scroll_Terraformin_Properties.Location = New System.Drawing.Point(573, 10)
        Me.Scroll_Terraformin_Properties.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_Terraformin_Properties.Maximum = CType(100, Long)
        Me.Scroll_Terraformin_Properties.Minimum = CType(0, Long)
        Me.Scroll_Terraformin_Properties.Name = "Scroll_Terraformin_Properties"
        Me.Scroll_Terraformin_Properties.Size = New System.Drawing.Size(14, 443)
        Me.Scroll_Terraformin_Properties.SmallChange = 1
        Me.Scroll_Terraformin_Properties.TabIndex = 1
        Me.Scroll_Terraformin_Properties.Value = CType(50, Long)
        '
        'tabMapDefaults
        '
        Me.tabMapDefaults.BackColor = System.Drawing.SystemColors.Control
        Me.tabMapDefaults.Controls.Add(Me.Panel_MapDefauls_Container)
        Me.tabMapDefaults.Location = New System.Drawing.Point(4, 22)
        Me.tabMapDefaults.Name = "tabMapDefaults"
        Me.tabMapDefaults.Padding = New System.Windows.Forms.Padding(10)
        Me.tabMapDefaults.Size = New System.Drawing.Size(1156, 463)
        Me.tabMapDefaults.TabIndex = 1
        Me.tabMapDefaults.Text = "mapdefaults"
        '
        'Panel_MapDefauls_Container
        '
        Me.Panel_MapDefauls_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_MapDefauls_Container.Controls.Add(Me.Panel_MapDefaults)
        Me.Panel_MapDefauls_Container.Controls.Add(Me.Scroll_MapDefaults)
        Me.Panel_MapDefauls_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_MapDefauls_Container.Location = New System.Drawing.Point(10, 10)
        Me.Panel_MapDefauls_Container.Name = "Panel_MapDefauls_Container"
        Me.Panel_MapDefauls_Container.Size = New System.Drawing.Size(1136, 443)
        Me.Panel_MapDefauls_Container.TabIndex = 0
        '
        'Panel_MapDefaults
        '
        Me.Panel_MapDefaults.BackColor = System.Drawing.Color.White
        Me.Panel_MapDefaults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_MapDefaults.ForeColor = System.Drawing.Color.Black
        Me.Panel_MapDefaults.Location = New System.Drawing.Point(0, 0)
        Me.Panel_MapDefaults.Name = "Panel_MapDefaults"
        Me.Panel_MapDefaults.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_MapDefaults.Size = New System.Drawing.Size(1118, 439)
        Me.Panel_MapDefaults.TabIndex = 1
        '
        'Scroll_MapDefaults
        '
        Me.Scroll_MapDefaults.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_MapDefaults.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_MapDefaults.LargeChange = 10
        Me.Scroll_MapDefaults.Location = New System.Drawing.Point(1118, 0)
        Me.Scroll_MapDefaults.Margin = New System.Windows.Forms.Padding(4)
        Me.Scroll_MapDefaults.Maximum = CType(100, Long)
        Me.Scroll_MapDefaults.Minimum = CType(0, Long)
        Me.Scroll_MapDefaults.Name = "Scroll_MapDefaults"
        Me.Scroll_MapDefaults.Size = New System.Drawing.Size(14, 439)
        Me.Scroll_MapDefaults.SmallChange = 1
        Me.Scroll_MapDefaults.TabIndex = 0
        Me.Scroll_MapDefaults.Value = CType(50, Long)
        '
        'Panel_Tabs
        '
        Me.Panel_Tabs.Controls.Add(Me.Tab_Groups)
        Me.Panel_Tabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Tabs.Location = New System.Drawing.Point(0, 46)
        Me.Panel_Tabs.Name = "Panel_Tabs"
        Me.Panel_Tabs.Padding = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.Panel_Tabs.Size = New System.Drawing.Size(1174, 489)
        Me.Panel_Tabs.TabIndex = 3
        '
        'StationToolTip
        '
        Me.StationToolTip.OwnerDraw = True
        '
        'Form_Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1174, 561)
        Me.Controls.Add(Me.Panel_Tabs)
        Me.Controls.Add(Me.Panel_Bottom)
        Me.Controls.Add(Me.Panel_Top)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(848, 478)
        Me.Name = "Form_Main"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form_Main"
        Me.Panel_Top.ResumeLayout(False)
        Me.Panel_Bottom.ResumeLayout(False)
        Me.Panel_Bottom.PerformLayout()
        Me.Panel_Loading.ResumeLayout(False)
        Me.Panel_Loading.PerformLayout()
        Me.Tab_Groups.ResumeLayout(False)
        Me.tabComplex.ResumeLayout(False)
        Me.Split_Station.Panel1.ResumeLayout(False)
        Me.Split_Station.Panel2.ResumeLayout(False)
        CType(Me.Split_Station, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Split_Station.ResumeLayout(False)
        Me.Panel_StationList_Container.ResumeLayout(False)
        Me.Panel_Stations_Filter.ResumeLayout(False)
        Me.Panel_Stations_Filter.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.tabProperties.ResumeLayout(False)
        Me.Panel_Complex_Container.ResumeLayout(False)
        Me.Panel_Complex_Name.ResumeLayout(False)
        Me.Panel_Complex_Name.PerformLayout()
        Me.tabBuildmodules.ResumeLayout(False)
        Me.Panel_Modules_Container.ResumeLayout(False)
        Me.Panel_Modules_Filter.ResumeLayout(False)
        Me.Panel_Modules_Filter.PerformLayout()
        Me.tabBuild.ResumeLayout(False)
        Me.Panel_Build_Container.ResumeLayout(False)
        Me.tabMap.ResumeLayout(False)
        Me.Panel_Map_Container.ResumeLayout(False)
        Me.Panel_MapBar.ResumeLayout(False)
        Me.Panel_MapSearch.ResumeLayout(False)
        Me.Panel_MapSearch.PerformLayout()
        Me.tabWares.ResumeLayout(False)
        Me.Split_Ware.Panel1.ResumeLayout(False)
        Me.Split_Ware.Panel2.ResumeLayout(False)
        CType(Me.Split_Ware, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Split_Ware.ResumeLayout(False)
        Me.Panel_WareList_Container.ResumeLayout(False)
        Me.Panel_WareList_Filter.ResumeLayout(False)
        Me.Panel_WareList_Filter.PerformLayout()
        Me.Panel_Ware_Container.ResumeLayout(False)
        Me.tabFaction.ResumeLayout(False)
        Me.Split_Faction.Panel1.ResumeLayout(False)
        Me.Split_Faction.Panel2.ResumeLayout(False)
        CType(Me.Split_Faction, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Split_Faction.ResumeLayout(False)
        Me.Panel_FactionList_Container.ResumeLayout(False)
        Me.Panel_FactionList_Filter.ResumeLayout(False)
        Me.Panel_FactionList_Filter.PerformLayout()
        Me.Panel_FactionProp_Container.ResumeLayout(False)
        Me.tabDiplomacy.ResumeLayout(False)
        Me.Split_Diplomacy.Panel1.ResumeLayout(False)
        Me.Split_Diplomacy.Panel2.ResumeLayout(False)
        CType(Me.Split_Diplomacy, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Split_Diplomacy.ResumeLayout(False)
        Me.Panel_Diplomacy_List_Container.ResumeLayout(False)
        Me.Panel_Diplomacy_List_Filter.ResumeLayout(False)
        Me.Panel_Diplomacy_List_Filter.PerformLayout()
        Me.Panel_Diplomacy_Props_Container.ResumeLayout(False)
        Me.tabShips.ResumeLayout(False)
        Me.Split_Ships.Panel1.ResumeLayout(False)
        Me.Split_Ships.Panel2.ResumeLayout(False)
        CType(Me.Split_Ships, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Split_Ships.ResumeLayout(False)
        Me.Panel_ShipList_Container.ResumeLayout(False)
        Me.Panel_ShipList_Filter.ResumeLayout(False)
        Me.Panel_ShipList_Filter.PerformLayout()
        Me.TabShipProps.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.Panel_ShipProp_Container.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.Panel_Comparison_Container.ResumeLayout(False)
        Me.tabMilitary.ResumeLayout(False)
        Me.Panel_MilitaryList_Filter.ResumeLayout(False)
        Me.Panel_MilitaryList_Filter.PerformLayout()
        Me.TabEquipmentMods.ResumeLayout(False)
        Me.Split_EquipmentMods.Panel1.ResumeLayout(False)
        Me.Split_EquipmentMods.Panel2.ResumeLayout(False)
        CType(Me.Split_EquipmentMods, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Split_EquipmentMods.ResumeLayout(False)
        Me.Panel_EquipmentMods.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.tabTerraform.ResumeLayout(False)
        Me.Split_Terraform.Panel1.ResumeLayout(False)
        Me.Split_Terraform.Panel2.ResumeLayout(False)
        CType(Me.Split_Terraform, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Split_Terraform.ResumeLayout(False)
        Me.Panel_Terraforming.ResumeLayout(False)
        Me.Panel_Terraforming_Filter.ResumeLayout(False)
        Me.Panel_Terraforming_Filter.PerformLayout()
        Me.tabMapDefaults.ResumeLayout(False)
        Me.Panel_MapDefauls_Container.ResumeLayout(False)
        Me.Panel_Tabs.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
