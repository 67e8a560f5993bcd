Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Threading
Imports System.Text
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices

<DisplayName("Controller Manager"), _
Description("A manager for sending common commands for SmartSwitch controller by the serial port."), _
ToolboxItem(True), _
ToolboxBitmap(GetType(ControllerManager), "SerialPort.bmp")> _
Partial Public Class ControllerManager
    Inherits ManualCommandManager
#Region "Constants"


    'Text Strings.
    Private Const _RAWDATA As String = "RAW DATA"
    Private Const _CHARACTER As String = "CHARACTER"

    'Commands.
    Private Const _CALL As String = "01"
    Private Const _QUERY As String = "265258"
    Private Const _REBOOT As String = "24"
    Private Const _IAMHERE As String = "61"
    Private Const _COMMANDCOMPLETE As String = "79"

    'Timers.
    Private Const _COUNTDOWN As Integer = 10
    Private Const _CALLERWAITTIME As Integer = 10

    'Button Tip Text.
    Private Const _COMMANDCHECKON As String = "Select to skip command check."
    Private Const _COMMANDCHECKOFF As String = "Command check skipped."
    Private Const _CONTROLLERRESPONDS As String = "Controller is responding."
    Private Const _CONTROLLERNOTRESPONDS As String = "Controller is not responding."
    Private Const _CONTROLLERUNKNOWN As String = "Controller is unknown."

#End Region
#Region "Enums"

    'Possible commands accepted by the controller. 
    Protected Enum Commands
        None
        [Call]
        Query
        Reboot
        DownloadTextFile
        DownloadExcel
        Other
    End Enum

