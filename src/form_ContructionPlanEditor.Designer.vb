<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class form_ContructionPlanEditor
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Panel_Top = New System.Windows.Forms.Panel()
        Me.Label_Name = New System.Windows.Forms.Label()
        Me.TextBox_Name = New System.Windows.Forms.TextBox()
        Me.Label_Description = New System.Windows.Forms.Label()
        Me.TextBox_Description = New System.Windows.Forms.TextBox()
        Me.Panel_Bar = New System.Windows.Forms.Panel()
        Me.Button_Cancel = New System.Windows.Forms.Button()
        Me.Button_OK = New System.Windows.Forms.Button()
        Me.Panel_Container = New System.Windows.Forms.Panel()
        Me.Panel_Plan = New System.Windows.Forms.Panel()
        Me.Scroll_Plan = New X4Builder.myVScrollBar()
        Me.Panel_Top.SuspendLayout()
        Me.Panel_Bar.SuspendLayout()
        Me.Panel_Container.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel_Top
        '
        Me.Panel_Top.Controls.Add(Me.Label_Name)
        Me.Panel_Top.Controls.Add(Me.TextBox_Name)
        Me.Panel_Top.Controls.Add(Me.Label_Description)
        Me.Panel_Top.Controls.Add(Me.TextBox_Description)
        Me.Panel_Top.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel_Top.Location = New System.Drawing.Point(10, 10)
        Me.Panel_Top.Name = "Panel_Top"
        Me.Panel_Top.Size = New System.Drawing.Size(564, 58)
        Me.Panel_Top.TabIndex = 0
        '
        'Label_Name
        '
        Me.Label_Name.Location = New System.Drawing.Point(0, 3)
        Me.Label_Name.Name = "Label_Name"
        Me.Label_Name.Size = New System.Drawing.Size(120, 20)
        Me.Label_Name.TabIndex = 0
        Me.Label_Name.Text = "Label_Name"
        '
        'TextBox_Name
        '
        Me.TextBox_Name.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox_Name.Location = New System.Drawing.Point(126, 0)
        Me.TextBox_Name.Name = "TextBox_Name"
        Me.TextBox_Name.Size = New System.Drawing.Size(438, 20)
        Me.TextBox_Name.TabIndex = 1
        '
        'Label_Description
        '
        Me.Label_Description.Location = New System.Drawing.Point(0, 31)
        Me.Label_Description.Name = "Label_Description"
        Me.Label_Description.Size = New System.Drawing.Size(120, 20)
        Me.Label_Description.TabIndex = 2
        Me.Label_Description.Text = "Label_Description"
        '
        'TextBox_Description
        '
        Me.TextBox_Description.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox_Description.Location = New System.Drawing.Point(126, 28)
        Me.TextBox_Description.Name = "TextBox_Description"
        Me.TextBox_Description.Size = New System.Drawing.Size(438, 20)
        Me.TextBox_Description.TabIndex = 3
        '
        'Panel_Bar
        '
        Me.Panel_Bar.Controls.Add(Me.Button_Cancel)
        Me.Panel_Bar.Controls.Add(Me.Button_OK)
        Me.Panel_Bar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_Bar.Location = New System.Drawing.Point(10, 400)
        Me.Panel_Bar.Name = "Panel_Bar"
        Me.Panel_Bar.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.Panel_Bar.Size = New System.Drawing.Size(564, 31)
        Me.Panel_Bar.TabIndex = 2
        '
        'Button_Cancel
        '
        Me.Button_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button_Cancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.Button_Cancel.Location = New System.Drawing.Point(296, 5)
        Me.Button_Cancel.Name = "Button_Cancel"
        Me.Button_Cancel.Size = New System.Drawing.Size(134, 26)
        Me.Button_Cancel.TabIndex = 6
        Me.Button_Cancel.Text = "Button_Cancel"
        Me.Button_Cancel.UseVisualStyleBackColor = True
        '
        'Button_OK
        '
        Me.Button_OK.Dock = System.Windows.Forms.DockStyle.Right
        Me.Button_OK.Location = New System.Drawing.Point(430, 5)
        Me.Button_OK.Name = "Button_OK"
        Me.Button_OK.Size = New System.Drawing.Size(134, 26)
        Me.Button_OK.TabIndex = 7
        Me.Button_OK.Text = "Button_OK"
        Me.Button_OK.UseVisualStyleBackColor = True
        '
        'Panel_Container
        '
        Me.Panel_Container.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel_Container.Controls.Add(Me.Panel_Plan)
        Me.Panel_Container.Controls.Add(Me.Scroll_Plan)
        Me.Panel_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Container.Location = New System.Drawing.Point(10, 68)
        Me.Panel_Container.Name = "Panel_Container"
        Me.Panel_Container.Size = New System.Drawing.Size(564, 332)
        Me.Panel_Container.TabIndex = 1
        '
        'Panel_Plan
        '
        Me.Panel_Plan.BackColor = System.Drawing.Color.White
        Me.Panel_Plan.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Plan.Location = New System.Drawing.Point(0, 0)
        Me.Panel_Plan.Name = "Panel_Plan"
        Me.Panel_Plan.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_Plan.Size = New System.Drawing.Size(546, 328)
        Me.Panel_Plan.TabIndex = 1
        '
        'Scroll_Plan
        '
        Me.Scroll_Plan.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_Plan.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_Plan.LargeChange = 10
        Me.Scroll_Plan.Location = New System.Drawing.Point(546, 0)
        Me.Scroll_Plan.Maximum = 100
        Me.Scroll_Plan.Minimum = 0
        Me.Scroll_Plan.Name = "Scroll_Plan"
        Me.Scroll_Plan.Size = New System.Drawing.Size(14, 328)
        Me.Scroll_Plan.SmallChange = 1
        Me.Scroll_Plan.TabIndex = 0
        Me.Scroll_Plan.Value = 50
        '
        'form_ContructionPlanEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button_Cancel
        Me.ClientSize = New System.Drawing.Size(584, 441)
        Me.Controls.Add(Me.Panel_Container)
        Me.Controls.Add(Me.Panel_Top)
        Me.Controls.Add(Me.Panel_Bar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "form_ContructionPlanEditor"
        Me.Padding = New System.Windows.Forms.Padding(10)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "form_ContructionPlanEditor"
        Me.Panel_Top.ResumeLayout(False)
        Me.Panel_Top.PerformLayout()
        Me.Panel_Bar.ResumeLayout(False)
        Me.Panel_Container.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Panel_Top As Panel
    Friend WithEvents Label_Name As Label
    Friend WithEvents TextBox_Name As TextBox
    Friend WithEvents Label_Description As Label
    Friend WithEvents TextBox_Description As TextBox
    Friend WithEvents Panel_Bar As Panel
    Friend WithEvents Panel_Container As Panel
    Friend WithEvents Panel_Plan As Panel
    Friend WithEvents Scroll_Plan As myVScrollBar
    Friend WithEvents Button_Cancel As Button
    Friend WithEvents Button_OK As Button
End Class
