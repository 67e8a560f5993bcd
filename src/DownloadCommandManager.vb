''' <summary>
''' Steps through the command list one command at a time. Each step is started by an event, a reply
''' code or a tick of the reply wait timer, never by a loop.
''' </summary>
Public Class DownloadCommandManager

#Region " Constants "

    Private Const _COUNTDOWN As Integer = 25
    Private Const _61WAITTIME As Integer = 1
    Private Const _79WAITTIME As Integer = 1

    ' Reply codes.
    Private Const _IAMHERE As String = "61"
    Private Const _COMMANDCOMPLETE As String = "79"
    Private Const _ERROR_6E As String = "6E"

#End Region

#Region " Variables "

    ' Download commands.
    Private Commands As List(Of String)
    ''' <summary>
    ''' It is -1 before the first command and equals Commands.Count once all commands are sent.
    ''' </summary>
    Private CommandIndex As Integer
    ''' <summary>
    ''' True once a 61 has arrived for the command last sent. It is cleared before each send.
    ''' </summary>
    Private Got61Flag As Boolean
    ''' <summary>
    ''' True while the first command's handler sends the rest of the list with checking off.
    ''' </summary>
    Private Stepping As Boolean

    ' Waiting periods for reply to 61 code.
    Private WithEvents ReplyWaitTimer As New Timer
    Private StartTime As DateTime
    Private EndTime As DateTime
    Private DLTime As TimeSpan

#End Region

#Region " Events "

    ' Sends feedback information.
    Public Event SendFeedback(ByVal sender As Object, ByVal e As FeedbackEventArgs)
    ' Requests that a command be sent to the Vlocity controller.
    Public Event SendManualCommand(ByVal sender As Object, ByVal e As CommandEventArgs)
    ' Displays a message to the user.
    Public Event DisplayMessage(ByVal sender As Object, ByVal e As DisplayMessageEventArgs)
    ' Locks or unlocks user interface controls.
    Public Event LockControls(ByVal sender As Object, ByVal e As LockControlsEventArgs)

    ' Sends the next command.
    Private Event GoToNextCommand(ByVal sender As Object, ByVal e As GoToNextCommandEventArgs)

    Private Class GoToNextCommandEventArgs
        Inherits EventArgs
        Public Property Command() As String
    End Class

    ' Got a 61 response.
    Private Event Got61(ByVal sender As Object, ByVal e As Got61EventArgs)

    Private Class Got61EventArgs
        Inherits EventArgs
    End Class

    ' Got a 79 response.
    Private Event Got79(ByVal sender As Object, ByVal e As Got79EventArgs)

    Private Class Got79EventArgs
        Inherits EventArgs
    End Class

    Private Event Got6E(ByVal sender As Object, ByVal e As Got6EEventArgs)

    Private Class Got6EEventArgs
        Inherits EventArgs
    End Class

#End Region

#Region " Public properties "

    ''' <summary>
    ''' Read at every step, so a change takes effect from the next reply or command.
    ''' </summary>
    Private _VerifyCommands As Boolean = True
    Public WriteOnly Property VerifyCommands() As Boolean
        Set(ByVal value As Boolean)
            _VerifyCommands = value
        End Set
    End Property

    ''' <summary>
    ''' Checked only when advancing, so the command already sent still runs its course before the
    ''' download stops.
    ''' </summary>
    Private _TerminateDownload As Boolean = False
    Public WriteOnly Property TerminateDownload() As Boolean
        Set(ByVal value As Boolean)
            _TerminateDownload = value
        End Set
    End Property


#End Region

