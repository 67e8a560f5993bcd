Imports System.Diagnostics
Imports System.IO

' Test helpers: the program's MainForm driven through its public Controls and Items collections, a
' serial line that socat joins to a peer (the controller stand-in or a short shell script), and
' modal dialogs answered by the test itself.

<Assembly: Apartment(Threading.ApartmentState.STA)>
<Assembly: NonParallelizable>

Friend Module Harness

    Friend ReadOnly Here As String = Path.GetDirectoryName(GetType(Harness).Assembly.Location)

    ''' <summary>
    ''' Pumps messages until the condition holds or the time is up, and gives the condition.
    ''' </summary>
    Friend Function PumpUntil(Condition As Func(Of Boolean), Optional Milliseconds As Integer = 3000) As Boolean
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If Condition() Then Return True
            Threading.Thread.Sleep(5)
        Loop While Watch.ElapsedMilliseconds < Milliseconds
        Return Condition()
    End Function

    Friend Sub Pump(Milliseconds As Integer)
        PumpUntil(Function() False, Milliseconds)
    End Sub

    Friend Function NewFile(ParamArray Lines() As String) As String
        Dim FileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllLines(FileName, Lines)
        Return FileName
    End Function

End Module

''' <summary>
''' A pseudo-terminal at /dev/ttyUSB7n, where SerialPort.GetPortNames finds it, joined by socat to a
''' peer that reads what the program writes and answers it. What the peer logs is in Received.
''' </summary>
Friend Class Line
    Implements IDisposable

    Private Shared Number As Integer = 70
    Public ReadOnly PortName As String = "/dev/ttyUSB" & Threading.Interlocked.Increment(Number)
    Private ReadOnly LogFile As String = Path.GetTempFileName()
    Private ReadOnly Socat As Process

    ''' <summary>
    ''' With no script the peer is the controller stand-in. A script is a shell command whose
    ''' standard input and output are the line; it may write what it reads to $LOG.
    ''' </summary>
    Public Sub New(Optional Script As String = Nothing)
        Dim StandIn As Boolean = Script Is Nothing
        If StandIn Then Script = "mono '" & Path.Combine(Here, "ControllerStandIn.exe") & "' 2>>$LOG"
        Dim ScriptFile As String = Path.GetTempFileName()
        File.WriteAllText(ScriptFile, Script)
        Dim Info As New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & PortName & " EXEC:""sh " & ScriptFile & """") With {.UseShellExecute = False}
        Info.EnvironmentVariables("LOG") = LogFile
        Socat = Process.Start(Info)
        PumpUntil(Function() File.Exists(PortName))
        ' Mono takes a moment to start the stand-in, longer than the program waits for a call's answer.
        If StandIn Then Threading.Thread.Sleep(1000)
    End Sub

    ''' <summary>
    ''' Reads one write from the program; an answer follows it with printf.
    ''' </summary>
    Public Const ReadOne As String = "dd bs=4096 count=1 status=none >/dev/null; "

    Public ReadOnly Property Received As String
        Get
            Return File.ReadAllText(LogFile)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Socat.HasExited Then Socat.Kill()
        Socat.WaitForExit()
        ' Kill is SIGKILL, so socat leaves its link behind.
        File.Delete(PortName)
    End Sub
End Class

''' <summary>
''' A MainForm as the program starts it, shown, with its SerialPortMaster given a new Name unless a
''' test reloads one by its Name.
''' </summary>
Friend Class Master
    Implements IDisposable

    Public ReadOnly Form As New MainForm
    Public ReadOnly Control As SerialPortMaster = CType(Form.Controls(0), SerialPortMaster)

    ''' <summary>
    ''' Without a Name the control starts from no saved settings: Mono's settings provider ignores
    ''' SettingsKey, so every name shares the test domain's settings file, which is removed first.
    ''' </summary>
    Public Sub New(Optional Name As String = Nothing, Optional Setup As Action(Of SerialPortMaster) = Nothing)
        Dim Folder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If Name Is Nothing AndAlso Directory.Exists(Folder) Then
            For Each Saved As String In Directory.GetFiles(Folder, "user.config", SearchOption.AllDirectories)
                If Saved.Contains("/domain-") Then File.Delete(Saved)
            Next
        End If
        Control.Name = If(Name, Guid.NewGuid().ToString("N"))
        If Setup IsNot Nothing Then Setup(Control)
        Form.Show()
        Pump(50)
    End Sub

    Public Function Item(Name As String) As ToolStripItem
        Return Control.Controls.OfType(Of ToolStrip)().Select(Function(Strip) Strip.Items(Name)).First(Function(Found) Found IsNot Nothing)
    End Function

    Public Function Combo(Name As String) As ToolStripComboBox
        Return CType(Item(Name), ToolStripComboBox)
    End Function

    Public Sub Click(Name As String)
        Item(Name).PerformClick()
    End Sub

    Public ReadOnly Property Display As RichTextBox
        Get
            Return CType(Control.Controls("rtbMsgDisplay"), RichTextBox)
        End Get
    End Property

    Public Function Shows(Text As String, Optional Milliseconds As Integer = 3000) As Boolean
        Return PumpUntil(Function() Display.Text.Contains(Text), Milliseconds)
    End Function

    Public Sub Open(Line As Line)
        Control.PortName = Line.PortName
        Click("btnOpenClosePort")
        Assert.That(Shows(" opened at "), Display.Text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then
            Control.ClosePort()
            Form.Close()
        End If
        Form.Dispose()
    End Sub
End Class

''' <summary>
''' Answers modal dialogs in turn as they open: a String answer is a file name for a file dialog,
''' a DialogResult the button of a message box. Seen holds each dialog's title and message.
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly Answers As Queue(Of Object)
    Private WithEvents Timer As New Timer With {.Interval = 50}

    Public Sub New(ParamArray Answers() As Object)
        Me.Answers = New Queue(Of Object)(Answers)
        Timer.Start()
    End Sub

    Private Sub Answer() Handles Timer.Tick
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(Open) Open.Modal AndAlso Open.Visible).ToList()
            Dim Message As Reflection.FieldInfo = Dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Seen.Add(Dialog.Text & ": " & If(Message?.GetValue(Dialog), ""))
            Dim Reply As Object = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.Cancel)
            If TypeOf Reply Is String Then
                Dialog.Controls.OfType(Of ComboBox)().Last(Function(Box) Box.GetType() Is GetType(ComboBox) AndAlso Box.DropDownStyle = ComboBoxStyle.DropDown).Text = CStr(Reply)
                Dialog.Controls.OfType(Of Button)().First(Function(Button) Button.Text = "Open").PerformClick()
            Else
                Dialog.DialogResult = CType(Reply, DialogResult)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Timer.Dispose()
    End Sub
End Class
