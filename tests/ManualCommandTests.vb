''' <summary>
''' Types commands into cbxManualCommand and clicks btnSend on a Master-hosted control wired to a
''' Line peer. One test checks what arrives on the line and that the command history reloads in a
''' new Master given the same control name. The other checks that closed-port and non-hex sends are
''' reported and never transmitted.
''' </summary>
Public Class ManualCommandTests

    Private Shared ReadOnly Sent As String() = Enumerable.Range(1, 9).Select(Function(Number) "A" & Number).ToArray()

    <Test>
    Public Sub SendWritesTheCommandAndKeepsNineInTheHistoryForTheNextLoad()
        Using Line As New Line()
            Dim Name As String
            Using Master As New Master()
                Name = Master.Control.Name
                Master.Open(Line)
                For Each Command As String In Sent
                    Master.Combo("cbxManualCommand").Text = Command
                    Master.Click("btnSend")
                Next
                Assert.That(PumpUntil(Function() Line.Received.Contains("A9")), Line.Received)
                ' Commands arrive in send order, separated by spaces or line feeds.
                Assert.That(Line.Received.Split({" "c, vbLf(0)}, StringSplitOptions.RemoveEmptyEntries), Iz.EqualTo(Sent))
                Assert.That(Master.Combo("cbxManualCommand").Items, Iz.EqualTo(Sent))
            End Using
            ' Reusing the first control's name is what lets this second Master load the saved
            ' history.
            Using Master As New Master(Name)
                Assert.That(Master.Combo("cbxManualCommand").Items, Iz.EqualTo(Sent))
            End Using
        End Using
    End Sub

    <Test>
    Public Sub CommandsThatAreNotHexOrFindThePortClosedAreNotSent()
        Using Line As New Line(), Master As New Master()
            Dim Bad As New List(Of Boolean)
            AddHandler Master.Control.GotBadCommand, Sub(Sender, e) Bad.Add(e.BadCommand)
            Master.Combo("cbxManualCommand").Text = "0B"
            Master.Click("btnSend")
            Assert.That(Master.Display.Text, Does.Contain(Master.Control.PortName & " is not open."))
            Master.Open(Line)
            Master.Combo("cbxManualCommand").Text = "XYZ"
            Master.Click("btnSend")
            Assert.That(Master.Display.Text, Does.Contain("Command: ""XYZ"" is not in proper Hex format. Command not transmitted."))
            ' Only the non-hex send raises GotBadCommand; the closed-port send does not.
            Assert.That(Bad, Iz.EqualTo({True}))
            ' Waiting here gives any stray bytes time to reach the line before the empty check.
            Pump(300)
            Assert.That(Line.Received, Iz.Empty)
        End Using
    End Sub

End Class
