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
        '''  Looks up a localized string similar to &lt;!-- Templates of a new complex and a new station, and the groups of the module list. --&gt;
        '''&lt;defaults&gt;
        '''  &lt;complex class=&quot;complex&quot; name=&quot;Complex&quot;&gt;
        '''    &lt;connections&gt;
        ''' [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property complex_defaults() As String
            Get
                Return ResourceManager.GetString("complex_defaults", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[]. The resource file holds no such
        '''  entry (DDS textures are decoded with the Pfim package), so this returns Nothing.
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
        '''  Looks up a localized string similar to &lt;!-- Classes of equipment modifications (matched by the element names of libraries/equipmentmods)
        '''     and their effects. negative: a rising value is bad; absolute: the value is an amount, not a
        '''     factor; noncalc: the value is shown as it is, as a percentage. --&gt;
        '''&lt;resources&gt;
        ''' [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property equipmentmods_defaults() As String
            Get
                Return ResourceManager.GetString("equipmentmods_defaults", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;!-- Groups of the military list, in the order of their index (an item joins the first group whose
        '''     class matches and whose tags all stand in its slot tags; groups without tags head the groups
        '''     that name them as top_group), turret group orders, and the column sets of the groups. --&gt;
        '''&lt;defaults&gt;
        ''' [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property military_defaults() As String
            Get
                Return ResourceManager.GetString("military_defaults", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;!-- Skills shown for each crew post, keyed by the post id: base marks the post&#x27;s main skill
        '''     (bold), skill marks the others (indented). Each skill id is a skill type of the savegame. --&gt;
        '''&lt;defaults&gt;
        '''  &lt;manager&gt;
        ''' [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property npc_defaults() As String
            Get
                Return ResourceManager.GetString("npc_defaults", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;!-- Names of the ship types, the size groups of the ship list and the subordinate assignments. --&gt;
        '''&lt;defaults&gt;
        '''  &lt;classes&gt;
        '''    &lt;fighter name=&quot;Fighter&quot;/&gt;
        ''' [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property ships_defaults() As String
            Get
                Return ResourceManager.GetString("ships_defaults", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;images&gt;
        '''  &lt;!-- Buttons: 16 x 16, drawn with plain shapes. --&gt;
        '''  &lt;svg id=&quot;button_add&quot; width=&quot;16&quot; height=&quot;16&quot; quality=&quot;2&quot; smooth=&quot;4&quot;&gt;
        '''    &lt;line stroke=&quot;green&quot; stroke-width=&quot;2&quot; x1=&quot;8&quot; y1=&quot;2&quot; x2=&quot;8&quot; y2=&quot;14&quot;/&gt;
        ''' [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property svg_images() As String
            Get
                Return ResourceManager.GetString("svg_images", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;!-- Classes of the ware list (sorted by id; tags name the ware groups and transports each class
        '''     takes), transport types and production methods. --&gt;
        '''&lt;defaults&gt;
        '''  &lt;classes&gt;
        ''' [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property wares_defaults() As String
            Get
                Return ResourceManager.GetString("wares_defaults", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
