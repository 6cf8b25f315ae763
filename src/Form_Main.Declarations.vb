' Declares the main window's WinForms controls, the delegate types it uses for callbacks, and a
' small item type for combo boxes. The controls are WithEvents fields, so any handler that names
' them in a Handles clause attaches to them. Most sections pair a content panel with a
' myVScrollBar, and some also have a filter TextBox with a caption Label. comboItem keeps an id
' together with an untranslated name, and translates the name only when it is read.
Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Because these are WithEvents fields, assigning a new control to one moves its Handles-based
    ''' event handlers to the new instance. Assigning Nothing detaches them.
    ''' </summary>
    Friend WithEvents Label_Complex_Name As Label
    Friend WithEvents Panel_Complex_Container As Panel
    Friend WithEvents Panel_ComplexProp As Panel
    Friend WithEvents Scroll_ComplexProp As myVScrollBar
    Friend WithEvents tabBuild As TabPage
    Friend WithEvents Panel_Build_Container As Panel
    Friend WithEvents Panel_BuildProperties As Panel
    Friend WithEvents Scroll_BuildProperties As myVScrollBar
    Friend WithEvents Panel_Map_Container As Panel
    Friend WithEvents Panel_MapBar As Panel
    Friend WithEvents Label_MapInfo As Label
    Friend WithEvents Panel_Loading As Panel
    Friend WithEvents Label_Loading As Label
    Friend WithEvents Label_LoadValue As Label
    Friend WithEvents StationToolTip As ToolTip
    Friend WithEvents ScrollStationInfo As myVScrollBar
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents Panel_Comparison_Container As Panel
    Friend WithEvents Panel_Comparison As Panel
    Friend WithEvents Scroll_Comparison As myVScrollBar
    Friend WithEvents Panel_Military As Panel
    Friend WithEvents Scroll_Military As myVScrollBar
    Friend WithEvents Split_Terraform As SplitContainer
    Friend WithEvents Panel_Terraform_List As Panel
    Friend WithEvents Scroll_Teraforming_List As myVScrollBar
    Friend WithEvents TextBox_Terraforming_Filter As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Panel_Terraform_Properties As Panel
    Friend WithEvents Scroll_Terraformin_Properties As myVScrollBar
    Friend WithEvents Split_EquipmentMods As SplitContainer
    Friend WithEvents Panel_EquipmentMods_List As Panel
    Friend WithEvents Scroll_EquipmentMods_List As myVScrollBar
    Friend WithEvents Panel3 As Panel
    Friend WithEvents TextBox_EquipmentMods_Filter As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Panel_EquipmentMods_Properties As Panel
    Friend WithEvents Scroll_EquipmentMods_Properties As myVScrollBar
    Friend WithEvents tabDiplomacy As TabPage
    Friend WithEvents Panel_Terraforming_Filter As Panel
    Friend WithEvents Split_Diplomacy As SplitContainer
    Friend WithEvents Panel_Diplomacy_List As Panel
    Friend WithEvents Panel_Diplomacy_List_Container As Panel
    Friend WithEvents Scroll_Diplomacy_List As myVScrollBar
    Friend WithEvents Panel_Diplomacy_Props_Container As Panel
    Friend WithEvents Scroll_Diplomacy_Props As myVScrollBar
    Friend WithEvents Panel_Diplocy_Props As Panel
    Friend WithEvents Panel_Diplomacy_List_Filter As Panel
    Friend WithEvents TextBox_Diplomacy_List_Filter As TextBox
    Friend WithEvents Label_Diplomacy_List_Filter As Label
    Friend WithEvents Panel_DLC As Panel
    Friend WithEvents Panel_MilitaryList_Filter As Panel
    Friend WithEvents TextBox_MilitaryList_Filter As TextBox
    Friend WithEvents Label_MilitaryList_Filter As Label
    Friend WithEvents Panel_EquipmentMods As Panel
    Friend WithEvents Panel_Terraforming As Panel

    ''' <summary>
    ''' The parameters match a Control.Paint handler, so a paint method can be wrapped in this
    ''' delegate and passed along.
    ''' </summary>
    Protected Delegate Sub AnimatorDelegate(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
    Protected Delegate Sub OperationCursor(proccess As ui_draw.AnimatorProcess)
    Protected Delegate Sub OperationInfo(caption As String, value As String, visible As Boolean)
    Protected Delegate Sub UploadData(complex As xml_node)

    ''' <summary>
    ''' An item holding a fixed id next to a display name that is resolved through the translation
    ''' module.
    ''' </summary>
    Private Class comboItem
        ''' <summary>
        ''' The id is kept exactly as passed. Unlike the name, it never goes through translation.
        ''' </summary>
        Public id As String
        ''' <summary>
        ''' This holds the untranslated text, which serves as the lookup key for GetText.
        ''' </summary>
        Private mName As String

        ''' <summary>
        ''' The translation is fetched on every read instead of being cached. The property is typed
        ''' Object, although the value comes from GetText.
        ''' </summary>
        Public ReadOnly Property Name As Object
            Get
                Return module_translate.Languages.GetText(mName)
            End Get
        End Property

        ''' <summary>
        ''' Both arguments are stored without any checks. A Nothing name is only passed to GetText
        ''' later, when Name is read.
        ''' </summary>
        Public Sub New(id As String, name As String)
            Me.id = id
            Me.mName = name
        End Sub
    End Class
End Class
