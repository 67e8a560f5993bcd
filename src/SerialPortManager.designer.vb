Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SerialPortManager
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
    Private components As IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tsSerialPort = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.cbxPorts = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripLabel2 = New System.Windows.Forms.ToolStripLabel()
        Me.cbxBaudRate = New System.Windows.Forms.ToolStripComboBox()
        Me.btnOpenClosePort = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tslblHandshake = New System.Windows.Forms.ToolStripLabel()
        Me.cbxHandshake = New System.Windows.Forms.ToolStripComboBox()
        Me.tssepHandshake = New System.Windows.Forms.ToolStripSeparator()
        Me.btnDisplayTransmitted = New System.Windows.Forms.ToolStripButton()
        Me.tsSerialPort.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsSerialPort
        '
        Me.tsSerialPort.AutoSize = False
        Me.tsSerialPort.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.tsSerialPort.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel1, Me.cbxPorts, Me.ToolStripLabel2, Me.cbxBaudRate, Me.btnOpenClosePort, Me.ToolStripSeparator1, Me.tslblHandshake, Me.cbxHandshake, Me.tssepHandshake, Me.btnDisplayTransmitted})
        Me.tsSerialPort.Location = New System.Drawing.Point(0, -1)
        Me.tsSerialPort.Name = "tsSerialPort"
        Me.tsSerialPort.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsSerialPort.Size = New System.Drawing.Size(700, 26)
        Me.tsSerialPort.TabIndex = 0
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        Me.ToolStripLabel1.Size = New System.Drawing.Size(60, 23)
        Me.ToolStripLabel1.Text = "Serial Port"
        Me.ToolStripLabel1.ToolTipText = "Available serial ports."
        '
        'cbxPorts
        '
        Me.cbxPorts.DropDownWidth = 75
        Me.cbxPorts.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.cbxPorts.MaxDropDownItems = 100
        Me.cbxPorts.Name = "cbxPorts"
        Me.cbxPorts.Size = New System.Drawing.Size(75, 26)
        Me.cbxPorts.ToolTipText = "Available serial ports."
        '
        'ToolStripLabel2
        '
        Me.ToolStripLabel2.Name = "ToolStripLabel2"
        Me.ToolStripLabel2.Size = New System.Drawing.Size(60, 23)
        Me.ToolStripLabel2.Text = "Baud Rate"
        Me.ToolStripLabel2.ToolTipText = "Available baud rates."
        '
        'cbxBaudRate
        '
        Me.cbxBaudRate.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.cbxBaudRate.MaxDropDownItems = 16
        Me.cbxBaudRate.Name = "cbxBaudRate"
        Me.cbxBaudRate.Size = New System.Drawing.Size(75, 26)
        Me.cbxBaudRate.ToolTipText = "Available baud rates."
        '
        'btnOpenClosePort
        '
        Me.btnOpenClosePort.AutoSize = False
        Me.btnOpenClosePort.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOpenClosePort.Image = Global.Velociraptor_2015.My.Resources.Resources.Port_Closed_copy
        Me.btnOpenClosePort.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnOpenClosePort.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnOpenClosePort.Name = "btnOpenClosePort"
        Me.btnOpenClosePort.Size = New System.Drawing.Size(76, 23)
        Me.btnOpenClosePort.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 26)
        '
        'tslblHandshake
        '
        Me.tslblHandshake.AutoSize = False
        Me.tslblHandshake.Name = "tslblHandshake"
        Me.tslblHandshake.Size = New System.Drawing.Size(66, 23)
        Me.tslblHandshake.Text = "Handshake"
        Me.tslblHandshake.ToolTipText = "Handshake overide"
        Me.tslblHandshake.Visible = False
        '
        'cbxHandshake
        '
        Me.cbxHandshake.AutoSize = False
        Me.cbxHandshake.DropDownWidth = 75
        Me.cbxHandshake.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.cbxHandshake.MaxDropDownItems = 3
        Me.cbxHandshake.Name = "cbxHandshake"
        Me.cbxHandshake.Size = New System.Drawing.Size(75, 23)
        Me.cbxHandshake.ToolTipText = "Handshake overide"
        Me.cbxHandshake.Visible = False
        '
        'tssepHandshake
        '
        Me.tssepHandshake.AutoSize = False
        Me.tssepHandshake.Name = "tssepHandshake"
        Me.tssepHandshake.Size = New System.Drawing.Size(6, 26)
        Me.tssepHandshake.Visible = False
        '
        'btnDisplayTransmitted
        '
        Me.btnDisplayTransmitted.BackgroundImage = Global.Velociraptor_2015.My.Resources.Resources.Transmit_Icon_On
        Me.btnDisplayTransmitted.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnDisplayTransmitted.CheckOnClick = True
        Me.btnDisplayTransmitted.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDisplayTransmitted.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.btnDisplayTransmitted.Name = "btnDisplayTransmitted"
        Me.btnDisplayTransmitted.Size = New System.Drawing.Size(23, 23)
        '
        'SerialPortManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.tsSerialPort)
        Me.Name = "SerialPortManager"
        Me.Size = New System.Drawing.Size(700, 25)
        Me.tsSerialPort.ResumeLayout(False)
        Me.tsSerialPort.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tsSerialPort As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripLabel1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cbxPorts As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStripLabel2 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cbxBaudRate As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents btnOpenClosePort As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnDisplayTransmitted As System.Windows.Forms.ToolStripButton
    Friend WithEvents tslblHandshake As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cbxHandshake As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents tssepHandshake As System.Windows.Forms.ToolStripSeparator

End Class
