Partial Class ControllerManager
    Inherits Velociraptor_2015.ManualCommandManager


    ''' <summary>
    '''A button to open a form for downloading a text file.
    ''' </summary>
    Friend WithEvents btnDownloadTextFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnReboot As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnQuery As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnCall As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblCallResult As System.Windows.Forms.ToolStripLabel
    Friend WithEvents lblQMessage As System.Windows.Forms.ToolStripLabel
    Friend WithEvents btnDownloadExcel As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblFeedBack As System.Windows.Forms.ToolStripLabel
    Friend WithEvents btnCommandCheck As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnTerminate As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsController As System.Windows.Forms.ToolStrip

    ''' <summary>
    '''To load buttons/labels.
    ''' </summary>
    Private Sub InitializeComponent()
        Me.tsController = New System.Windows.Forms.ToolStrip()
        Me.btnCall = New System.Windows.Forms.ToolStripButton()
        Me.lblCallResult = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnQuery = New System.Windows.Forms.ToolStripButton()
        Me.lblQMessage = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnReboot = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnDownloadTextFile = New System.Windows.Forms.ToolStripButton()
        Me.btnDownloadExcel = New System.Windows.Forms.ToolStripButton()
        Me.btnTerminate = New System.Windows.Forms.ToolStripButton()
        Me.lblFeedBack = New System.Windows.Forms.ToolStripLabel()
        Me.btnCommandCheck = New System.Windows.Forms.ToolStripButton()
        Me.tsController.SuspendLayout()
        Me.SuspendLayout()
        '
        'SP
        '
        SP.PortName = "COM5"
        '
        'tsController
        '
        Me.tsController.AutoSize = False
        Me.tsController.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.tsController.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsController.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnCall, Me.lblCallResult, Me.ToolStripSeparator4, Me.btnQuery, Me.lblQMessage, Me.ToolStripSeparator2, Me.btnReboot, Me.ToolStripSeparator3, Me.btnDownloadTextFile, Me.btnDownloadExcel, Me.btnTerminate, Me.lblFeedBack, Me.btnCommandCheck})
        Me.tsController.Location = New System.Drawing.Point(0, 0)
        Me.tsController.Name = "tsController"
        Me.tsController.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsController.Size = New System.Drawing.Size(704, 25)
        Me.tsController.Stretch = True
        Me.tsController.TabIndex = 2
        '
        'btnCall
        '
        Me.btnCall.AutoSize = False
        Me.btnCall.Image = My.Resources.Clear_btn_up
        Me.btnCall.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnCall.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnCall.Name = "btnCall"
        Me.btnCall.Size = New System.Drawing.Size(50, 25)
        Me.btnCall.Text = "Call"
        Me.btnCall.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me.btnCall.ToolTipText = "Call controller."
        '
        'lblCallResult
        '
        Me.lblCallResult.AutoSize = False
        Me.lblCallResult.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.lblCallResult.Image = My.Resources.CheckNothing
        Me.lblCallResult.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.lblCallResult.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.lblCallResult.Name = "lblCallResult"
        Me.lblCallResult.Size = New System.Drawing.Size(18, 16)
        Me.lblCallResult.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 25)
        '
        'btnQuery
        '
        Me.btnQuery.AutoSize = False
        Me.btnQuery.Image = My.Resources.Clear_btn_up
        Me.btnQuery.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnQuery.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnQuery.Name = "btnQuery"
        Me.btnQuery.Size = New System.Drawing.Size(50, 25)
        Me.btnQuery.Text = "Query"
        Me.btnQuery.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me.btnQuery.ToolTipText = "Query controller."
        '
        'lblQMessage
        '
        Me.lblQMessage.AutoSize = False
        Me.lblQMessage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblQMessage.Name = "lblQMessage"
        Me.lblQMessage.Size = New System.Drawing.Size(110, 25)
        Me.lblQMessage.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me.lblQMessage.ToolTipText = "Full query message."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'btnReboot
        '
        Me.btnReboot.AutoSize = False
        Me.btnReboot.Image = My.Resources.Clear_btn_up
        Me.btnReboot.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnReboot.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnReboot.Name = "btnReboot"
        Me.btnReboot.Size = New System.Drawing.Size(50, 25)
        Me.btnReboot.Text = "Reboot"
        Me.btnReboot.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me.btnReboot.ToolTipText = "Reboot controller."
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'btnDownloadTextFile
        '
        Me.btnDownloadTextFile.AutoSize = False
        Me.btnDownloadTextFile.Image = My.Resources.Download_text_file_btn_up
        Me.btnDownloadTextFile.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnDownloadTextFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnDownloadTextFile.Name = "btnDownloadTextFile"
        Me.btnDownloadTextFile.Size = New System.Drawing.Size(115, 25)
        Me.btnDownloadTextFile.Text = "Download Text File"
        Me.btnDownloadTextFile.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me.btnDownloadTextFile.ToolTipText = "Download commands and data from text file to controller."
        '
        'btnDownloadExcel
        '
        Me.btnDownloadExcel.AutoSize = False
        Me.btnDownloadExcel.Image = My.Resources.Download_text_file_btn_up
        Me.btnDownloadExcel.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnDownloadExcel.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnDownloadExcel.Name = "btnDownloadExcel"
        Me.btnDownloadExcel.Size = New System.Drawing.Size(115, 25)
        Me.btnDownloadExcel.Text = "Download Excel"
        Me.btnDownloadExcel.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me.btnDownloadExcel.ToolTipText = "Download commands and data from Excel file to controller."
        '
        'btnTerminate
        '
        Me.btnTerminate.AutoSize = False
        Me.btnTerminate.Image = My.Resources.Clear_btn_up
        Me.btnTerminate.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnTerminate.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnTerminate.Name = "btnTerminate"
        Me.btnTerminate.Size = New System.Drawing.Size(50, 25)
        Me.btnTerminate.Text = "Stop"
        Me.btnTerminate.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me.btnTerminate.ToolTipText = "Terminate download."
        '
        'lblFeedBack
        '
        Me.lblFeedBack.AutoSize = False
        Me.lblFeedBack.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblFeedBack.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFeedBack.Name = "lblFeedBack"
        Me.lblFeedBack.Size = New System.Drawing.Size(110, 22)
        Me.lblFeedBack.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblFeedBack.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'btnCommandCheck
        '
        Me.btnCommandCheck.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnCommandCheck.AutoSize = False
        Me.btnCommandCheck.BackColor = System.Drawing.Color.Lime
        Me.btnCommandCheck.CheckOnClick = True
        Me.btnCommandCheck.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.None
        Me.btnCommandCheck.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnCommandCheck.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnCommandCheck.Margin = New System.Windows.Forms.Padding(0, 1, 5, 2)
        Me.btnCommandCheck.Name = "btnCommandCheck"
        Me.btnCommandCheck.Padding = New System.Windows.Forms.Padding(1)
        Me.btnCommandCheck.Size = New System.Drawing.Size(12, 12)
        Me.btnCommandCheck.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'ControllerManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.tsController)
        Me.Name = "ControllerManager"
        Me.Size = New System.Drawing.Size(704, 79)
        Me.Controls.SetChildIndex(Me.tsController, 0)
        Me.tsController.ResumeLayout(False)
        Me.tsController.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
