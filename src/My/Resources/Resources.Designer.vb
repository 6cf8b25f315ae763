Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("X4Builder.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property builder_caption_back() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("builder_caption_back", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to [Base]
        '''id = &quot;default&quot;
        '''source = &quot;0001-remote&quot;
        '''landmark = &quot;X4: Foundations&quot;
        '''name = &quot;Default&quot;,&quot;DefaultDefault&quot;,&quot;VeryDefault&quot;
        '''description = &quot;The original X4.&quot;,&quot;&quot;,&quot;&quot;
        '''ID,NAME,TEXTID,MIN,MAX,MIN,MAX
        ''',Loaded,,0,1,0,1
        ''',TypeID,,286,3,286,3
        ''',Version,,1,1
        ''',RecoveryTime,,24,24
        ''',Unknown1,,1,1
        ''',Unknown12,,1,1
        ''',Tutorial,,True,True
        ''',Unknown14,,2000000000,2000000000
        ''',Unknown15,,10000,10000
        ''',EventCounters,,5000,5000
        ''',CounterID,,,,,
        ''',Val,,1,1,1,1
        ''',Trigger1ID,,,,,
        ''',Ind [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property complex_defaults() As String
            Get
                Return ResourceManager.GetString("complex_defaults", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property DDS_dll() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("DDS_dll", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The self-made catalog folder will correcly diff, with the latest game files. Running this older version of the game you will see a desync in the build log. You can make SAR rules to suppress those in the extension manager. This file directly maps to the known game version around the release of this builder version in a non DLC state..
        '''</summary>
        Friend ReadOnly Property diffs() As String
            Get
                Return ResourceManager.GetString("diffs", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ego_dlc_boron() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ego_dlc_boron", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ego_dlc_mini_01() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ego_dlc_mini_01", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ego_dlc_mini_02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ego_dlc_mini_02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ego_dlc_pirate() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ego_dlc_pirate", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ego_dlc_split() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ego_dlc_split", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ego_dlc_terran() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ego_dlc_terran", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ego_dlc_timelines() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ego_dlc_timelines", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ego_dlc_ventures() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ego_dlc_ventures", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to [Base]
        '''id = &quot;default&quot;
        '''source = &quot;0001-remote&quot;
        '''landmark = &quot;X4: Foundations&quot;
        '''name = &quot;Default&quot;
        '''description = &quot;The original X4.&quot;
        '''ID,LOADED,TYPEID,BLUEPRINT_EMP,FILTER_FACTION,FILTER_RACE,FILTER_SIZE_MAX,NAME,TEXTID,FACTION,FILTER_VERSION,FACTION0,FACTION1,FACTION2,FACTION3,FACTION4,FACTION5,FACTION6,FACTION7,FACTION8,FACTION9
        '''engine_arg_spectator_01_mk1,,arguments,,,,,,100115801,,,,,,,,,,,,,
        '''engine_arg_pilot_combat_01_mk1,,arguments,,,,,,100115831,,,,,,,,,,internally consistent;indicated;systematic;
        '''engine_arg_pilot_combat_02_mk1,,arguments,,,,,,100115832,,,,,,,,,,descriptive;qualitative;assigned;
        '''engine_arg_pilot_combat_03_mk1,,argumen [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property equipmentmods_defaults() As String
            Get
                Return ResourceManager.GetString("equipmentmods_defaults", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to [Base]
        '''id = &quot;default&quot;
        '''source = &quot;0001-remote&quot;
        '''landmark = &quot;X4: Foundations&quot;
        '''name = &quot;Default&quot;
        '''description = &quot;The original X4.&quot;
        '''ID,Loaded,Safe,Type,UnitGroups
        ''',connections/connection?/conditions/costs,Ware,Amount
        '''cls_arg_knife_char_barman,,,,
        ''',connections/connection/conditions/costs,ware_arg_knife_01_mk1,1
        '''cls_arg_spectator_char_barman,,,,
        ''',connections/connection/conditions/costs,ware_arg_spectator_01_mk1,1
        '''cls_arg_worker_sci_char_barman,,,,
        ''',connections/connection/conditions/costs,ware_arg_worker_sci_01_mk1,1
        '''cls_arg_worker_tech_char_ba [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property military_defaults() As String
            Get
                Return ResourceManager.GetString("military_defaults", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to [Base]
        '''id = &quot;default&quot;
        '''source = &quot;0001-remote&quot;
        '''landmark = &quot;X4: Foundations&quot;
        '''name = &quot;Default&quot;
        '''description = &quot;The original X4.&quot;
        '''ID,NAME,GROUP,LEVEL,BOARDING_DEFENCE,SKILLVARIATION,EXPERT_TRADER
        ''',Personal. Spr,,6,0.9,7,True
        '''Personal_02_Arg_M2_Dual_SysDef_r1,,--- Argon Prime - S&apos;a Cerberus Med Dock --- A,1,0.5,1,False
        '''Personal_01_Arg_XL_PlanDef_r1,,--- Argon Prime - S&apos;a Cerberus Med Dock --- B,7,1,1,False
        '''Personal_01_Arg_L_DefBig_r2,,--- Argon Prime  [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property npc_defaults() As String
            Get
                Return ResourceManager.GetString("npc_defaults", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to [Base]
        '''id = &quot;default&quot;
        '''source = &quot;0001-remote&quot;
        '''landmark = &quot;X4: Foundations&quot;
        '''name = &quot;Default&quot;
        '''description = &quot;The original X4.&quot;
        '''ID,LOADED,TYPEID,CROSSSECTION,COLLISIONFACTOR,HYDRODYNAMICFACTOR,DESC_ID,FACTION,MASS,NAME,NODROP,PERSONNEL,POSITIONINASSEMBLY,RACE,TEXTID,TYPE,VARIATION,VARIATIONGROUP,SECONDARY_GROUP
        '''generic_dlc_black_templar_xs_fighter_01_a_macro,,class,3.095329129999989,0.138,100,801273,generic,2.5,GENERIC_2796594033,,5,98000,generic,801273,fighter,macro_common_a,4,911001U
        '''ship_arg_s_fighter_01_a_m [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property ships_defaults() As String
            Get
                Return ResourceManager.GetString("ships_defaults", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to [Base]
        '''id = &quot;default&quot;
        '''source = &quot;0001-remote&quot;
        '''landmark = &quot;X4: Foundations&quot;
        '''name = &quot;Default&quot;
        '''description = &quot;The original X4.&quot;
        '''&lt;svg width=&quot;100%&quot; height=&quot;100%&quot; viewBox=&quot;0 0 190 190&quot; version=&quot;1.1&quot;
        '''xmlns=&quot;http://www.w3.org/2000/svg&quot;
        '''xmlns:xlink=&quot;http://www.w3.org/1999/xlink&quot; xml:space=&quot;preserve&quot;
        '''xmlns:serif=&quot;http://www.serif.com/&quot; style=&quot;fill-rule:even-odd;clip-rule:evenodd;stroke-linejoin:round;stroke-miterlimit:2;&quot;&gt;
        '''    &lt;g id=&quot;bg&quot; opacity=&quot;0&quot;&gt;
        '''        &lt;path d=&quot;M0,0l190,-0l0,190l-190,0l0,-190Z&quot; style=&quot;fill:white;&quot;/&gt;
        '''    &lt;/g&gt;
        '''&lt;!--  [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property svg_images() As String
            Get
                Return ResourceManager.GetString("svg_images", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to [Base]
        '''id = &quot;default&quot;
        '''source = &quot;0001-remote&quot;
        '''landmark = &quot;X4: Foundations&quot;
        '''name = &quot;Default&quot;
        '''description = &quot;The original X4.&quot;
        '''ID,Loaded,TypeID,MediumID,Transport,Volume,Price_Avg,Price_Min,Price_Max,PriceDeviation,PriceSpreadRatio,Container,Economy,MiningEffect,ProductionTime,ProductionMethodID,ProductionBasePrice,StoryRelevant,Illegal,TextID,Purpose
        '''ware_con_satellite_01,,container,large,universe,28444,3500000,2915000,4085000,,,ware_con_containersatellite_01,true,true,,,,,,102976,
        '''ware_con_satellite_02,,container,large,universe,28444,3500000,2915 [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property wares_defaults() As String
            Get
                Return ResourceManager.GetString("wares_defaults", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
