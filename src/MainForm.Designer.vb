<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.SerialPortMaster1 = New Velociraptor_2015.SerialPortMaster()
        Me.SuspendLayout()
        '
        'SerialPortMaster1
        '
        Me.SerialPortMaster1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SerialPortMaster1.Location = New System.Drawing.Point(0, 0)
        Me.SerialPortMaster1.Name = "SerialPortMaster1"
        Me.SerialPortMaster1.Size = New System.Drawing.Size(705, 355)
        Me.SerialPortMaster1.TabIndex = 0
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(705, 355)
        Me.Controls.Add(Me.SerialPortMaster1)
        Me.Name = "MainForm"
        Me.Text = "Serial Port Master"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SerialPortMaster1 As Velociraptor_2015.SerialPortMaster

End Class
