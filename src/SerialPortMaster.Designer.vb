Partial Class SerialPortMaster
    Inherits ControllerManager

    Friend WithEvents cmsMsgDisplay As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents Cut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Copy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Paste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Clear As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents rtbMsgDisplay As System.Windows.Forms.RichTextBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.rtbMsgDisplay = New System.Windows.Forms.RichTextBox()
        Me.cmsMsgDisplay = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.Cut = New System.Windows.Forms.ToolStripMenuItem()
        Me.Copy = New System.Windows.Forms.ToolStripMenuItem()
        Me.Paste = New System.Windows.Forms.ToolStripMenuItem()
        Me.SelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.Clear = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsMsgDisplay.SuspendLayout()
        Me.SuspendLayout()
        '
        'SP
        '
        Me.SP.PortName = "COM5"
        '
        'rtbMsgDisplay
        '
        Me.rtbMsgDisplay.ContextMenuStrip = Me.cmsMsgDisplay
        Me.rtbMsgDisplay.DetectUrls = False
        Me.rtbMsgDisplay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbMsgDisplay.HideSelection = False
        Me.rtbMsgDisplay.Location = New System.Drawing.Point(0, 0)
        Me.rtbMsgDisplay.Name = "rtbMsgDisplay"
        Me.rtbMsgDisplay.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.rtbMsgDisplay.Size = New System.Drawing.Size(705, 276)
        Me.rtbMsgDisplay.TabIndex = 3
        Me.rtbMsgDisplay.Text = ""
        Me.rtbMsgDisplay.WordWrap = False
        '
        'cmsMsgDisplay
        '
        Me.cmsMsgDisplay.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Cut, Me.Copy, Me.Paste, Me.SelectAll, Me.ToolStripSeparator5, Me.Clear})
        Me.cmsMsgDisplay.Name = "cmsMsgDisplay"
        Me.cmsMsgDisplay.Size = New System.Drawing.Size(165, 120)
        '
        'Cut
        '
        Me.Cut.Name = "Cut"
        Me.Cut.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.Cut.Size = New System.Drawing.Size(164, 22)
        Me.Cut.Text = "Cut"
        '
        'Copy
        '
        Me.Copy.Name = "Copy"
        Me.Copy.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.Copy.Size = New System.Drawing.Size(164, 22)
        Me.Copy.Text = "Copy"
        '
        'Paste
        '
        Me.Paste.Name = "Paste"
        Me.Paste.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.Paste.Size = New System.Drawing.Size(164, 22)
        Me.Paste.Text = "Paste"
        '
        'SelectAll
        '
        Me.SelectAll.Name = "SelectAll"
        Me.SelectAll.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.SelectAll.Size = New System.Drawing.Size(164, 22)
        Me.SelectAll.Text = "Select All"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(161, 6)
        '
        'Clear
        '
        Me.Clear.Name = "Clear"
        Me.Clear.Size = New System.Drawing.Size(164, 22)
        Me.Clear.Text = "Clear Display"
        '
        'SerialPortMaster
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.rtbMsgDisplay)
        Me.Name = "SerialPortMaster"
        Me.Size = New System.Drawing.Size(705, 355)
        Me.Controls.SetChildIndex(Me.rtbMsgDisplay, 0)
        Me.cmsMsgDisplay.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
