Imports System.IO.Ports

Public Class PortTests

    <Test>
    Public Sub PortStripListsPortsAndKeepsTheChoiceForTheNextLoad()
        Using Line As New Line(), Second As New Line()
            Dim Name As String
            Using Master As New Master()
                Name = Master.Control.Name
                ' The port list must match the system's port names exactly, including the Line's
                ' own port.
                Assert.That(Master.Combo("cbxPorts").Items.Cast(Of String)(), Iz.EqualTo(SerialPort.GetPortNames()))
                Assert.That(Master.Combo("cbxPorts").Items, Does.Contain(Line.PortName))
                Assert.That(Master.Control.BaudRate, Iz.EqualTo("57600"))
                Master.Combo("cbxPorts").SelectedItem = Second.PortName
                ' Index 3 of the baud list is 115200, replacing the 57600 default; both choices
                ' are reloaded below under the same control name.
                Master.Combo("cbxBaudRate").SelectedIndex = 3
            End Using
            Using Master As New Master(Name)
                Assert.That(Master.Control.PortName, Iz.EqualTo(Second.PortName))
                Assert.That(Master.Control.BaudRate, Iz.EqualTo("115200"))
            End Using
        End Using
    End Sub

    <Test>
    Public Sub BaudRateLockLeavesOnlyItsValue()
        Using Master As New Master(Setup:=Sub(Control)
                                              Control.BaudRateLock = True
                                              Control.BaudRateLockValue = SerialPortManager.BaudRates.BR19200
                                          End Sub)
            ' With the lock on, the baud list holds only the locked value, so BR19200 leaves the
            ' single entry 19200.
            Assert.That(Master.Combo("cbxBaudRate").Items.Cast(Of Object)().Select(AddressOf Convert.ToString), Iz.EqualTo({"19200"}))
        End Using
    End Sub

    <Test>
    Public Sub OpenAndCloseSetTheButtonTheCombosAndTheMessages()
        Using Line As New Line(), Master As New Master()
            Master.Open(Line)
            Dim Button As ToolStripButton = CType(Master.Item("btnOpenClosePort"), ToolStripButton)
            ' Opening checks the button and disables both combos so port and rate cannot change
            ' while open; closing reverses all four.
            Assert.That({Button.Checked, Button.Text, Master.Combo("cbxPorts").Enabled, Master.Combo("cbxBaudRate").Enabled},
                        Iz.EqualTo({True, "Port Open", False, False}))
            Assert.That(Master.Display.Text, Does.Contain(Line.PortName & " at 57600 opened at "))
            Master.Click("btnOpenClosePort")
            Assert.That({Button.Checked, Button.Text, Master.Combo("cbxPorts").Enabled, Master.Combo("cbxBaudRate").Enabled},
                        Iz.EqualTo({False, "Port Closed", True, True}))
            Assert.That(Master.Display.Text, Does.Contain(Line.PortName & " at 57600 closed at "))
        End Using
    End Sub

    <Test>
    Public Sub ReceivedBytesShowAsSpacedUpperCaseHexAndArePublished()
        ' printf's octal escapes 012, 253 and 377 are the bytes 0x0A, 0xAB and 0xFF; cat then
        ' discards anything further sent.
        Using Line As New Line(Line.ReadOne & "printf '\012\253\377'; cat >/dev/null"), Master As New Master()
            Dim Published As New List(Of String)
            AddHandler Master.Control.PublishData, Sub(Sender, e) Published.Add(e.ReceivedData)
            Master.Open(Line)
            ' A manual send of 01 starts the exchange, and the wait below polls until PublishData
            ' fires.
            Master.Control.SendManualCommand("01", False)
            Assert.That(PumpUntil(Function() Published.Count > 0), Iz.True)
            ' The bytes are published once as one upper-case, space-separated string with no
            ' trailing space, while the display copy ends in a space.
            Assert.That(Published, Iz.EqualTo({"0A AB FF"}))
            Assert.That(Master.Display.Text, Does.Contain("0A AB FF "))
        End Using
    End Sub

    <Test>
    Public Sub TransmittedBytesAreEchoedOnlyWhileTheToggleIsOn()
        Using Line As New Line("cat >/dev/null"), Master As New Master()
            Master.Open(Line)
            ' This byte is written before btnDisplayTransmitted is clicked, so it must not appear
            ' on the display.
            Master.Control.WriteBytes({&HA1}, False)
            Master.Click("btnDisplayTransmitted")
            Assert.That(Master.Control.DisplayTransmittedData, Iz.True)
            Master.Control.WriteBytes({&HB2}, False)
            Assert.That(Master.Display.Text, Does.Not.Contain("A1").And.Contain("B2 "))
        End Using
    End Sub

    <Test>
    Public Sub WritingToAClosedPortShowsTheErrorAndClosesTheProgram()
        ' Dialogs is given DialogResult.OK and collects the shown dialog texts in Seen.
        Using Master As New Master(), Dialogs As New Dialogs(DialogResult.OK)
            Dim Closing As New List(Of Boolean)
            AddHandler Master.Control.CloseProgram, Sub(Sender, e) Closing.Add(e.TimeToCloseProgram)
            ' The port was never opened, so this write fails; the error dialog, one CloseProgram
            ' event carrying True and the disposed form all follow from it.
            Master.Control.WriteBytes({1}, True)
            Assert.That(Dialogs.Seen.Single(), Does.StartWith("Error with " & Master.Control.PortName).And.Contain("Closing program now."))
            Assert.That(Closing, Iz.EqualTo({True}))
            Assert.That(Master.Form.IsDisposed, Iz.True)
        End Using
    End Sub

    <Test>
    Public Sub HandshakeOverrideIsShownAndApplied()
        Using Line As New Line("cat >/dev/null"), Master As New Master(Setup:=Sub(Control) Control.ShowTestControls = True)
            Assert.That(Master.Combo("cbxHandshake").Visible, Iz.True)
            Master.Open(Line)
            ' Index 1 maps to XOnXOff and index 2 to None, each applied to the open port and
            ' reported on the display.
            Master.Combo("cbxHandshake").SelectedIndex = 1
            Assert.That(Master.Control.HandshakeCurrent, Iz.EqualTo(Handshake.XOnXOff))
            Master.Combo("cbxHandshake").SelectedIndex = 2
            Assert.That(Master.Control.HandshakeCurrent, Iz.EqualTo(Handshake.None))
            Assert.That(Master.Display.Text, Does.Contain("'s Handshake is XOnXOff").And.Contain("'s Handshake is None"))
        End Using
    End Sub

    ''' <summary>
    ''' Reaches the port strip's protected hex rules.
    ''' </summary>
    Private Class HexRules
        Inherits SerialPortManager
        Public Function ToBytes(Hex As String) As Byte()
            Return Hex2Ascii(Hex)
        End Function
        Public Function ToText(Hex As String) As String
            Return Hex2Ascii2(Hex)
        End Function
        Public Function ToHex(Text As String) As String
            Return Ascii2Hex(Text)
        End Function
    End Class

    <Test>
    Public Sub HexRulesConvertGoodInputAndRefuseMalformedInput()
        Using Rules As New HexRules(), Dialogs As New Dialogs(DialogResult.OK)
            ' Lower-case digits are accepted and spaces separate the byte pairs; an empty string
            ' gives an empty array, not Nothing.
            Assert.That(Rules.ToBytes("0a FF"), Iz.EqualTo({&HA, &HFF}))
            Assert.That(Rules.ToBytes(""), Iz.Empty)
            ' A half pair or a non-hex pair gives Nothing instead of throwing.
            Assert.That(Rules.ToBytes("0A F"), Iz.Null)
            Assert.That(Rules.ToBytes("ZZ"), Iz.Null)
            ' ToText turns hex pairs into characters, so 48 69 becomes HI; an odd-length string
            ' gives Nothing.
            Assert.That(Rules.ToText("48 69"), Iz.EqualTo("HI"))
            Assert.That(Rules.ToText("486"), Iz.Null)
            ' Across all the refused calls above, exactly one dialog was shown.
            Assert.That(Dialogs.Seen, Iz.EqualTo({"Invalid Hex format: Invalid Hex format." & vbLf}))
            ' Unlike ToBytes, ToText lets a non-hex pair surface as a FormatException.
            Assert.Throws(Of FormatException)(Sub() Rules.ToText("ZZ"))
            ' Each character becomes two upper-case digits and a space, and a character outside
            ' ASCII comes back as 3F.
            Assert.That(Rules.ToHex("Hi" & ChrW(&HE9)), Iz.EqualTo("48 69 3F "))
        End Using
    End Sub

End Class
