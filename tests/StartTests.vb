''' <summary>
''' Checks that the main form hosts exactly one SerialPortMaster and that, once the port is open,
''' btnCall reaches a responding controller, seen in lblCallResult's tooltip and 61 on the display.
''' </summary>
Public Class StartTests

    <Test>
    Public Sub MainFormOpensThePortAndCallsTheController()
        Using Line As New Line(), Master As New Master()
            Assert.That(Master.Form.Controls.OfType(Of SerialPortMaster)().Count(), Iz.EqualTo(1))
            Master.Open(Line)
            Master.Click("btnCall")
            Assert.That(PumpUntil(Function() Master.Item("lblCallResult").ToolTipText = "Controller is responding."), Master.Display.Text)
            Assert.That(Master.Display.Text, Does.Contain("61 "))
        End Using
    End Sub

End Class
