<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_Workforce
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
        Me.Button_OK = New System.Windows.Forms.Button()
        Me.Button_Cancel = New System.Windows.Forms.Button()
        Me.TextBox_Value = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label_Max = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button_OK
        '
        Me.Button_OK.Dock = System.Windows.Forms.DockStyle.Right
        Me.Button_OK.Location = New System.Drawing.Point(310, 6)
        Me.Button_OK.Name = "Button_OK"
        Me.Button_OK.Size = New System.Drawing.Size(134, 24)
        Me.Button_OK.TabIndex = 5
        Me.Button_OK.Text = "Button_OK"
        Me.Button_OK.UseVisualStyleBackColor = True
        '
        'Button_Cancel
        '
        Me.Button_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button_Cancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.Button_Cancel.Location = New System.Drawing.Point(176, 6)
        Me.Button_Cancel.Name = "Button_Cancel"
        Me.Button_Cancel.Size = New System.Drawing.Size(134, 24)
        Me.Button_Cancel.TabIndex = 4
        Me.Button_Cancel.Text = "Button_Cancel"
        Me.Button_Cancel.UseVisualStyleBackColor = True
        '
        'TextBox_Value
        '
        Me.TextBox_Value.Dock = System.Windows.Forms.DockStyle.Top
        Me.TextBox_Value.Location = New System.Drawing.Point(10, 10)
        Me.TextBox_Value.Name = "TextBox_Value"
        Me.TextBox_Value.Size = New System.Drawing.Size(444, 20)
        Me.TextBox_Value.TabIndex = 3
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Label_Max)
        Me.Panel1.Controls.Add(Me.Button_Cancel)
        Me.Panel1.Controls.Add(Me.Button_OK)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(10, 30)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(0, 6, 0, 0)
        Me.Panel1.Size = New System.Drawing.Size(444, 30)
        Me.Panel1.TabIndex = 6
        '
        'Label_Max
        '
        Me.Label_Max.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label_Max.Location = New System.Drawing.Point(0, 6)
        Me.Label_Max.Name = "Label_Max"
        Me.Label_Max.Size = New System.Drawing.Size(176, 24)
        Me.Label_Max.TabIndex = 6
        Me.Label_Max.Text = "Label1"
        Me.Label_Max.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Form_Workforce
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(464, 67)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.TextBox_Value)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form_Workforce"
        Me.Padding = New System.Windows.Forms.Padding(10)
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Form_Workforce"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button_OK As System.Windows.Forms.Button
    Friend WithEvents Button_Cancel As System.Windows.Forms.Button
    Friend WithEvents TextBox_Value As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label_Max As System.Windows.Forms.Label
End Class
