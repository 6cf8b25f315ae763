<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_Extension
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
    Me.Panel_Info = New System.Windows.Forms.Panel()
    Me.Button_Close = New System.Windows.Forms.Button()
    Me.SuspendLayout()
    '
    'Panel_Info
    '
    Me.Panel_Info.Dock = System.Windows.Forms.DockStyle.Top
    Me.Panel_Info.Location = New System.Drawing.Point(10, 10)
    Me.Panel_Info.Name = "Panel_Info"
    Me.Panel_Info.Size = New System.Drawing.Size(780, 107)
    Me.Panel_Info.TabIndex = 0
    '
    'Button_Close
    '
    Me.Button_Close.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.Button_Close.Location = New System.Drawing.Point(611, 123)
    Me.Button_Close.Name = "Button_Close"
    Me.Button_Close.Size = New System.Drawing.Size(179, 30)
    Me.Button_Close.TabIndex = 1
    Me.Button_Close.Text = "Button_Close"
    Me.Button_Close.UseVisualStyleBackColor = True
    '
    'Form_Extension
    '
    Me.AcceptButton = Me.Button_Close
    Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.CancelButton = Me.Button_Close
    Me.ClientSize = New System.Drawing.Size(800, 163)
    Me.Controls.Add(Me.Button_Close)
    Me.Controls.Add(Me.Panel_Info)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "Form_Extension"
    Me.Padding = New System.Windows.Forms.Padding(10)
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Form_Extension"
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents Panel_Info As Panel
  Friend WithEvents Button_Close As Button
End Class