#End Region
#Region "Classes"

    ''' <summary>
    ''' Both settings are user-scoped and hold the last chosen file. Each getter and its setter
    ''' share a key string, so the two must change together.
    ''' </summary>
    Protected Class MySettingsController
        Inherits MySettingsManual

        <Global.System.Configuration.UserScopedSettingAttribute()> _
        Public Property TextFile() As String
            Get
                Return CStr(Me("TextFile"))
            End Get
            Set(ByVal value As String)
                Me("TextFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute()> _
        Public Property ExcelFile() As String
            Get
                Return CStr(Me("ExcelFile"))
            End Get
            Set(ByVal value As String)
                Me("ExcelFile") = value
            End Set
        End Property


    End Class

#End Region
#Region "Members"

    Protected ctrlSettings As New MySettingsController
    Private WithEvents MyDCM As New DownloadCommandManager
    Private FirstDownload As Boolean
    Protected ActiveCommand As Commands = Commands.None
    Private ReceivedData As String
    Private WithEvents CallTimer As New System.Windows.Forms.Timer
    Private WithEvents QueryTimer As New System.Windows.Forms.Timer
    Private QueryResults As String
    Private RecordedInput As String
    Private FirstTime As Boolean
    Private ControllerHere As Boolean
    Private ExcelThread As Thread
    ''' <summary>
    ''' Starts True to match the unchecked command-check button.
    ''' </summary>
    Private _VerifyCommands As Boolean = True
    Private _IsCharacters As Boolean


#End Region
#Region "Properties"

    Public WriteOnly Property FeedBack() As String
        Set(ByVal value As String)
            lblFeedBack.Text = value
        End Set
    End Property

    Public ReadOnly Property VerifyCommands() As Boolean
        Get
            Return _VerifyCommands
        End Get
    End Property

    ''' <summary>
    ''' Overwritten whenever a text or Excel file is checked.
    ''' </summary>
    Public WriteOnly Property IsCharacters() As Boolean
        Set(ByVal value As Boolean)
            _IsCharacters = value
        End Set
    End Property
#End Region
#Region "Events"

    'These events passes local events on to the main form.
    Public Event PublishLockControls(ByVal sender As Object, ByVal e As PublishLockControlsEventArgs)
    Public Event ContinueDownload(ByVal sender As Object, ByVal e As ContinueDownloadEventArgs)

#End Region
#Region "Constructors"

    <Browsable(True), Description("Make a new ControllerManager.")> _
    Public Sub New()
        InitializeComponent()
    End Sub


#End Region
#Region "Methods"

    ''' <summary>
    ''' Stop starts disabled. It is enabled while a file download is being prepared and while its
    ''' commands go out.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        btnCommandCheck.ToolTipText = _COMMANDCHECKON
        lblCallResult.ToolTipText = _CONTROLLERUNKNOWN
        btnTerminate.Enabled = False
    End Sub

    ''' <summary>
    ''' Routes each reply by ActiveCommand. With None no Case matches, so replies arriving after a
    ''' command has finished are ignored.
    ''' </summary>
    Private Sub HandlePublishData(ByVal sender As Object, ByVal e As ReceivedDataEventArgs) Handles MyBase.PublishData

        'Commands need to be parsed in the proper order. Used to use "Start With" verify which but this rule 
        'did not work with the rebooting command.

        'Set receive data;
        ReceivedData = e.ReceivedData

        Select Case ActiveCommand
            Case Commands.Call
                CallTimer.Stop()
                ' Any reply stops CallTimer. A reply without "61" therefore leaves the icon
                ' unchanged and never reaches the not-responding path, while ActiveCommand still
                ' returns to None.
                If ReceivedData.Contains(_IAMHERE) Then
                    ControllerHere = True
                    lblCallResult.Image = My.Resources.CheckYes
                    lblCallResult.ToolTipText = _CONTROLLERRESPONDS
                    ' Only a reply holding "61" unlocks the controls here.
                    _LockControls = False
                    PublishLockControlsNow(_LockControls)
                End If
                'Reset command and query results label.
                ActiveCommand = Commands.None
                lblQMessage.Text = String.Empty

            ' A query reply may arrive in several pieces. The first piece containing "61" restarts
            ' RecordedInput from that piece and stops QueryTimer; other pieces are appended, a space
            ' apart so that the digit pairs stay aligned. The text is parsed once a "79" follows the
            ' "61".
            Case Commands.Query
                'Start translating results.
                If Not ControllerHere AndAlso ReceivedData.Contains(_IAMHERE) Then
                    'Stop the timer.
                    QueryTimer.Stop()
                    'Controller is here.
                    ControllerHere = True
                    'Modified by 'Call' results.
                    lblCallResult.Image = My.Resources.CheckYes
                    'Controller is responding.
                    lblCallResult.ToolTipText = _CONTROLLERRESPONDS
                    'Everything after the characters \x02 = "61".
                    RecordedInput = ReceivedData
                Else
                    'Add to the hex string.
                    RecordedInput += " " & ReceivedData
                End If

                If ControllerHere AndAlso RecordedInput.LastIndexOf(_COMMANDCOMPLETE) > RecordedInput.IndexOf(_IAMHERE) Then
                    'Find the hex string that is in between "..\x02 = 61.." and "..\x02 = 79".
                    Dim StartIndex As Integer = RecordedInput.IndexOf(_IAMHERE) + _IAMHERE.Count
                    ' For "61ABCD79", StartIndex is 0 + 2 = 2 and ResultLength is 6 - 2 = 4, so
                    ' "ABCD" is passed to Hex2Ascii2. The reply ends with the last "79", so a "61"
                    ' or "79" in the text itself is kept.
                    Dim ResultLength As Integer = RecordedInput.LastIndexOf(_COMMANDCOMPLETE) - StartIndex
                    QueryResults = Hex2Ascii2(RecordedInput.Substring(StartIndex, ResultLength))
                    'Reset recorded input.
                    RecordedInput = String.Empty

                    'See how many characters will fit.
                    Dim lblLength As Integer = lblQMessage.Width - 6 'Borders are 3 pixels wide all around.
                    ' Label width minus 6 allows for 3-pixel borders. At the designer width of 110
                    ' pixels, text 104 pixels or wider is drawn at 8 pt, otherwise at 9 pt.
                    ' Each size is made once and reused by later replies.
                    If TextRenderer.MeasureText(QueryResults, lblQMessage.Font).Width >= lblLength Then
                        Static FontSmall As New Drawing.Font("Segoe UI", 8)
                        lblQMessage.Font = FontSmall
                    Else
                        Static FontLarge As New Drawing.Font("Segoe UI", 9)
                        lblQMessage.Font = FontLarge
                    End If
                    'Display results.
                    lblQMessage.Text = QueryResults
                    'Reset results label.
                    ActiveCommand = Commands.None
                    'Stop the timer.
                    QueryTimer.Stop()
                    _LockControls = False
                    PublishLockControlsNow(_LockControls)

                End If

            ' Only the first reply after the pre-download call is inspected. It stops CallTimer
            ' and, if it holds "61", opens the file dialog and runs the whole download inside this
            ' handler. A first reply without "61" still goes to ScanReceivedData. If
            ' DownloadTextFile returns False, the reply is not scanned.
            Case Commands.DownloadTextFile

                'This FirstTime was implemented to avoid the ten second delay when the usercontrol is first downloaded.
                'If it has already been tested, then that delay was tolerable.

                If FirstTime Then
                    FirstTime = False
                    CallTimer.Stop()
                    If ReceivedData.Contains(_IAMHERE) Then
                        lblCallResult.Image = My.Resources.CheckYes
                        lblCallResult.ToolTipText = _CONTROLLERRESPONDS
                        If Not DownloadTextFile() Then
                            Exit Sub
                        End If
                    End If
                End If

                MyDCM.ScanReceivedData(e.ReceivedData)

            ' Same first-reply handling as the text file case, but for the Excel file.
            Case Commands.DownloadExcel

                'This FirstTime was implemented to avoid the ten second delay when the usercontrol is first downloaded.
                'If it has already been tested, then that delay was tolerable.

                If FirstTime Then
                    FirstTime = False
                    CallTimer.Stop()
                    If ReceivedData.Contains(_IAMHERE) Then
                        lblCallResult.Image = My.Resources.CheckYes
                        lblCallResult.ToolTipText = _CONTROLLERRESPONDS
                        If Not DownloadExcelFile() Then
                            Exit Sub
                        End If
                    End If
                End If

                MyDCM.ScanReceivedData(e.ReceivedData)

            ' Reboot starts no timer, so the first reply of any content just clears the command,
            ' and silence is never reported.
            Case Commands.Reboot
                ActiveCommand = Commands.None

            ' Other is set by the public CallController for the host form. A reply with "61"
            ' raises ContinueDownload(True, True). A reply without "61" leaves CallTimer running,
            ' so its tick asks the user as if no reply had come.
            Case Commands.Other
                If ReceivedData.Contains(_IAMHERE) Then
                    ActiveCommand = Commands.None
                    CallTimer.Stop()
                    lblCallResult.Image = My.Resources.CheckYes
                    lblCallResult.ToolTipText = _CONTROLLERRESPONDS
                    ContinueDownloadNow(True, True)
                End If

        End Select


    End Sub

    ''' <summary>
    ''' Only acts while the controls are locked; the stop itself is left to MyDCM.
    ''' </summary>
    Private Sub btnTerminate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTerminate.Click

        'If the controls are locked, allow the user to terminate the download.
        If Not _LockControls Then Exit Sub
        'Gives the command. MyDCM handles the rest.
        MyDCM.TerminateDownload = True

    End Sub

    Private Sub btnCommandCheck_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCommandCheck.Click

        ToggleVerifyCommands(btnCommandCheck.Checked)

    End Sub

    ''' <summary>
    ''' VerifyOff = True turns checking off, which matches btnCommandCheck.Checked meaning "skip".
    ''' MyDCM and _VerifyCommands are always set together. The button's Checked state is never
    ''' changed here, so calls from CallController and the timer tick change the tooltip without
    ''' changing the button.
    ''' </summary>
    Public Sub ToggleVerifyCommands(ByVal VerifyOff As Boolean)

        If VerifyOff Then
            MyDCM.VerifyCommands = False
            _VerifyCommands = False
            btnCommandCheck.ToolTipText = _COMMANDCHECKOFF
        Else
            MyDCM.VerifyCommands = True
            _VerifyCommands = True
            btnCommandCheck.ToolTipText = _COMMANDCHECKON
        End If

        Exit Sub


    End Sub

    Private Sub btnCall_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCall.Click

        ' Clicks are ignored while the lock is held.
        If _LockControls Then Exit Sub
        'If they haven't already, the user will need to point to the COM port that is connected to the controller.
        If Not IsOpen() Then
            'Give abort message that COM port is currently being used or not available.
            lblCallResult.Image = My.Resources.CheckNothing
            lblCallResult.ToolTipText = _CONTROLLERUNKNOWN
            lblQMessage.Text = String.Empty
            Exit Sub
        End If

        ActiveCommand = Commands.Call
        CallController(_CALL)

        Exit Sub


    End Sub

    ''' <summary>
    ''' Runs only if no reply stopped CallTimer within its 80 ms interval. A Forms timer keeps
    ''' firing while a MessageBox runs its own message loop, so the timer is stopped before any
    ''' prompt. Otherwise each tick could stack another prompt. The partial query text is cleared so
    ''' a later query starts fresh.
    ''' </summary>
    Private Sub Handle_CallTimerTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CallTimer.Tick

        'The controller did not respond within the designated time.
        'Mark as not being here.
        CallTimer.Stop()
        ' A late reply to this call must not open the file dialog again.
        FirstTime = False
        lblCallResult.Image = My.Resources.CheckNo
        lblCallResult.ToolTipText = _CONTROLLERNOTRESPONDS
        lblQMessage.Text = String.Empty

        Dim ans As DialogResult

        'Reset query sting.
        RecordedInput = String.Empty
        QueryResults = String.Empty
        ControllerHere = False

        Select Case ActiveCommand

            Case Commands.Call
                _LockControls = False
                PublishLockControlsNow(_LockControls)

            ' OK turns checking off and calls DownloadTextFile directly, without another call. A
            ' False result, like Cancel, unlocks the controls. ActiveCommand stays
            ' DownloadTextFile, so later replies still go to MyDCM.
            Case Commands.DownloadTextFile
                ans = MessageBox.Show("No response from controller. Continue download?", "No Response.", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
                If ans = Windows.Forms.DialogResult.OK Then
                    ToggleVerifyCommands(True)
                    'Try it again.
                    If Not DownloadTextFile() Then
                        _LockControls = False
                        PublishLockControlsNow(_LockControls)
                    Else
                        'The program worked.
                    End If
                Else
                    'Do nothing.
                    _LockControls = False
                    PublishLockControlsNow(_LockControls)
                End If

            Case Commands.DownloadExcel
                ans = MessageBox.Show("No response from controller. Continue download?", "No Response.", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
                If ans = Windows.Forms.DialogResult.OK Then
                    ToggleVerifyCommands(True)
                    'Try it again.
                    If Not DownloadExcelFile() Then
                        _LockControls = False
                        PublishLockControlsNow(_LockControls)
                    Else
                        'The program worked.
                    End If
                Else
                    'Do nothing.
                    _LockControls = False
                    PublishLockControlsNow(_LockControls)
                End If

            ' The controls are unlocked before the prompt. OK raises ContinueDownload(True, False)
            ' with checking switched off. Cancel raises ContinueDownload(False, True).
            Case Commands.Other
                _LockControls = False
                PublishLockControlsNow(_LockControls)
                ans = MessageBox.Show("No response from controller. Continue download?", "No Response.", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
                If ans = Windows.Forms.DialogResult.OK Then
                    ToggleVerifyCommands(True)
                    'Try it again.
                    ContinueDownloadNow(True, False)
                Else
                    'Do nothing.
                    ContinueDownloadNow(False, True)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Runs only when no piece with "61" arrived within 160 ms. It clears any partial reply and
    ''' unlocks the controls.
    ''' </summary>
    Private Sub Handle_QueryTimerTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles QueryTimer.Tick

        'The controller did not respond within the designated time.
        'Mark as not being here.
        QueryTimer.Stop()
        lblCallResult.Image = My.Resources.CheckNo
        lblCallResult.ToolTipText = _CONTROLLERNOTRESPONDS
        lblQMessage.Text = String.Empty
        'Note the controller is not responding.
        ControllerHere = False
        'Reset query sting.
        RecordedInput = String.Empty
        QueryResults = String.Empty
        'Reset results label.
        ActiveCommand = Commands.None
        _LockControls = False
        PublishLockControlsNow(_LockControls)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Entry point for the host form. It sets FirstTime and sends the reply to the Other case,
    ''' which raises ContinueDownload.
    ''' </summary>
    Public Sub CallController()
        'When downloading for the first time, a call controller should be given. Setting FirstTime causes the
        'the data command manager to check to seem if it needs one from the PublishData Event. The FirstTime instance in here in a problem waiting to happen.
        FirstTime = True
        ActiveCommand = Commands.Other
        CallController(_CALL)
    End Sub

    ''' <summary>
    ''' Command checking is set back to what the button shows. Only the "continue" answers in the
    ''' timer tick turn it off. CallTimer is started before the send, so its window also covers
    ''' the write.
    ''' </summary>
    Private Sub CallController(ByVal Command As String)

        'Sending a call does not need to be verified though it is not desirable to have the serialportmanger change labels. 
        'DownloadCommandManager does not set VerifyCommand to false so you have to do it here.

        ToggleVerifyCommands(btnCommandCheck.Checked)
        'Controller is NOT here.
        ControllerHere = False

        'One way of knowing is to query it.
        'As a secondary function, this also gives you a way to detect if the serialport is open or not.
        'Start the 'call' timer.
        CallTimer.Interval = 80
        CallTimer.Start()
        ' The second argument is False here, while MyDCM's commands use _IsCharacters. Call, query
        ' and reboot are therefore sent the same way, whatever mode the last file chose.
        SendManualCommand(Command, False)

        Exit Sub

    End Sub

    Private Sub btnQuery_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnQuery.Click

        If _LockControls Then Exit Sub
        'If they haven't already, the user will need to point to the COM port that is connected to the controller.
        If Not IsOpen() Then
            'Give abort message that COM port is currently being used or not available.
            lblCallResult.Image = My.Resources.CheckNothing
            lblCallResult.ToolTipText = _CONTROLLERUNKNOWN
            lblQMessage.Text = String.Empty
            Exit Sub
        End If

        'Start the 'Query' timer.
        ActiveCommand = Commands.Query
        QueryResults = String.Empty
        lblQMessage.Text = String.Empty
        'Controller is NOT here.
        ControllerHere = False
        ' 160 ms is twice the call wait. Once a piece with "61" arrives the timer is stopped, so
        ' the rest of the reply has no time limit.
        QueryTimer.Interval = 160
        QueryTimer.Start()
        SendManualCommand(_QUERY, False)

        Exit Sub


    End Sub

    Private Sub btnReboot_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReboot.Click

        If _LockControls Then Exit Sub
        'If they haven't already, the user will need to point to the COM port that is connected to the controller.
        If Not IsOpen() Then
            'Give abort message that COM port is currently being used or not available.
            lblCallResult.Image = My.Resources.CheckNothing
            lblCallResult.ToolTipText = _CONTROLLERUNKNOWN
            lblQMessage.Text = String.Empty
            Exit Sub
        End If

        ActiveCommand = Commands.Reboot
        SendManualCommand(_REBOOT, False)

        Exit Sub


    End Sub

    Protected Sub MyDCM_SendFeedback(ByVal sender As Object, ByVal e As FeedbackEventArgs) Handles MyDCM.SendFeedback
        'Pass event to form.
        lblFeedBack.Text = e.Feedback

    End Sub

    Protected Sub MyDCM_DisplayMessage(ByVal sender As Object, ByVal e As DisplayMessageEventArgs) Handles MyDCM.DisplayMessage

        DisplayMessage(e.Text, e.Type)

    End Sub

    ''' <summary>
    ''' Each command from MyDCM is sent in the mode read from the file's second line or cell.
    ''' </summary>
    Protected Sub MyDCM_SendManualCommand(ByVal sender As Object, ByVal e As CommandEventArgs) Handles MyDCM.SendManualCommand

        SendManualCommand(e.Command, _IsCharacters)

    End Sub

    ''' <summary>
    ''' MyDCM's lock sets the local flag and enables Stop while it holds. It is not passed to
    ''' the form through PublishLockControls.
    ''' </summary>
    Protected Sub MyDCM_LockControls(ByVal sender As Object, ByVal e As LockControlsEventArgs) Handles MyDCM.LockControls

        _LockControls = e.Lock
        btnTerminate.Enabled = e.Lock

    End Sub

    Private Sub btnDownloadTextFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDownloadTextFile.Click

        If _LockControls Then Exit Sub
        'If they haven't already, the user will need to point to the COM port that is connected to the controller.
        If Not IsOpen() Then
            'Give abort message that COM port is currently being used or not available.
            lblCallResult.Image = My.Resources.CheckNothing
            lblCallResult.ToolTipText = _CONTROLLERUNKNOWN
            lblQMessage.Text = String.Empty
            Exit Sub
        End If

        'If VerifyCommands is set to false, you no longer need a call command issued to the controller
        'in order to start downloading. 
        If Not btnCommandCheck.Checked Then
            'Try downloading from the user selected text file.
            'Verify there is a controller on the serial port before continuing.
            'This routine basically checks if the com port is even open before continuing as well.
            ActiveCommand = Commands.DownloadTextFile
            'Mark the first time a command is sent. This prevents someone from trying to stop download
            'and having to wait up to ten second for a response first.
            FirstTime = True
            ' With checking on (button unchecked), the call goes first and the file dialog opens
            ' from HandlePublishData when the reply has "61". Silence for 80 ms leads to the
            ' prompt in the timer tick instead.
            CallController(_CALL)
            Exit Sub
        End If

        'VerifyCommands is set to false, the commands can be sent without a call command first.
        If Not DownloadTextFile() Then Exit Sub

        Exit Sub

    End Sub

    Private Function DownloadTextFile() As Boolean

        'Try downloading from the user selected text file.
        Try

            Dim FullFileName As String = ChooseTextFile()
            ' Empty means the dialog was cancelled or the chosen file no longer exists.
            If FullFileName = String.Empty Then Return False
            ' CheckFirstLine also sets _IsCharacters from the second line and saves the path.
            If Not CheckFirstLine(FullFileName) Then Return False

            'Reading from file.
            lblFeedBack.Text = "Reading From file..."
            Dim CommandLines As List(Of String) = GetTextFileData(FullFileName)
            If CommandLines Is Nothing Then
                _LockControls = False
                PublishLockControlsNow(_LockControls)
                Return False
            End If

            'Lock controls.
            btnTerminate.Enabled = True

            'Specify the hand shake here because this user control is a child of a child form.
            'That child form must supply this data with every new populated command.
            HandshakeCurrent = Handshake.XOnXOff

            'Sent command.
            lblFeedBack.Text = "Downloading..."
            MyDCM.DownloadCommandNow(CommandLines)
            Return True

        Catch ex As Exception
            Dim sb As New StringBuilder
            sb.AppendLine(ex.Message).Append(ex.StackTrace)
            MessageBox.Show(sb.ToString, "Error Downloading from file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            ' Finally runs on every exit, including right after DownloadCommandNow returns and on
            ' the early Return False paths. The handshake goes back to None, Stop is disabled and
            ' the controls are unlocked whether or not anything was sent. XOnXOff is only in force
            ' while DownloadCommandNow runs.
            HandshakeCurrent = Handshake.None
            btnTerminate.Enabled = False
            lblFeedBack.Text = String.Empty
            'Unlock  controls.
            _LockControls = False
            PublishLockControlsNow(_LockControls)
        End Try

    End Function

    Private Function ChooseTextFile() As String

        'Try downloading from the user selected text file.
        Dim [OF] As New OpenFileDialog

        'Establish filter.
        [OF].Title = "Please select a text file"
        [OF].Filter = "Text File (*.txt)|*.txt"
        [OF].Multiselect = False
        ' Keeps the older style of file dialog.
        [OF].AutoUpgradeEnabled = False

        'Is last text file still there?
        Dim LastFullFileName As String = String.Empty
        If Not IsNothing(ctrlSettings) Then LastFullFileName = ctrlSettings.TextFile

        'Give an initial path.
        If System.IO.File.Exists(LastFullFileName) Then
            [OF].FileName = LastFullFileName
        Else
            [OF].InitialDirectory = My.Application.Info.DirectoryPath
        End If
        If [OF].ShowDialog() = Windows.Forms.DialogResult.OK Then
            'Get the selected list.
            LastFullFileName = [OF].FileName
            'Good text file?
            If File.Exists(LastFullFileName) Then
                'Check first line.
                Return LastFullFileName
            Else
                Return String.Empty
            End If
        Else
            Return String.Empty
        End If


    End Function

    ''' <summary>
    ''' The file needs at least two lines, so a one-line file is rejected even when it reads RAW
    ''' DATA. Both header checks are exact and case-sensitive, so "raw data" or trailing spaces
    ''' fail. _IsCharacters is cleared first, and the path is saved only once the header passes.
    ''' </summary>
    Private Function CheckFirstLine(ByVal FullFileName As String) As Boolean

        'The first line must read "RawData". 
        'If its not then something designed to be readable by users is attempting to be downloaded.
        'See if file exists.
        If Not System.IO.File.Exists(FullFileName) Then
            'Notify user and abort.
            Dim sb1 As StringBuilder = New StringBuilder("File name ").Append(FullFileName).Append(" does not exist.")
            MessageBox.Show(sb1.ToString, "Error Downloading from file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        'Go to first two lines and check them out.
        Dim FirstLine As String
        Dim SecondLine As String

        Using SR As New StreamReader(FullFileName)
            FirstLine = SR.ReadLine
            SecondLine = SR.ReadLine
        End Using

        'Is characters?
        _IsCharacters = False
        If IsNothing(FirstLine) Or IsNothing(SecondLine) Then
            'Notify user and abort.
            Dim sb2 As StringBuilder = New StringBuilder("File name ").Append(FullFileName).Append(" does not have data.")
            MessageBox.Show(sb2.ToString, "Error Downloading from file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            If SecondLine.Equals(_CHARACTER) Then _IsCharacters = True
            'Does first cell say "RAWDATA"?
            If FirstLine.Equals(_RAWDATA) Then
                'Put path in settings.
                ctrlSettings.TextFile = FullFileName
                ctrlSettings.Save()
                Return True
            Else
                Dim MyMessage As New StringBuilder
                MyMessage.AppendLine("The text file selected does not equal ""RAW DATA"" in the first line.")
                MyMessage.AppendLine()
                MyMessage.AppendLine("Please choose a different file.")
                MessageBox.Show(MyMessage.ToString, "Text file is not in RAW DATA format", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If
        End If


    End Function

    ''' <summary>
    ''' Every line is read, header included. TranslateData decides what to drop, and empty results
    ''' are not added. Returns Nothing on a missing file without a message, or after showing a read
    ''' error.
    ''' </summary>
    Private Function GetTextFileData(ByVal FullFileName As String) As List(Of String)

        'Check for a good path. Program should have done this already, but can't be too careful.
        Try
            If Not System.IO.File.Exists(FullFileName) Then
                Return Nothing
            End If

            'Go through and read data.
            Dim SR As New StreamReader(FullFileName)

            'Buffer to store new file contents.
            Dim NewFileList As New List(Of String)

            'Pass from text file.
            While SR.Peek <> -1

                'Read line and translate it.
                Dim LineData As String = SR.ReadLine
                Dim TranslatedData As String = TranslateData(LineData)

                'Store in buffer.
                If TranslatedData <> String.Empty Then NewFileList.Add(TranslatedData)

            End While

            'Ready for shut down.
            SR.Close()
            Return NewFileList

        Catch ex As Exception
            Dim sb As StringBuilder = New StringBuilder(ex.Message).AppendLine.Append(ex.StackTrace)
            MessageBox.Show(sb.ToString, "Error reading from file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' "AB CD&lt;tab&gt;;note" is cut at ";" to "AB CD&lt;tab&gt;", then loses the space and the
    ''' tab, giving "ABCD". Any line containing RAW DATA anywhere is dropped. A line of only spaces
    ''' passes the empty checks and comes back empty, and the caller then drops it.
    ''' </summary>
    Private Function TranslateData(ByVal LineData As String) As String

        'Return an empty string if the data should not be sent to the controller.
        If LineData.Contains(_RAWDATA) Then Return String.Empty 'File follows "Raw Data". Everything else is ignored.
        'Send an empty string. Controller will not respond to it.
        If LineData = String.Empty Then Return String.Empty
        'Strip out everything after the comment sign ";"
        Dim StrippedData As String = LineData
        If StrippedData.IndexOf(";"c) > -1 Then StrippedData = StrippedData.Substring(0, StrippedData.IndexOf(";"c))
        'See if you still has a command.
        If StrippedData = String.Empty Then Return String.Empty

        'You may remove spaces from the data.
        StrippedData = StrippedData.Replace(" ", "")
        'You may remove tabstops from the data. 
        StrippedData = StrippedData.Replace(vbTab, "")
        Return StrippedData

    End Function

    Private Sub btnDownloadExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDownloadExcel.Click

        If _LockControls Then Exit Sub
        'If they haven't already, the user will need to point to the COM port that is connected to the controller.
        If Not IsOpen() Then
            'Give abort message that COM port is currently being used or not available.
            lblCallResult.Image = My.Resources.CheckNothing
            lblCallResult.ToolTipText = _CONTROLLERUNKNOWN
            lblQMessage.Text = String.Empty
            Exit Sub
        End If

        'If VerifyCommands is set to false, you no longer need a call command issued to the controller
        'in order to start downloading. 
        If Not btnCommandCheck.Checked Then
            'Try downloading from the user selected excel file.
            'Verify there is a controller on the serial port before continuing.
            'This routine basically checks if the com port is even open before continuing as well.
            ActiveCommand = Commands.DownloadExcel
            'Mark the first time a command is sent. This prevents someone from trying to stop download
            'and having to wait up to ten second for a response first.
            FirstTime = True
            ' Same call-first path as the text file download, with the reply routed to the
            ' DownloadExcel case.
            CallController(_CALL)
            Exit Sub
        End If

        'Verification is set to false, the commands can be sent without a call command first.
        DownloadExcelFile()

        Exit Sub

    End Sub

    Private Function DownloadExcelFile() As Boolean

        Try
            Dim FullFileName As String = ChooseExcelFile()
            If FullFileName = String.Empty Then
                ' Cancelling the dialog clears ActiveCommand, so later replies match no Case in
                ' HandlePublishData.
                ActiveCommand = Commands.None
                Return False
            End If

            'Reading from file.
            lblFeedBack.Text = "Reading from file..."
            Dim CommandLines As List(Of String) = GetCommandLines(FullFileName)
            ' Nothing means the file or sheet was rejected; Finally still unlocks the controls.
            If CommandLines Is Nothing Then Return False

            'Lock controls.
            btnTerminate.Enabled = True

            'Specify the hand shake here because this user control is a child of a child form.
            'That child form must supply this data with every new populated command.
            HandshakeCurrent = Handshake.XOnXOff

            'Sent command.
            lblFeedBack.Text = "Downloading..."
            MyDCM.DownloadCommandNow(CommandLines)
            Return True

        Catch ex As Exception
            Dim sb As New StringBuilder
            sb.AppendLine(ex.Message).Append(ex.StackTrace)
            MessageBox.Show(sb.ToString, "Error Downloading from file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            ' As in DownloadTextFile, this runs on success and on every early return.
            HandshakeCurrent = Handshake.None
            btnTerminate.Enabled = False
            'Unlock  controls.
            _LockControls = False
            PublishLockControlsNow(_LockControls)
            lblFeedBack.Text = String.Empty
        End Try

    End Function

    Private Function ChooseExcelFile() As String

        'Try downloading from the user selected excel file.
        Dim [OF] As New OpenFileDialog

        'Establish filter.
        [OF].Title = "Please select an Excel file"
        [OF].Filter = "Excel File (*.xlsx)|*.xlsx"
        [OF].Multiselect = False
        [OF].AutoUpgradeEnabled = False

        'Is last text file still there?
        Dim LastFullFileName As String = String.Empty
        If Not IsNothing(ctrlSettings) Then LastFullFileName = ctrlSettings.ExcelFile

        'Give an initial path.
        If System.IO.File.Exists(LastFullFileName) Then
            [OF].FileName = LastFullFileName
        Else
            [OF].InitialDirectory = My.Application.Info.DirectoryPath
        End If
        If [OF].ShowDialog() = Windows.Forms.DialogResult.OK Then
            'Get the selected list.
            LastFullFileName = [OF].FileName
            'Good text file?
            If File.Exists(LastFullFileName) Then
                'Check first line.
                Return LastFullFileName
            Else
                Return String.Empty
            End If
        Else
            Return String.Empty
        End If

    End Function

    Private Function GetCommandLines(ByVal FullFileName As String) As List(Of String)

        'Check for a good path. 
        If Not System.IO.File.Exists(FullFileName) Then
            Dim sb1 As StringBuilder = New StringBuilder("File name ").Append(FullFileName).Append(" does not exist.")
            MessageBox.Show(sb1.ToString, "Error Downloading from File", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        'Keep track of the path for future reloads.
        ctrlSettings.ExcelFile = FullFileName
        ' The path is saved before the sheet is read, so it is remembered even if the sheet is
        ' then rejected for its header.
        ctrlSettings.Save()

        'Get the 2d array.
        Dim ExcelData As Object(,) = DirectCast(GetExcelData(FullFileName), Object(,))
        If IsNothing(ExcelData) Then Return Nothing

        'Get an upper boundary.
        Dim ub As Integer = ExcelData.GetUpperBound(1)

        'Make the new list.
        Dim NewCommandString As New List(Of String)
        Dim Counter As Integer = 1
        Dim RowCommand As String = String.Empty
        Dim SkipRest As Boolean = False

        ' For Each walks the 1-based 2D array row by row, with the column index changing fastest.
        ' Counter therefore counts columns, and reaching ub (the column count) ends a row. Each
        ' row's cells are joined into one command: with 3 columns, a row holding "01", "02" and an
        ' empty cell gives "0102". With one column, every cell becomes its own command.
        For Each item In ExcelData

            If Not IsNothing(item) Then
                ' Once a cell contains ";", RAW DATA or CHARACTER, that cell and the rest of its
                ' row are skipped. Cells earlier in the same row stay in RowCommand. SkipRest is
                ' only reset at the end of the row.
                If item.ToString.Contains(";") Then SkipRest = True
                If item.ToString.Contains(_RAWDATA) Then SkipRest = True
                If item.ToString.Contains(_CHARACTER) Then SkipRest = True
                ' Cells are turned into text with ToString, so a numeric cell gives its number's
                ' default text. A cell holding the number 1 yields "1", not "01".
                If Not SkipRest Then RowCommand += item.ToString
            End If

            ' A row that ends up empty, such as the RAW DATA header row, adds nothing to the list.
            If Counter = ub Then

                'Quit when you reach the last cell.
                If Not String.IsNullOrEmpty(RowCommand) Then NewCommandString.Add(RowCommand)
                'Reset the row command.
                SkipRest = False
                RowCommand = String.Empty
                'Reset
                Counter = 1

            Else

                Counter += 1

            End If

        Next

        Return NewCommandString

    End Function

    Private Function GetExcelData(ByVal FullFileName As String) As Object

        'Connect to Excel.
        Dim ExcelApp As New Microsoft.Office.Interop.Excel.Application
        ' Workbooks.Open runs inside the Try, so an Open failure still reaches the Finally that
        ' quits Excel.
        Dim ExcelWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ExcelWs As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        'Get the size of the data.
        Dim CountR As Integer = 0
        Dim CountC As Integer = 0
        ' DisplayAlerts is set to False here so that Close and Quit in Finally do not show
        ' prompts.
        Try
            ExcelWb = ExcelApp.Workbooks.Open(FullFileName)
            ExcelWs = ExcelWb.ActiveSheet

            'Supressing Alets
            ExcelApp.DisplayAlerts = False

            'Make sure something is there.
            If ExcelApp.WorksheetFunction.CountA(ExcelWs.Cells) = 0 Then
                'Abort routine, return empty matrix.
                Return Nothing
            End If

            'Does it start with RAWDATA'?
            Dim FirstItem As String = ExcelWs.Cells(1, 1).value

            ' Cells(1,1).Value is converted to String on assignment. An empty A1 gives Nothing and
            ' stops here, before the ToString below is reached.
            If String.IsNullOrEmpty(FirstItem) Then
                Dim sb1 As New StringBuilder
                sb1.Append(_RAWDATA).AppendLine(" is missing from the first cell.")
                MessageBox.Show(sb1.ToString, "Error Downloading from file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End If

            Dim CheckString As String = ExcelWs.Cells(1, 1).value.ToString
            If Not CheckString.Equals(_RAWDATA) Then
                Dim sb2 As New StringBuilder
                sb2.Append(_RAWDATA).AppendLine(" is missing from the first cell.")
                MessageBox.Show(sb2.ToString, "Error Downloading from file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End If

            'Is characters?
            _IsCharacters = False
            ' A2 must read exactly CHARACTER to select characters mode. _IsCharacters is cleared
            ' first so a mode from an earlier file does not carry over.
            If Not IsNothing(ExcelWs.Cells(2, 1).value) Then
                Dim CheckString2 As String = ExcelWs.Cells(2, 1).value.ToString
                If CheckString2.Equals(_CHARACTER) Then _IsCharacters = True
            End If

            ' The last-used cell sets the bounds of a block anchored at A1. Blank leading rows and
            ' columns are included and read as Nothing.
            Dim xlRange As Microsoft.Office.Interop.Excel.Range = ExcelWs.Cells.SpecialCells(Microsoft.Office.Interop.Excel.XlCellType.xlCellTypeLastCell)
            CountR = xlRange.Row
            CountC = xlRange.Column
            Runtime.InteropServices.Marshal.ReleaseComObject(xlRange)

            Dim xlRange2 As Microsoft.Office.Interop.Excel.Range = ExcelWs.Cells(1, 1).Resize(CountR, CountC)
            'Push cell information into list.
            Dim xlItems As Object(,) = xlRange2.Value()
            ' Each Range is released as soon as its values have been copied out.
            Runtime.InteropServices.Marshal.ReleaseComObject(xlRange2)

            Return xlItems

        Catch ex As Exception
            Dim sb As New StringBuilder
            sb.AppendLine(ex.Message)
            sb.AppendLine(ex.StackTrace)
            MessageBox.Show(sb.ToString(), "Error reading File", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing

        Finally
            'Clean up Excel to avoid memory leaks. Need to release each one in reverse order.
            releaseObject(ExcelWs)

            ' releaseObject sets its ByRef argument to Nothing, so Close and Quit must come before
            ' it. The worksheet is released without a null check, and any failure inside
            ' releaseObject is swallowed.
            If Not IsNothing(ExcelWb) Then
                ExcelWb.Close(False)
                releaseObject(ExcelWb)
            End If

            If Not IsNothing(ExcelApp) Then
                ExcelApp.Quit()
                releaseObject(ExcelApp)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Sets the caller's variable to Nothing whether or not the release succeeds, then forces a
    ''' collection so leftover runtime wrappers can be finalized.
    ''' </summary>
    Private Sub releaseObject(ByRef obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub


    'Show buttons being pressed.
    Private Sub btnCall_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnCall.MouseDown
        btnCall.Image = My.Resources.Clear_btn_down
    End Sub
    Private Sub btnCall_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCall.MouseLeave
        btnCall.Image = My.Resources.Clear_btn_up
    End Sub
    Private Sub btnCall_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnCall.MouseUp
        btnCall.Image = My.Resources.Clear_btn_up
    End Sub
    Private Sub btnQuery_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuery.MouseDown
        btnQuery.Image = My.Resources.Clear_btn_down
    End Sub
    Private Sub btnQuery_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnQuery.MouseLeave
        btnQuery.Image = My.Resources.Clear_btn_up
    End Sub
    Private Sub btnQuery_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuery.MouseUp
        btnQuery.Image = My.Resources.Clear_btn_up
    End Sub
    Private Sub btnReboot_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnReboot.MouseDown
        btnReboot.Image = My.Resources.Clear_btn_down
    End Sub
    Private Sub btnReboot_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReboot.MouseLeave
        btnReboot.Image = My.Resources.Clear_btn_up
    End Sub
    Private Sub btnReboot_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnReboot.MouseUp
        btnReboot.Image = My.Resources.Clear_btn_up
    End Sub
    Private Sub btnDownloadTextFile_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnDownloadTextFile.MouseDown
        btnDownloadTextFile.Image = My.Resources.Download_text_file_btn_down
    End Sub
    Private Sub btnDownloadTextFile_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDownloadTextFile.MouseLeave
        btnDownloadTextFile.Image = My.Resources.Download_text_file_btn_up
    End Sub
    Private Sub btnDownloadTextFile_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnDownloadTextFile.MouseUp
        btnDownloadTextFile.Image = My.Resources.Download_text_file_btn_up
    End Sub
    Private Sub btnDownloadExcel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnDownloadExcel.MouseDown
        btnDownloadExcel.Image = My.Resources.Download_text_file_btn_down
    End Sub
    Private Sub btnDownloadExcel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDownloadExcel.MouseLeave
        btnDownloadExcel.Image = My.Resources.Download_text_file_btn_up
    End Sub
    Private Sub btnDownloadExcel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnDownloadExcel.MouseUp
        btnDownloadExcel.Image = My.Resources.Download_text_file_btn_up
    End Sub
    Private Sub btnTerminate_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnTerminate.MouseDown
        btnTerminate.Image = My.Resources.Clear_btn_down
    End Sub
    Private Sub btnTerminate_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTerminate.MouseLeave
        btnTerminate.Image = My.Resources.Clear_btn_up
    End Sub
    Private Sub btnTerminate_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnTerminate.MouseUp
        btnTerminate.Image = My.Resources.Clear_btn_up
    End Sub


    'These are the events this class is delegating to the main form.
    Private Sub PublishLockControlsNow(ByVal Lock As Boolean)

        Dim e As New PublishLockControlsEventArgs
        e.Lock = Lock
        RaiseEvent PublishLockControls(Me, e)

    End Sub

    Private Sub ContinueDownloadNow(ByVal Download As Boolean, ByVal VerifyCommands As Boolean)

        Dim e As New ContinueDownloadEventArgs
        e.Download = Download
        e.VerifyCommands = VerifyCommands
        RaiseEvent ContinueDownload(Me, e)

    End Sub

#End Region


End Class
