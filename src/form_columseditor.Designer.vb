<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_ColumsEditor
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ListColumns = New System.Windows.Forms.ListBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.TextUnits = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SelectorWidth = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CheckHidden = New System.Windows.Forms.CheckBox()
        Me.ButtonApply = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.CheckTranslate = New System.Windows.Forms.CheckBox()
        Me.CheckFontLight = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.TextPrefix = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.ComboAlign = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextAttribute = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.CheckBool = New System.Windows.Forms.CheckBox()
        Me.CheckEmpty = New System.Windows.Forms.CheckBox()
        Me.CheckFixed = New System.Windows.Forms.CheckBox()
        Me.SelectorDigits = New System.Windows.Forms.NumericUpDown()
        Me.LabelDigits = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.ComboGroups = New System.Windows.Forms.ComboBox()
        Me.ButtonAdd = New System.Windows.Forms.Button()
        Me.ButtonRemove = New System.Windows.Forms.Button()
        Me.ButtonTop = New System.Windows.Forms.Button()
        Me.ButtonDown = New System.Windows.Forms.Button()
        Me.ButtonSave = New System.Windows.Forms.Button()
        Me.ButtonRestore = New System.Windows.Forms.Button()
        Me.ButtonLoad = New System.Windows.Forms.Button()
        Me.TextItem = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.ComboItems = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TextValue = New System.Windows.Forms.TextBox()
        Me.GroupBox1.SuspendLayout()
        CType(Me.SelectorWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.SelectorDigits, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ListColumns
        '
        Me.ListColumns.FormattingEnabled = True
        Me.ListColumns.Location = New System.Drawing.Point(12, 44)
        Me.ListColumns.Name = "ListColumns"
        Me.ListColumns.Size = New System.Drawing.Size(405, 186)
        Me.ListColumns.TabIndex = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.TextUnits)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.TextName)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.SelectorWidth)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.CheckHidden)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 236)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(502, 82)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Column Properties"
        '
        'TextUnits
        '
        Me.TextUnits.Location = New System.Drawing.Point(345, 50)
        Me.TextUnits.Name = "TextUnits"
        Me.TextUnits.Size = New System.Drawing.Size(140, 20)
        Me.TextUnits.TabIndex = 4
        Me.TextUnits.Tag = """units"""
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(305, 54)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(34, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Units:"
        '
        'TextName
        '
        Me.TextName.Location = New System.Drawing.Point(68, 24)
        Me.TextName.Name = "TextName"
        Me.TextName.Size = New System.Drawing.Size(417, 20)
        Me.TextName.TabIndex = 4
        Me.TextName.Tag = """name"""
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(24, 27)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(38, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Name:"
        '
        'SelectorWidth
        '
        Me.SelectorWidth.Location = New System.Drawing.Point(196, 51)
        Me.SelectorWidth.Maximum = New Decimal(New Integer() {3, 0, 0, 0})
        Me.SelectorWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.SelectorWidth.Name = "SelectorWidth"
        Me.SelectorWidth.Size = New System.Drawing.Size(54, 20)
        Me.SelectorWidth.TabIndex = 2
        Me.SelectorWidth.Tag = """width"""
        Me.SelectorWidth.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(122, 53)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(68, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Width factor:"
        '
        'CheckHidden
        '
        Me.CheckHidden.AutoSize = True
        Me.CheckHidden.Location = New System.Drawing.Point(15, 52)
        Me.CheckHidden.Name = "CheckHidden"
        Me.CheckHidden.Size = New System.Drawing.Size(60, 17)
        Me.CheckHidden.TabIndex = 0
        Me.CheckHidden.Tag = """hidden"""
        Me.CheckHidden.Text = "Hidden"
        Me.CheckHidden.UseVisualStyleBackColor = True
        '
        'ButtonApply
        '
        Me.ButtonApply.Location = New System.Drawing.Point(318, 454)
        Me.ButtonApply.Name = "ButtonApply"
        Me.ButtonApply.Size = New System.Drawing.Size(94, 30)
        Me.ButtonApply.TabIndex = 2
        Me.ButtonApply.Text = "Apply"
        Me.ButtonApply.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Location = New System.Drawing.Point(420, 454)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(94, 30)
        Me.ButtonCancel.TabIndex = 2
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'CheckTranslate
        '
        Me.CheckTranslate.AutoSize = True
        Me.CheckTranslate.Location = New System.Drawing.Point(15, 60)
        Me.CheckTranslate.Name = "CheckTranslate"
        Me.CheckTranslate.Size = New System.Drawing.Size(70, 17)
        Me.CheckTranslate.TabIndex = 0
        Me.CheckTranslate.Tag = """translate"""
        Me.CheckTranslate.Text = "Translate"
        Me.CheckTranslate.UseVisualStyleBackColor = True
        '
        'CheckFontLight
        '
        Me.CheckFontLight.AutoSize = True
        Me.CheckFontLight.Location = New System.Drawing.Point(15, 90)
        Me.CheckFontLight.Name = "CheckFontLight"
        Me.CheckFontLight.Size = New System.Drawing.Size(73, 17)
        Me.CheckFontLight.TabIndex = 0
        Me.CheckFontLight.Tag = """fontlight"""
        Me.CheckFontLight.Text = "Light Font"
        Me.CheckFontLight.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.TextPrefix)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.ComboAlign)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.TextAttribute)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.CheckBool)
        Me.GroupBox2.Controls.Add(Me.CheckEmpty)
        Me.GroupBox2.Controls.Add(Me.CheckFixed)
        Me.GroupBox2.Controls.Add(Me.SelectorDigits)
        Me.GroupBox2.Controls.Add(Me.LabelDigits)
        Me.GroupBox2.Controls.Add(Me.CheckFontLight)
        Me.GroupBox2.Controls.Add(Me.CheckTranslate)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 324)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(502, 124)
        Me.GroupBox2.TabIndex = 3
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Value Properties"
        '
        'TextPrefix
        '
        Me.TextPrefix.Location = New System.Drawing.Point(389, 87)
        Me.TextPrefix.Name = "TextPrefix"
        Me.TextPrefix.Size = New System.Drawing.Size(96, 20)
        Me.TextPrefix.TabIndex = 4
        Me.TextPrefix.Tag = """prefix"""
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(347, 90)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(36, 13)
        Me.Label8.TabIndex = 3
        Me.Label8.Text = "Prefix:"
        '
        'ComboAlign
        '
        Me.ComboAlign.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboAlign.FormattingEnabled = True
        Me.ComboAlign.Items.AddRange(New Object() {"Left", "Center", "Right"})
        Me.ComboAlign.Location = New System.Drawing.Point(166, 87)
        Me.ComboAlign.Name = "ComboAlign"
        Me.ComboAlign.Size = New System.Drawing.Size(131, 21)
        Me.ComboAlign.TabIndex = 6
        Me.ComboAlign.Tag = """align"""
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(130, 91)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(33, 13)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Align:"
        '
        'TextAttribute
        '
        Me.TextAttribute.Location = New System.Drawing.Point(68, 26)
        Me.TextAttribute.Name = "TextAttribute"
        Me.TextAttribute.Size = New System.Drawing.Size(417, 20)
        Me.TextAttribute.TabIndex = 4
        Me.TextAttribute.Tag = """value"""
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(13, 29)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(49, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Attribute:"
        '
        'CheckBool
        '
        Me.CheckBool.AutoSize = True
        Me.CheckBool.Location = New System.Drawing.Point(109, 61)
        Me.CheckBool.Name = "CheckBool"
        Me.CheckBool.Size = New System.Drawing.Size(65, 17)
        Me.CheckBool.TabIndex = 0
        Me.CheckBool.Tag = """bool"""
        Me.CheckBool.Text = "Boolean"
        Me.CheckBool.UseVisualStyleBackColor = True
        '
        'CheckEmpty
        '
        Me.CheckEmpty.AutoSize = True
        Me.CheckEmpty.Location = New System.Drawing.Point(273, 61)
        Me.CheckEmpty.Name = "CheckEmpty"
        Me.CheckEmpty.Size = New System.Drawing.Size(55, 17)
        Me.CheckEmpty.TabIndex = 0
        Me.CheckEmpty.Tag = ""
        Me.CheckEmpty.Text = "Empty"
        Me.CheckEmpty.UseVisualStyleBackColor = True
        '
        'CheckFixed
        '
        Me.CheckFixed.AutoSize = True
        Me.CheckFixed.Location = New System.Drawing.Point(198, 61)
        Me.CheckFixed.Name = "CheckFixed"
        Me.CheckFixed.Size = New System.Drawing.Size(51, 17)
        Me.CheckFixed.TabIndex = 0
        Me.CheckFixed.Tag = """fixed"""
        Me.CheckFixed.Text = "Fixed"
        Me.CheckFixed.UseVisualStyleBackColor = True
        '
        'SelectorDigits
        '
        Me.SelectorDigits.Location = New System.Drawing.Point(431, 60)
        Me.SelectorDigits.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.SelectorDigits.Name = "SelectorDigits"
        Me.SelectorDigits.Size = New System.Drawing.Size(54, 20)
        Me.SelectorDigits.TabIndex = 2
        Me.SelectorDigits.Tag = """decimals"""
        Me.SelectorDigits.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'LabelDigits
        '
        Me.LabelDigits.AutoSize = True
        Me.LabelDigits.Location = New System.Drawing.Point(347, 62)
        Me.LabelDigits.Name = "LabelDigits"
        Me.LabelDigits.Size = New System.Drawing.Size(78, 13)
        Me.LabelDigits.TabIndex = 1
        Me.LabelDigits.Text = "Decimal Place:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 14)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(39, 13)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "Group:"
        '
        'ComboGroups
        '
        Me.ComboGroups.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboGroups.FormattingEnabled = True
        Me.ComboGroups.Location = New System.Drawing.Point(54, 11)
        Me.ComboGroups.Name = "ComboGroups"
        Me.ComboGroups.Size = New System.Drawing.Size(463, 21)
        Me.ComboGroups.TabIndex = 5
        '
        'ButtonAdd
        '
        Me.ButtonAdd.Location = New System.Drawing.Point(423, 44)
        Me.ButtonAdd.Name = "ButtonAdd"
        Me.ButtonAdd.Size = New System.Drawing.Size(94, 30)
        Me.ButtonAdd.TabIndex = 2
        Me.ButtonAdd.Text = "Add"
        Me.ButtonAdd.UseVisualStyleBackColor = True
        '
        'ButtonRemove
        '
        Me.ButtonRemove.Location = New System.Drawing.Point(423, 80)
        Me.ButtonRemove.Name = "ButtonRemove"
        Me.ButtonRemove.Size = New System.Drawing.Size(94, 30)
        Me.ButtonRemove.TabIndex = 2
        Me.ButtonRemove.Text = "Remove"
        Me.ButtonRemove.UseVisualStyleBackColor = True
        '
        'ButtonTop
        '
        Me.ButtonTop.Location = New System.Drawing.Point(423, 116)
        Me.ButtonTop.Name = "ButtonTop"
        Me.ButtonTop.Size = New System.Drawing.Size(94, 30)
        Me.ButtonTop.TabIndex = 2
        Me.ButtonTop.Text = "Move Top"
        Me.ButtonTop.UseVisualStyleBackColor = True
        '
        'ButtonDown
        '
        Me.ButtonDown.Location = New System.Drawing.Point(423, 152)
        Me.ButtonDown.Name = "ButtonDown"
        Me.ButtonDown.Size = New System.Drawing.Size(94, 30)
        Me.ButtonDown.TabIndex = 2
        Me.ButtonDown.Text = "Move Down"
        Me.ButtonDown.UseVisualStyleBackColor = True
        '
        'ButtonSave
        '
        Me.ButtonSave.Location = New System.Drawing.Point(216, 454)
        Me.ButtonSave.Name = "ButtonSave"
        Me.ButtonSave.Size = New System.Drawing.Size(94, 30)
        Me.ButtonSave.TabIndex = 2
        Me.ButtonSave.Text = "Save"
        Me.ButtonSave.UseVisualStyleBackColor = True
        '
        'ButtonRestore
        '
        Me.ButtonRestore.Location = New System.Drawing.Point(12, 454)
        Me.ButtonRestore.Name = "ButtonRestore"
        Me.ButtonRestore.Size = New System.Drawing.Size(94, 30)
        Me.ButtonRestore.TabIndex = 2
        Me.ButtonRestore.Text = "Restore Defaults"
        Me.ButtonRestore.UseVisualStyleBackColor = True
        '
        'ButtonLoad
        '
        Me.ButtonLoad.Location = New System.Drawing.Point(114, 454)
        Me.ButtonLoad.Name = "ButtonLoad"
        Me.ButtonLoad.Size = New System.Drawing.Size(94, 30)
        Me.ButtonLoad.TabIndex = 2
        Me.ButtonLoad.Text = "Load"
        Me.ButtonLoad.UseVisualStyleBackColor = True
        '
        'TextItem
        '
        Me.TextItem.BackColor = System.Drawing.SystemColors.Window
        Me.TextItem.Location = New System.Drawing.Point(536, 45)
        Me.TextItem.Multiline = True
        Me.TextItem.Name = "TextItem"
        Me.TextItem.ReadOnly = True
        Me.TextItem.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextItem.Size = New System.Drawing.Size(606, 403)
        Me.TextItem.TabIndex = 6
        Me.TextItem.TabStop = False
        Me.TextItem.WordWrap = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(533, 14)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(30, 13)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Item:"
        '
        'ComboItems
        '
        Me.ComboItems.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboItems.FormattingEnabled = True
        Me.ComboItems.Location = New System.Drawing.Point(569, 11)
        Me.ComboItems.Name = "ComboItems"
        Me.ComboItems.Size = New System.Drawing.Size(573, 21)
        Me.ComboItems.Sorted = True
        Me.ComboItems.TabIndex = 5
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(533, 463)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(78, 13)
        Me.Label9.TabIndex = 3
        Me.Label9.Text = "Value Preview:"
        '
        'TextValue
        '
        Me.TextValue.Location = New System.Drawing.Point(617, 460)
        Me.TextValue.Name = "TextValue"
        Me.TextValue.ReadOnly = True
        Me.TextValue.Size = New System.Drawing.Size(177, 20)
        Me.TextValue.TabIndex = 7
        '
        'Form_ColumsEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1154, 491)
        Me.Controls.Add(Me.TextValue)
        Me.Controls.Add(Me.TextItem)
        Me.Controls.Add(Me.ComboItems)
        Me.Controls.Add(Me.ComboGroups)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonDown)
        Me.Controls.Add(Me.ButtonTop)
        Me.Controls.Add(Me.ButtonRemove)
        Me.Controls.Add(Me.ButtonAdd)
        Me.Controls.Add(Me.ButtonRestore)
        Me.Controls.Add(Me.ButtonLoad)
        Me.Controls.Add(Me.ButtonSave)
        Me.Controls.Add(Me.ButtonApply)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ListColumns)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form_ColumsEditor"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Columns Editor"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.SelectorWidth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.SelectorDigits, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ListColumns As System.Windows.Forms.ListBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckTranslate As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonApply As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents CheckHidden As System.Windows.Forms.CheckBox
    Friend WithEvents SelectorWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CheckFontLight As System.Windows.Forms.CheckBox
    Friend WithEvents TextUnits As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents TextAttribute As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents CheckBool As System.Windows.Forms.CheckBox
    Friend WithEvents CheckFixed As System.Windows.Forms.CheckBox
    Friend WithEvents SelectorDigits As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelDigits As System.Windows.Forms.Label
    Friend WithEvents ComboAlign As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents ComboGroups As System.Windows.Forms.ComboBox
    Friend WithEvents ButtonAdd As System.Windows.Forms.Button
    Friend WithEvents ButtonRemove As System.Windows.Forms.Button
    Friend WithEvents ButtonTop As System.Windows.Forms.Button
    Friend WithEvents ButtonDown As System.Windows.Forms.Button
    Friend WithEvents TextPrefix As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents CheckEmpty As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonSave As System.Windows.Forms.Button
    Friend WithEvents ButtonRestore As System.Windows.Forms.Button
    Friend WithEvents ButtonLoad As System.Windows.Forms.Button
    Friend WithEvents TextItem As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ComboItems As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents TextValue As System.Windows.Forms.TextBox
End Class
