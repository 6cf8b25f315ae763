<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class form_StationExpanding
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
        Me.Panel_Bar = New System.Windows.Forms.Panel()
        Me.Button_Cancel = New System.Windows.Forms.Button()
        Me.Button_OK = New System.Windows.Forms.Button()
        Me.Panel_Container = New System.Windows.Forms.Panel()
        Me.Panel_Expanding = New System.Windows.Forms.Panel()
        Me.Scroll_Expanding = New X4Builder.myVScrollBar()
        Me.Panel_Bar.SuspendLayout()
        Me.Panel_Container.SuspendLayout()
        Me.SuspendLayout()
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
        Me.Panel_Bar.TabIndex = 0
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
        Me.Panel_Container.Controls.Add(Me.Panel_Expanding)
        Me.Panel_Container.Controls.Add(Me.Scroll_Expanding)
        Me.Panel_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Container.Location = New System.Drawing.Point(10, 10)
        Me.Panel_Container.Name = "Panel_Container"
        Me.Panel_Container.Size = New System.Drawing.Size(564, 390)
        Me.Panel_Container.TabIndex = 1
        '
        'Panel_Expanding
        '
        Me.Panel_Expanding.BackColor = System.Drawing.Color.White
        Me.Panel_Expanding.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel_Expanding.Location = New System.Drawing.Point(0, 0)
        Me.Panel_Expanding.Name = "Panel_Expanding"
        Me.Panel_Expanding.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel_Expanding.Size = New System.Drawing.Size(546, 386)
        Me.Panel_Expanding.TabIndex = 1
        '
        'Scroll_Expanding
        '
        Me.Scroll_Expanding.BackColor = System.Drawing.SystemColors.Control
        Me.Scroll_Expanding.Dock = System.Windows.Forms.DockStyle.Right
        Me.Scroll_Expanding.LargeChange = 10
        Me.Scroll_Expanding.Location = New System.Drawing.Point(546, 0)
        Me.Scroll_Expanding.Maximum = 100
        Me.Scroll_Expanding.Minimum = 0
        Me.Scroll_Expanding.Name = "Scroll_Expanding"
        Me.Scroll_Expanding.Size = New System.Drawing.Size(14, 386)
        Me.Scroll_Expanding.SmallChange = 1
        Me.Scroll_Expanding.TabIndex = 0
        Me.Scroll_Expanding.Value = 50
        '
        'form_StationExpanding
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 441)
        Me.Controls.Add(Me.Panel_Container)
        Me.Controls.Add(Me.Panel_Bar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "form_StationExpanding"
        Me.Padding = New System.Windows.Forms.Padding(10)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "form_StationExpanding"
        Me.Panel_Bar.ResumeLayout(False)
        Me.Panel_Container.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Panel_Bar As Panel
    Friend WithEvents Panel_Container As Panel
    Friend WithEvents Panel_Expanding As Panel
    Friend WithEvents Scroll_Expanding As myVScrollBar
    Friend WithEvents Button_Cancel As Button
    Friend WithEvents Button_OK As Button
End Class
