Imports System.IO

Public Class DownloadTests

    ''' <summary>
    ''' Start of the display message for a finished download. Tests look for it, or for its absence
    ''' after a halt.
    ''' </summary>
    Private Const Completed As String = "Download completed at "

    Private Shared Function Lines(Line As Line) As String()
        Return Line.Received.Split({vbLf(0)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Test>
    Public Sub VerifiedTextDownloadCallsFirstThenSendsTheCleanedCommandsInOrder()
        ' Header line, a comment line, a command with a trailing comment, an empty line, a
        ' tab-separated pair and a blank line. Only the two command lines should be sent.
        Dim FileName As String = NewFile("RAW DATA", "; notes", "01 02 ; first", "", "0A" & vbTab & "0B", "   ")
        Using Line As New Line(), Master As New Master(), Dialogs As New Dialogs(FileName)
            Master.Open(Line)
            Master.Click("btnDownloadTextFile")
            Assert.That(Master.Shows(Completed), Master.Display.Text)
            Assert.That(Master.Item("btnTerminate").Enabled, Iz.False)
            ' The call after completion is logged last, so once four lines are in, every earlier
            ' write has reached the log. The first "01" is the call the verified download makes
            ' before its commands.
            Master.Click("btnCall")
            Assert.That(PumpUntil(Function() Lines(Line).Length = 4), Line.Received)
            Assert.That(Lines(Line), Iz.EqualTo({"01", "01 02", "0A 0B", "01"}))
            Assert.That(Dialogs.Seen, Iz.EqualTo({"Please select a text file: "}))
        End Using
    End Sub

    <Test>
    Public Sub TextFileHeaderChoosesCharactersOrIsRefused()
        Dim Characters As String = NewFile("RAW DATA", "CHARACTER", "HI THERE")
        Dim NotRawData As String = NewFile("COMMANDS", "01")
        Dim OneLine As String = NewFile("RAW DATA")
        Using Line As New Line(), Master As New Master(),
              Dialogs As New Dialogs(Characters, NotRawData, DialogResult.OK, OneLine, DialogResult.OK)
            Master.Open(Line)
            ' Command check is turned off first, so these downloads send no call before their
            ' data.
            Master.Click("btnCommandCheck")
            Master.Click("btnDownloadTextFile")
            Assert.That(PumpUntil(Function() Line.Received.Contains("48 49 54 48 45 52 45")), Line.Received)
            Master.Click("btnDownloadTextFile")
            Master.Click("btnDownloadTextFile")
            ' Dialogs are answered in order: the character file, then the non-RAW DATA file and OK
            ' on its warning, then the header-only file and OK on its error. File-dialog entries
            ' are filtered out here.
            Assert.That(Dialogs.Seen.Where(Function(Seen) Not Seen.StartsWith("Please select")), Iz.EqualTo({
                "Text file is not in RAW DATA format: The text file selected does not equal ""RAW DATA"" in the first line." & vbLf & vbLf & "Please choose a different file." & vbLf,
                "Error Downloading from file: File name " & OneLine & " does not have data."}))
        End Using
    End Sub

    <Test>
    Public Sub CommandCheckOnAndSilenceBringThePrompt()
        ' The call is answered only after the prompt; that late answer opens no file dialog.
        Using Line As New Line(Line.ReadOne & "sleep 0.5; printf a; cat >/dev/null"), Master As New Master(), Dialogs As New Dialogs(DialogResult.Cancel)
            Master.Open(Line)
            Master.Click("btnDownloadTextFile")
            Assert.That(PumpUntil(Function() Dialogs.Seen.Count = 1), Iz.True)
            ' The pause outlasts the late 61. A file dialog opened by that answer would show up as
            ' a second entry in Seen.
            Pump(1000)
            Assert.That(Dialogs.Seen, Iz.EqualTo({"No Response.: No response from controller. Continue download?"}))
        End Using
    End Sub

    <Test>
    Public Sub CommandCheckButtonSkipsTheCallAndTheVerification()
        Dim FileName As String = NewFile("RAW DATA", "41", "42", "43")
        ' cat writes the raw bytes to $LOG, so Received is exactly what was written, with no call
        ' byte in front.
        Using Line As New Line("cat >$LOG"), Master As New Master(), Dialogs As New Dialogs(FileName)
            Dim Depths As New Dictionary(Of String, Integer)
            ' Each change to the display records the stack depth. The key is the display's last
            ' three characters, which after a command is shown are its hex followed by a space.
            AddHandler Master.Display.TextChanged, Sub() Depths(Master.Display.Text.Substring(Master.Display.TextLength - 3)) = New Diagnostics.StackTrace().FrameCount
            Master.Open(Line)
            Master.Click("btnCommandCheck")
            Master.Click("btnDownloadTextFile")
            Assert.That(Master.Shows(Completed), Master.Display.Text)
            Assert.That(PumpUntil(Function() Line.Received = "ABC"), Line.Received)
            ' The stack does not grow with the list: the third command goes out as deep as the second.
            Assert.That(Depths("43 "), Iz.EqualTo(Depths("42 ")))
            Assert.That(Dialogs.Seen, Iz.EqualTo({"Please select a text file: "}))
        End Using
    End Sub

    <Test>
    Public Sub VerifiedDownloadStopsOn6EOrSilence()
        Dim FileName As String = NewFile("RAW DATA", "41", "42", "43")
        ' Answers the call, then the first command with 61 and 79. What each peer does with the
        ' second command decides the case.
        Dim AnswersCallAndFirst As String = Line.ReadOne & "printf a; " & Line.ReadOne & "printf a; sleep 0.05; printf y; "
        ' The last two commands are answered 120 ms late: the third one's answer comes after the
        ' first one's wait would have run out.
        Dim Slowly As String = Line.ReadOne & "sleep 0.12; printf a; sleep 0.01; printf y; "
        ' Each halt is followed by a late 61, which does not take the download on.
        Using Answers6E As New Line(AnswersCallAndFirst & Line.ReadOne & "printf n; sleep 0.3; printf a; cat >$LOG"),
              AnswersNothing As New Line(AnswersCallAndFirst & Line.ReadOne & "sleep 0.4; printf a; cat >$LOG"),
              AnswersSlowly As New Line(Line.ReadOne & "printf a; " & Line.ReadOne & "printf a; sleep 0.01; printf y; " & Slowly & Slowly & "cat >/dev/null"),
              Master As New Master(), Dialogs As New Dialogs(FileName, FileName, FileName)
            Master.Open(Answers6E)
            Master.Click("btnDownloadTextFile")
            Assert.That(Master.Shows("Response 6E received. Download terminated at "), Master.Display.Text)
            Pump(800)
            ' After the 6E halt, cat logs every later write. An empty log shows that the third
            ' command was never sent, even though a late 61 arrived.
            Assert.That(Answers6E.Received, Iz.Empty)
            Assert.That(Master.Item("btnTerminate").Enabled, Iz.False)
            Master.Click("btnCall")
            ' The call afterwards arrives as the single byte 01, so the port still works and
            ' nothing else went out before it.
            Assert.That(PumpUntil(Function() Answers6E.Received = ChrW(1)), Iz.True)
            Master.Click("btnOpenClosePort")
            Master.Open(AnswersNothing)
            Master.Click("btnDownloadTextFile")
            ' Silence past the wait on the second command ends the download with its own message.
            Assert.That(Master.Shows("No response from controller. Download terminated at "), Master.Display.Text)
            Assert.That(Master.Item("btnTerminate").Enabled, Iz.False)
            Assert.That(Master.Display.Text, Does.Not.Contain(Completed))
            Pump(800)
            Master.Click("btnCall")
            Assert.That(PumpUntil(Function() AnswersNothing.Received = ChrW(1)), AnswersNothing.Received)
            Master.Click("btnOpenClosePort")
            Master.Open(AnswersSlowly)
            Master.Click("btnDownloadTextFile")
            Assert.That(Master.Shows(Completed), Master.Display.Text)
        End Using
    End Sub

    <Test>
    Public Sub StopEndsTheDownloadBeforeTheNextCommand()
        Dim FileName As String = NewFile("RAW DATA", "A1", "A2", "A3", "A4")
        Using Line As New Line(), Master As New Master(), Dialogs As New Dialogs(FileName)
            Master.Open(Line)
            Master.Click("btnDownloadTextFile")
            ' Terminate is enabled only once the download is running, so waiting for it means the
            ' commands have started.
            Assert.That(PumpUntil(Function() Master.Item("btnTerminate").Enabled), Master.Display.Text)
            ' The call pressed mid-download leaves no second 01 in the log, so it sends nothing
            ' while the download runs.
            Master.Click("btnCall")
            Master.Click("btnTerminate")
            Assert.That(Master.Shows("Download terminated by user at "), Master.Display.Text)
            Pump(300)
            ' Only the call and the first two commands went out. The pause before this check gives
            ' any further command time to be logged.
            Assert.That(Lines(Line), Iz.EqualTo({"01", "A1", "A2"}))
            Assert.That(Master.Item("btnTerminate").Enabled, Iz.False)
            Assert.That(Master.Display.Text, Does.Not.Contain(Completed))
        End Using
    End Sub

    <Test>
    Public Sub ExcelDownloadJoinsEachRowsCellsUpToACommentOrHeader()
        Using Line As New Line(), Master As New Master(), Dialogs As New Dialogs(Path.Combine(Here, "Commands.xlsx"))
            Master.Open(Line)
            Master.Click("btnDownloadExcel")
            Assert.That(Master.Shows(Completed), Master.Display.Text)
            ' The leading 01 is the verified download's call. The three lines after it are the
            ' file's command rows as sent.
            Assert.That(Lines(Line), Iz.EqualTo({"01", "01 02", "0A", "12 34"}))
        End Using
    End Sub

    <Test>
    Public Sub ExcelHeaderChoosesCharactersOrIsRefused()
        Using Line As New Line(), Master As New Master(),
              Dialogs As New Dialogs(Path.Combine(Here, "NoRawData.xlsx"), DialogResult.OK, Path.Combine(Here, "Characters.xlsx"))
            Master.Open(Line)
            ' Command check off, so the Characters file sends its one line with no call before it.
            Master.Click("btnCommandCheck")
            Master.Click("btnDownloadExcel")
            Master.Click("btnDownloadExcel")
            Assert.That(PumpUntil(Function() Line.Received.Contains("48 45 4C 4C 4F")), Line.Received)
            Assert.That(Lines(Line), Iz.EqualTo({"48 45 4C 4C 4F"}))
            ' Seen(0) is the first file dialog, so the second entry is the refusal of the file
            ' without RAW DATA in its first cell.
            Assert.That(Dialogs.Seen(1), Iz.EqualTo("Error Downloading from file: RAW DATA is missing from the first cell." & vbLf))
        End Using
    End Sub

End Class
