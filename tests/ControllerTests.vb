Public Class ControllerTests

    <Test>
    Public Sub CallShowsWhetherTheControllerRespondsAndUnlocks()
        Using Line As New Line(), Silent As New Line("cat >/dev/null"), Master As New Master()
            Dim Locks As New List(Of Boolean)
            AddHandler Master.Control.PublishLockControls, Sub(Sender, e) Locks.Add(e.Lock)
            Dim Tip As Func(Of String) = Function() Master.Item("lblCallResult").ToolTipText
            Master.Open(Line)
            Master.Click("btnCall")
            Assert.That(PumpUntil(Function() Tip() = "Controller is responding."), Tip())
            ' After an answered call, exactly one value, False, has been published.
            Assert.That(Locks, Iz.EqualTo({False}))
            Assert.That(Master.Display.Lines, Has.Some.StartsWith("01 "), Master.Display.Text)
            Master.Click("btnOpenClosePort")
            Master.Open(Silent)
            Master.Click("btnCall")
            Assert.That(PumpUntil(Function() Tip() = "Controller is not responding."), Tip())
            ' A call that goes unanswered also publishes a single False, so the controls end
            ' unlocked either way.
            Assert.That(Locks, Iz.EqualTo({False, False}))
            Master.Click("btnOpenClosePort")
            Master.Click("btnCall")
            ' With the port closed the tool tip changes at once, so it is read without pumping.
            Assert.That(Tip(), Iz.EqualTo("Controller is unknown."))
        End Using
    End Sub

    <Test>
    Public Sub QueryShowsTheIdentificationTextOrThatNoControllerAnswers()
        ' "a" and "y" are 61 and 79; the second reply comes in two pieces.
        Dim Spelled As String = Line.ReadOne & "printf 'aReady 1ay'; " & Line.ReadOne & "printf aOK; sleep 0.1; printf ' ay'; cat >/dev/null"
        Using Line As New Line(), Silent As New Line("cat >/dev/null"), Texts As New Line(Spelled), Master As New Master()
            Dim Locks As New List(Of Boolean)
            AddHandler Master.Control.PublishLockControls, Sub(Sender, e) Locks.Add(e.Lock)
            Master.Open(Line)
            Master.Click("btnQuery")
            Assert.That(PumpUntil(Function() Master.Item("lblQMessage").Text = "STAND-IN 1.0"), Master.Display.Text)
            Assert.That(Locks, Iz.EqualTo({False}))
            Master.Click("btnOpenClosePort")
            Master.Open(Silent)
            Master.Click("btnQuery")
            Assert.That(PumpUntil(Function() Master.Item("lblCallResult").ToolTipText = "Controller is not responding."))
            ' A silent peer leaves the identification label empty and reports through the call
            ' result's tool tip instead.
            Assert.That(Master.Item("lblQMessage").Text, Iz.Empty)
            Assert.That(Locks, Iz.EqualTo({False, False}))
            Master.Click("btnOpenClosePort")
            Master.Open(Texts)
            Master.Click("btnQuery")
            ' The expected text shows the reply upper-cased, with its leading 61 and final 79
            ' removed and an inner 61 kept as a letter.
            Assert.That(PumpUntil(Function() Master.Item("lblQMessage").Text = "READY 1A"), Master.Item("lblQMessage").Text)
            Master.Click("btnQuery")
            ' The two pieces, 100 ms apart, are joined into one text before display.
            Assert.That(PumpUntil(Function() Master.Item("lblQMessage").Text = "OK A"), Master.Item("lblQMessage").Text)
        End Using
    End Sub

    <Test>
    Public Sub RebootSends24()
        Using Line As New Line(), Master As New Master()
            Master.Open(Line)
            Master.Click("btnReboot")
            Assert.That(PumpUntil(Function() Line.Received <> ""))
            ' The extra wait lets any further write reach the log, so the check below proves that
            ' 24 was the only thing sent.
            Pump(200)
            Assert.That(Line.Received.Trim(), Iz.EqualTo("24"))
        End Using
    End Sub

    <Test>
    Public Sub HostCallRaisesContinueDownloadFromTheAnswerOrThePrompt()
        Using Line As New Line(), Silent As New Line("cat >/dev/null"), Wrong As New Line(Line.ReadOne & "printf n; cat >/dev/null"),
              Master As New Master(), Dialogs As New Dialogs(DialogResult.OK, DialogResult.Cancel, DialogResult.OK)
            Dim Continues As New List(Of String)
            AddHandler Master.Control.ContinueDownload, Sub(Sender, e) Continues.Add(e.Download & "," & e.VerifyCommands)
            Master.Open(Line)
            Master.Control.CallController()
            Assert.That(PumpUntil(Function() Continues.Count = 1), Iz.True)
            Master.Click("btnOpenClosePort")
            Master.Open(Silent)
            Master.Control.CallController()
            Assert.That(PumpUntil(Function() Continues.Count = 2), Iz.True)
            Master.Control.CallController()
            Assert.That(PumpUntil(Function() Continues.Count = 3), Iz.True)
            ' An answer other than 61 is taken as no answer.
            Master.Click("btnOpenClosePort")
            Master.Open(Wrong)
            Master.Control.CallController()
            Assert.That(PumpUntil(Function() Continues.Count = 4), Iz.True)
            ' An answered call gives Download and VerifyCommands both True without a prompt. OK at
            ' the prompt gives a download without verification. Cancel gives no download, with
            ' VerifyCommands left True.
            Assert.That(Continues, Iz.EqualTo({"True,True", "True,False", "False,True", "True,False"}))
            Assert.That(Dialogs.Seen, Has.Count.EqualTo(3).And.All.EqualTo("No Response.: No response from controller. Continue download?"))
        End Using
    End Sub

End Class
