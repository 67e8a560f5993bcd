' Sends a list of text commands one at a time and confirms each one by polling text that the host
' pushes in. Each command goes out through the SendManualCommand event. The host must then write
' incoming text to ReceivedData, which is checked every 100 ms, first for "61" and then for "79".
' A match clears the buffer, so each wait needs a new reply. Recording is switched on only while
' waiting for 79, and TerminateDownload stops the run before the next command.
Option Strict On

Public Class DownloadCommandManagerAsync

    ''' <summary>
    ''' Scales the 79 wait: 25 * 1 * 10 gives 250 polls of 100 ms, about 25 seconds.
    ''' </summary>
    Const _COUNTDOWN As Integer = 25
    ''' <summary>
    ''' Seconds to wait for 61; the loops run this times 10 polls of 100 ms, so 1 gives about one
    ''' second.
    ''' </summary>
    Const _61WAITTIME As Integer = 1
    Const _79WAITTIME As Integer = 1

    ''After command is sent, program will wait for 61. Command DOESNT complete until 79
    Const _IAMHERE As String = "61"
    Const _COMMANDCOMPLETE As String = "79"
    Const _ERROR_6e As String = "6e"

    Private Commands As List(Of String)
    Private CommandIndex As Integer

    Private Got61 As Boolean = False
    Private Got6e As Boolean = False
    Private Got79 As Boolean = False

    Public Event SendFeedback(sender As Object, e As FeedbackEventArgs)
    Public Event SendManualCommand(sender As Object, e As CommandEventArgs)
    Public Event DisplayMessage(sender As Object, e As DisplayMessageEventArgs)
    Public Event StartRecordingData(sender As Object, e As RecordEventArgs)
    Public Event LockControls(sender As Object, e As LockControlsEventArgs)

    ''' <summary>
    ''' Replaced whole by the ReceivedData setter and searched with Contains; each wait clears it
    ''' after a match so the same reply can't satisfy a later wait.
    ''' </summary>
    Private _ReceivedData As String = String.Empty

    Dim _VerifyCommand As Boolean = True

    Public WriteOnly Property ReceivedData As String
        Set(value As String)
            _ReceivedData = value
        End Set
    End Property

    Public WriteOnly Property VerifyCommand As Boolean
        Set(value As Boolean)
            _VerifyCommand = value
        End Set
    End Property


    ''' <summary>
    ''' Read only in the loop condition, so a command already sent still finishes its 61 and 79
    ''' waits before the run stops.
    ''' </summary>
    Dim _TerminateDownload As Boolean = False

    Public WriteOnly Property TerminateDownload As Boolean
        Set(value As Boolean)
            _TerminateDownload = value
        End Set
    End Property


    ''' <summary>
    ''' Does nothing when the list is Nothing.
    ''' </summary>
    Public Async Function DownloadCommandNow(ByVal CommandLines As List(Of String)) As Task

        If CommandLines Is Nothing Then Exit Function
        Dim CommandText As String

        Dim TempIndex As Integer = -1

        ' TempIndex starts at -1 and is incremented before use, so each index from 0 to Count - 1
        ' is visited once; an empty list ends the loop at once because -1 >= -1.
        Do Until TempIndex >= (CommandLines.Count - 1) Or _TerminateDownload = True

            TempIndex += 1

            CommandText = CommandLines(TempIndex)

            ' Cleared for each command so a flag from the previous command can't count as a reply.
            Got61 = False
            Got6e = False
            Got79 = False

            ' The command is shown as given but sent in lower case.
            DisplayMessageNow(LanguageClass.Translate("Sending Command: ") & CommandText)

            'Send The Command
            SendManualCommandNow(LCase(CommandText))

            DisplayMessageNow(LanguageClass.Translate("Waiting for 61"))

            For i = 1 To _61WAITTIME * 10

                Await Task.Delay(100)

                Select Case _ReceivedData.Contains(_IAMHERE)
                    Case Is = True
                        Got61 = True
                        ' Clearing here keeps this 61 from ending the 79 wait early.
                        _ReceivedData = String.Empty
                        Exit For
                End Select

            Next

            If Got61 = True Then

                Dim Completed As Boolean = Await CheckFor79()
                ' A missing 79 abandons every remaining command without the final message, while a
                ' missing 61 only shows a notice and carries on.
                If Completed = False Then Exit Function

            Else

                DisplayMessageNow(LanguageClass.Translate("No 61"))

            End If

            ' InStr returns 0 when "parallel" is absent, so nothing more happens; otherwise q, d
            ' and $ are sent and the same 61-then-79 wait runs again.
            Select Case InStr(LCase(CommandText), "parallel")

                    'NO 61 generated when parallel is enabled and a coarse sideshift is in effect.
                Case Is = 0

                Case Else
                    SendManualCommandNow("q")
                    SendManualCommandNow("d")
                    SendManualCommandNow("$")

                    Got61 = False
                    Got6e = False
                    Got79 = False

                    DisplayMessageNow(LanguageClass.Translate("Waiting for 61"))

                    For i = 1 To _61WAITTIME * 10

                        Await Task.Delay(100)

                        If _ReceivedData.Contains(_IAMHERE) Then
                            Got61 = True
                            _ReceivedData = String.Empty
                        End If

                        If Got61 = True Then Exit For

                    Next

                    If Got61 = True Then

                        Dim Completed As Boolean = Await CheckFor79()
                        If Completed = False Then Exit Function

                    Else

                        DisplayMessageNow(LanguageClass.Translate("No 61"))

                    End If


            End Select



        Loop

        ' Shown when the list runs out or TerminateDownload was set, but not after a 79 timeout.
        DisplayMessageNow("Last Manual Command Completed")

    End Function

    ''' <summary>
    ''' Returns True as soon as 79 appears and False on timeout. Recording is turned off on both
    ''' paths.
    ''' </summary>
    Private Async Function CheckFor79() As Task(Of Boolean)

        Got79 = False

        Dim Completed As Boolean = True

        DisplayMessageNow("Got 61:" & LanguageClass.Translate(" shifter commencing move"))

        'Wait for 79
        DisplayMessageNow(LanguageClass.Translate("Waiting for 79"))

        StartRecordingDataNow(True)

        ' 25 * 1 * 10 = 250 passes of 100 ms, roughly 25 seconds before giving up.
        For j = 1 To (_COUNTDOWN * _79WAITTIME * 10)

            ''Wait for 100mS or terminate signal
            Await Task.Delay(100)

            Select Case _ReceivedData.Contains(_COMMANDCOMPLETE)

                Case Is = True

                    ' Cleared so this 79 can't confirm the next command.
                    _ReceivedData = String.Empty

                    DisplayMessageNow(LanguageClass.Translate("Got 79: shifter ready"))

                    StartRecordingDataNow(False)

                    Return True

            End Select
        Next

        DisplayMessageNow(LanguageClass.Translate("No 79 detected"))

        StartRecordingDataNow(False)

        Return False


    End Function

    Private Sub SendFeedbackNow(ByVal FeedBack As String)

        Dim e As New FeedbackEventArgs
        e.Feedback = FeedBack
        RaiseEvent SendFeedback(Me, e)

    End Sub

    ''' <summary>
    ''' Only raises the event; the listener is what actually transmits the text.
    ''' </summary>
    Private Sub SendManualCommandNow(ByVal Command As String)

        Dim e As New CommandEventArgs
        e.Command = Command
        RaiseEvent SendManualCommand(Me, e)

    End Sub

    ''' <summary>
    ''' Type defaults to Normal, which every call in this class uses.
    ''' </summary>
    Private Sub DisplayMessageNow(ByVal Text As String, Optional ByVal Type As MessageClass.MessageTypes = MessageClass.MessageTypes.Normal)

        Dim e As New DisplayMessageEventArgs
        e.Text = Text
        e.Type = Type
        RaiseEvent DisplayMessage(Me, e)

    End Sub

    Private Sub StartRecordingDataNow(ByVal Record As Boolean)

        Dim e As New RecordEventArgs
        e.Record = Record
        RaiseEvent StartRecordingData(Me, e)

    End Sub

    Private Sub LockControlsNow(ByVal Lock As Boolean)

        Dim e As New LockControlsEventArgs
        e.Lock = Lock
        RaiseEvent LockControls(Me, e)

    End Sub

End Class

''' <summary>
''' Carries the on or off flag for StartRecordingData: True when the 79 wait starts, False on both
''' its exits.
''' </summary>
Public Class RecordEventArgs

    Inherits System.EventArgs
    Public Property Record As Boolean

End Class
