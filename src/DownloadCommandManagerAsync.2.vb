' Runs a list of commands as one download. Each command is sent in turn. When _VerifyCommand is
' set, DownloadCommands awaits CheckFor79, which polls _ReceivedData for the completion, 6e and 61
' markers. The two methods share the Got61, Got6e and Got79 flags and _TerminateDownload, which is
' read on every poll so that a stop can end the wait early.
Imports System.Text
Imports System.Threading.Tasks

Partial Public Class DownloadCommandManagerAsync

    ''' <summary>
    ''' Controls stay locked and recording stays on until an exit path. Each exit, whether the run
    ''' finished, was stopped, got a 6e reply or got no 79, turns recording off, clears feedback,
    ''' logs the time and unlocks the controls, in that order.
    ''' </summary>
    Private Async Sub DownloadCommands(commandList As List(Of String))

        LockControlsNow(True)
        ' Commands is this same list, so CommandIndex moves in step with k and ends one past the
        ' last command sent.
        Commands = commandList
        CommandIndex = 0
        ' This is cleared here so that a stop request left from an earlier run doesn't end this
        ' one at its first poll.
        _TerminateDownload = False
        SendFeedbackNow("Downloading...")

        Dim downloadstarttime As Date = DateTime.Now
        Dim downloadstartmessagebuilder As New StringBuilder()
        downloadstartmessagebuilder.AppendLine.Append("Download started at ").Append(downloadstarttime).AppendLine(".")
        DisplayMessageNow(downloadstartmessagebuilder.ToString, MessageClass.MessageTypes.Normal)
        StartRecordingDataNow(True)

        For k As Integer = 0 To commandList.Count - 1
            ' Reset before each send so that CheckFor79 can't match markers left over from the
            ' previous command's reply.
            _ReceivedData = String.Empty
            Got61 = False
            Got6e = False
            Got79 = False

            SendManualCommandNow(Commands.Item(CommandIndex))
            CommandIndex += 1
            ' Without verification, commands go out back to back with no wait, and no reply can
            ' end the run early.
            If _VerifyCommand Then
                Got79 = Await CheckFor79()
                ' The order matters: a user stop wins over a 6e reply, which wins over a missing
                ' 79, with or without a 61.
                If _TerminateDownload Then
                    'Terminated Download
                    StartRecordingDataNow(False)
                    SendFeedbackNow(String.Empty)
                    Dim downloadstoptime As Date = DateTime.Now
                    Dim downloadstopmessagebuilder As New StringBuilder()
                    downloadstopmessagebuilder.AppendLine.Append("Download terminated by user at ").Append(downloadstoptime).AppendLine(".")
                    DisplayMessageNow(downloadstopmessagebuilder.ToString, MessageClass.MessageTypes.Warning)
                    LockControlsNow(False)
                    Exit Sub
                ElseIf Got6e Then
                    StartRecordingDataNow(False)
                    SendFeedbackNow(String.Empty)
                    Dim downloadstoptime As Date = DateTime.Now
                    Dim downloadstopmessagebuilder As New StringBuilder()
                    downloadstopmessagebuilder.AppendLine.Append("Response 6e received.").Append(" Download terminated at ").Append(downloadstoptime).AppendLine(".")
                    DisplayMessageNow(downloadstopmessagebuilder.ToString, MessageClass.MessageTypes.Warning)
                    LockControlsNow(False)
                    Exit Sub
                Else
                    If Not Got79 Then
                        StartRecordingDataNow(False)
                        SendFeedbackNow(String.Empty)
                        Dim downloadstoptime As Date = DateTime.Now
                        Dim downloadstopmessagebuilder As New StringBuilder()
                        downloadstopmessagebuilder.AppendLine.Append("Response 79 not received.").Append(" Download terminated at ").Append(downloadstoptime).AppendLine(".")
                        DisplayMessageNow(downloadstopmessagebuilder.ToString, MessageClass.MessageTypes.Warning)
                        LockControlsNow(False)
                        Exit Sub
                    End If
                End If
            End If
        Next
        StartRecordingDataNow(False)
        SendFeedbackNow(String.Empty)

        Dim downloaddonetime As Date = DateTime.Now
        ' Only the Minutes, Seconds and Milliseconds parts are printed, so a run of 125.5 s shows
        ' as 2m 5s 500ms.
        Dim downloadtotaltime As TimeSpan = downloaddonetime.Subtract(downloadstarttime)
        Dim downloaddonemessagebuilder As New StringBuilder()
        With downloaddonemessagebuilder
            .Append(Chr(13)).Append("Download completed at ").Append(downloaddonetime)
            .Append(". Download time: ").Append(downloadtotaltime.Minutes).Append("m ")
            .Append(downloadtotaltime.Seconds).Append("s ").Append(downloadtotaltime.Milliseconds).AppendLine("ms.")
        End With
        DisplayMessageNow(downloaddonemessagebuilder.ToString, MessageClass.MessageTypes.Normal)
        LockControlsNow(False)

    End Sub


    ''' <summary>
    ''' Makes up to _COUNTDOWN + 1 passes and awaits a delay on each one, yielding between checks so
    ''' that _ReceivedData can change. It returns True once the completion marker appears. It
    ''' returns False on a stop request, on a 6e marker (setting Got6e) or when the passes run out.
    ''' The 6e test comes first, so a reply holding both markers counts as 6e.
    ''' </summary>
    Private Async Function CheckFor79() As Task(Of Boolean)
        For k As Integer = 0 To _COUNTDOWN
            If _TerminateDownload Then
                Return False
            Else
                Await Task.Delay(1) 'Forces await thread
            End If
            ' Got61 is rewritten on every pass, and here its only effect is one extra delay before
            ' the other checks.
            Got61 = _ReceivedData.Contains(_IAMHERE)
            If Got61 Then
                Await Task.Delay(1) 'Forces await thread
            End If
            If _ReceivedData.Contains(_ERROR_6e) Then
                Got6e = True
                Return False
            End If
            If _ReceivedData.Contains(_COMMANDCOMPLETE) Then
                Return True
            End If
        Next
        Return False
    End Function


End Class
