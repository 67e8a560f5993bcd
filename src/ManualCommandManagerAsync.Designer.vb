Partial Class ManualCommandManagerAsync
    Inherits SerialPortManager

    Friend WithEvents btnClear As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSend As System.Windows.Forms.ToolStripButton
    Friend WithEvents cbxManualCommand As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents tsManualCommand As System.Windows.Forms.ToolStrip
    'Required by the Windows Form Designer
    Private Sub InitializeComponent()
        Me.tsManualCommand = New System.Windows.Forms.ToolStrip()
        Me.cbxManualCommand = New System.Windows.Forms.ToolStripComboBox()
        Me.btnSend = New System.Windows.Forms.ToolStripButton()
        Me.btnClear = New System.Windows.Forms.ToolStripButton()
        Me.tsManualCommand.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsManualCommand
        '
        Me.tsManualCommand.CanOverflow = False
        Me.tsManualCommand.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.tsManualCommand.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsManualCommand.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbxManualCommand, Me.btnSend, Me.btnClear})
        Me.tsManualCommand.Location = New System.Drawing.Point(0, 0)
        Me.tsManualCommand.Name = "tsManualCommand"
        Me.tsManualCommand.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsManualCommand.Size = New System.Drawing.Size(700, 28)
        Me.tsManualCommand.Stretch = True
        Me.tsManualCommand.TabIndex = 1
        '
        'cbxManualCommand
        '
        Me.cbxManualCommand.AutoSize = False
        Me.cbxManualCommand.Margin = New System.Windows.Forms.Padding(5, 0, 3, 0)
        Me.cbxManualCommand.Name = "cbxManualCommand"
        Me.cbxManualCommand.Size = New System.Drawing.Size(450, 23)
        Me.cbxManualCommand.ToolTipText = "Input for manual commands."
        '
        'btnSend
        '
        Me.btnSend.AutoSize = False
        Me.btnSend.Image = Global.Velociraptor_2015.My.Resources.Resources.Send_Manual_btn_up
        Me.btnSend.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnSend.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(142, 25)
        Me.btnSend.Text = "Send Manual Command"
        Me.btnSend.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me.btnSend.ToolTipText = "Send manual command."
        '
        'btnClear
        '
        Me.btnClear.AutoSize = False
        Me.btnClear.Image = Global.Velociraptor_2015.My.Resources.Resources.Clear_btn_up
        Me.btnClear.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnClear.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(50, 25)
        Me.btnClear.Text = "Clear"
        Me.btnClear.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me.btnClear.ToolTipText = "Clear display and commands."
        '
        'ManualCommanDCManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.tsManualCommand)
        Me.Name = "ManualCommanDCManager"
        Me.Size = New System.Drawing.Size(700, 54)
        Me.Controls.SetChildIndex(Me.tsManualCommand, 0)
        Me.tsManualCommand.ResumeLayout(False)
        Me.tsManualCommand.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