#Region " Public methods "

    ' Download the specified command lines.
    Public Sub DownloadCommandNow(ByVal CommandLines As List(Of String))
        ' Keeps the caller's list itself rather than a copy.
        Commands = CommandLines
        ' -1 so the first increment selects index 0.
        CommandIndex = -1
        ' Clears any stop request left over from an earlier download.
        _TerminateDownload = False
        ' Milliseconds to wait for a 61 after sending, and after a 61 before moving on.
        ReplyWaitTimer.Interval = 200

        ' Send feedback information.
        SendFeedbackNow("Downloading...")

        ' Record the start time.
        StartTime = DateTime.Now

        ' Display a message.
        Dim SB As New Text.StringBuilder
        SB.AppendLine().Append("Download started at ").Append(StartTime).AppendLine(".")
        DisplayMessageNow(SB.ToString, MessageClass.MessageTypes.Normal)

        ' Start the first command.
        AdvanceToNextCommand()

    End Sub

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Got61Flag is cleared before sending, so a 61 raised during the send still counts. With
    ''' checking off, the first command's handler sends the rest of the list in a loop, so the
    ''' stack does not grow with the list.
    ''' </summary>
    Private Sub Handle_GoToNextCommand(ByVal sender As Object, ByVal e As GoToNextCommandEventArgs) Handles Me.GoToNextCommand

        ' Get ready to wait for the 61 response.
        If _VerifyCommands Then
            Got61Flag = False
            ' Start alone does not restart a running timer, so each command gets the whole wait.
            ReplyWaitTimer.Stop()
            ReplyWaitTimer.Start()
        End If

        ' Send the command. The Velociraptor form will handle it from here.
        LockControlsNow(True)
        SendManualCommandNow(e.Command)

        ' DIY if not doing command verification.
        If Not _VerifyCommands AndAlso Not Stepping Then
            Stepping = True
            Do
                AdvanceToNextCommand()
            Loop While CommandIndex < Commands.Count AndAlso Not _TerminateDownload
            Stepping = False
        End If

    End Sub

    ''' <summary>
    ''' Restarts the timer, so the next tick moves on to the following command. The timer stops
    ''' wherever a download ends, so a late 61 after that is ignored.
    ''' </summary>
    Private Sub Handle_Got61(ByVal sender As Object, ByVal e As Got61EventArgs) Handles Me.Got61
        If _VerifyCommands AndAlso ReplyWaitTimer.Enabled Then
            Got61Flag = True
            ReplyWaitTimer.Stop()
            ReplyWaitTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' A 79 moves on at once, without waiting for a timer tick. Like a 61, it is ignored once the
    ''' download has ended.
    ''' </summary>
    Private Sub Handle_Got79(ByVal sender As Object, ByVal e As Got79EventArgs) Handles Me.Got79

        ' Send the next command.
        If _VerifyCommands AndAlso ReplyWaitTimer.Enabled Then
            AdvanceToNextCommand()
        End If

    End Sub

    ''' <summary>
    ''' Stopping the timer keeps any tick from advancing or reporting a missing reply. The index
    ''' stays on the failed command.
    ''' </summary>
    Private Sub Handle_Got6E(ByVal sender As Object, ByVal e As Got6EEventArgs) Handles Me.Got6E
        If _VerifyCommands Then
            ' Transmission error. Terminate download and report it to the user.
            ReplyWaitTimer.Stop()
            EndTime = DateTime.Now

            Dim SB As New Text.StringBuilder
            SB.AppendLine()
            SB.Append("Response 6E received.").Append(" Download terminated at ").Append(EndTime).AppendLine(".")
            DisplayMessageNow(SB.ToString, MessageClass.MessageTypes.Warning)
            LockControlsNow(False)
        End If
    End Sub

    ' Advances to the next command in the sequence.
    Private Sub AdvanceToNextCommand()

        ' Has the user wants to terminate the download?
        If _TerminateDownload Then
            ' Yes. Stop the download.
            ReplyWaitTimer.Stop()
            EndTime = DateTime.Now

            ' Tell the user.
            Dim SB As New Text.StringBuilder
            SB.AppendLine()
            SB.Append("Download terminated by user at ").Append(EndTime).AppendLine(".")
            DisplayMessageNow(SB.ToString, MessageClass.MessageTypes.Warning)

            ' Send blank feedback information.
            SendFeedbackNow(String.Empty)
            LockControlsNow(False)

        Else

            ' No. Advance to the next command in the list.
            CommandIndex += 1

            ' Equal to Count means the last command has already gone out.
            If CommandIndex = Commands.Count Then
                ' Last command sent. Stop the timer.
                ReplyWaitTimer.Stop()
                EndTime = DateTime.Now

                ' Issue the completion message.
                DLTime = EndTime.Subtract(StartTime)

                Dim SB As New Text.StringBuilder
                With SB
                    .Append(ControlChars.CrLf).Append("Download completed at ").Append(EndTime)
                    ' Only the minute, second and millisecond parts are shown: 1 h 2 m 3.5 s
                    ' prints as 2m 3s 500ms.
                    .Append(". Download time: ").Append(DLTime.Minutes).Append("m ")
                    .Append(DLTime.Seconds).Append("s ").Append(DLTime.Milliseconds).AppendLine("ms.")
                End With

                DisplayMessageNow(SB.ToString, MessageClass.MessageTypes.Normal)
                LockControlsNow(False)

            ElseIf CommandIndex > Commands.Count Then
                ' This we ignore. Maybe there was an unaddressed error.
                Exit Sub

            Else
                ' Send the next command.
                GoToNextCommandNow(Commands(CommandIndex))
            End If

        End If

    End Sub

    ' Handles an elapsed reply wait period.
    Private Sub Handle_ReplyWaitTimerTick() Handles ReplyWaitTimer.Tick

        ' Stopped first so that one wait produces only one tick.
        ReplyWaitTimer.Stop()
        ' No 61 by now means the wait ran out for the command just sent.
        If Got61Flag Then
            ' Time to send next command or give up if complete.
            AdvanceToNextCommand()

        Else
            ' No reply after 61 code. Halt the download and complain.
            EndTime = DateTime.Now

            ' Tell the user.
            Dim SB As New Text.StringBuilder
            SB.AppendLine().Append("No response from controller.").Append(" Download terminated at ").Append(EndTime).AppendLine(".")
            DisplayMessageNow(SB.ToString, MessageClass.MessageTypes.Warning)
            LockControlsNow(False)

        End If

    End Sub

#End Region

#Region " Public scanning   "

    ' Receives incoming controller data. Used to detect the various reply codes.
    Public Sub ScanReceivedData(ByVal ReceivedData As String)
        ' Codes are matched anywhere in the text. A 6E wins, and any 61 or 79 in the same data is
        ' ignored.
        If ReceivedData.Contains(_ERROR_6E) Then
            Got6ENow()
        Else
            ' 79 is handled before 61, so a 61 in the same data counts for the command that the 79
            ' just sent.
            If ReceivedData.Contains(_COMMANDCOMPLETE) Then
                Got79Now()
            End If
            If ReceivedData.Contains(_IAMHERE) Then
                Got61Now()
            End If
        End If
    End Sub

#End Region

#Region " Event raisers "

    ' Sends feedback data.
    Private Sub SendFeedbackNow(ByVal FeedBack As String)
        Dim Arguments As New FeedbackEventArgs With {.Feedback = FeedBack}
        RaiseEvent SendFeedback(Me, Arguments)
    End Sub

    ' Sends a command to the Velociraptor form. This form will then package it up and send
    ' it to the board.
    Private Sub SendManualCommandNow(ByVal Command As String)
        Dim Arguments As New CommandEventArgs With {.Command = Command}
        RaiseEvent SendManualCommand(Me, Arguments)
    End Sub

    ' Displays a message to the user.
    Private Sub DisplayMessageNow(ByVal Text As String, ByVal Type As MessageClass.MessageTypes)
        Dim Arguments As New DisplayMessageEventArgs With {.Text = Text, .Type = Type}
        RaiseEvent DisplayMessage(Me, Arguments)
    End Sub

    ' Locks or unlocks whatever user interface controls are assigned to respond to this event.
    Private Sub LockControlsNow(ByVal Lock As Boolean)
        Dim Arguments As New LockControlsEventArgs With {.Lock = Lock}
        RaiseEvent LockControls(Me, Arguments)
    End Sub

    Private Sub GoToNextCommandNow(ByVal Command As String)
        Dim Arguments As New GoToNextCommandEventArgs With {.Command = Command}
        RaiseEvent GoToNextCommand(Me, Arguments)
    End Sub

    Private Sub Got61Now()
        Dim Arguments As New Got61EventArgs
        RaiseEvent Got61(Me, Arguments)
    End Sub

    Private Sub Got79Now()
        Dim Arguments As New Got79EventArgs
        RaiseEvent Got79(Me, Arguments)
    End Sub

    Private Sub Got6ENow()
        Dim Arguments As New Got6EEventArgs
        RaiseEvent Got6E(Me, Arguments)
    End Sub
#End Region

End Class
