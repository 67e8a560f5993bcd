' A designer-built control derived from ControllerManager that shows messages in a rich text box
' and sends the box's clipboard, select and clear commands to menu items. The constructor sets the
' box's wrap margin 30 pixels inside its width, and the resize handler keeps that margin in step.
' On load, after base loading, SetupRTB assigns MC a new MessageClass built around the box.
Imports Microsoft.Office.Interop

<System.ComponentModel.DisplayName("Serial Port Master")> _
<System.ComponentModel.Description("The complete manager for sending common commands for SmartSwitch controller by the serial port.")> _
<Drawing.ToolboxBitmap(GetType(SerialPortMaster), "SerialPort.bmp")> _
<System.ComponentModel.ToolboxItem(True)> _
Partial Public Class SerialPortMaster : Inherits ControllerManager

    <System.ComponentModel.Browsable(True), System.ComponentModel.Description("Make a new ControllerManager.")> _
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        rtbMsgDisplay.RightMargin = rtbMsgDisplay.Width - 30

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Base loading runs before SetupRTB, so MC is replaced with a new MessageClass on every
        ' load.
        MyBase.OnLoad(e)
        SetupRTB()
    End Sub

    Protected Overrides Sub SetupRTB()
        MC = New MessageClass(rtbMsgDisplay)
    End Sub

    ''' <summary>
    ''' The button and the Clear menu item both empty the box in the same way.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        rtbMsgDisplay.Clear()
    End Sub

    Private Sub rtbMsgDisplay_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles rtbMsgDisplay.MouseWheel
        ' AutoScrollPosition reads negative and is set positive, so the sign is turned first; a
        ' delta of 120 (wheel up) scrolls 120 pixels up.
        Dim scrollPos As New Point(-AutoScrollPosition.X, -AutoScrollPosition.Y - e.Delta)
        AutoScrollPosition = scrollPos
    End Sub

    Private Sub Cut_Click(sender As Object, e As EventArgs) Handles Cut.Click
        rtbMsgDisplay.Cut()
    End Sub

    Private Sub Copy_Click(sender As Object, e As EventArgs) Handles Copy.Click
        rtbMsgDisplay.Copy()
    End Sub

    Private Sub Paste_Click(sender As Object, e As EventArgs) Handles Paste.Click
        rtbMsgDisplay.Paste()
    End Sub

    Private Sub Clear_Click(sender As Object, e As EventArgs) Handles Clear.Click
        rtbMsgDisplay.Clear()
    End Sub

    Private Sub SelectAll_Click(sender As Object, e As EventArgs) Handles SelectAll.Click
        rtbMsgDisplay.SelectAll()
    End Sub

    Private Sub rtbMsgDisplay_Resize(sender As Object, e As EventArgs) Handles rtbMsgDisplay.Resize
        ' A zero width is skipped because it would give a right margin of -30.
        If rtbMsgDisplay.Width > 0 Then
            rtbMsgDisplay.RightMargin = rtbMsgDisplay.Width - 30
        End If
    End Sub

End Class
