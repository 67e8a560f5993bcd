' Provides a toolbar-style user control for choosing a serial port, baud rate and handshake,
' opening and closing the port, and showing its traffic through a MessageClass instance. OnLoad
' fills the drop-downs from stored user settings and the machine's port list, with the selection
' handlers detached while it does so. The settings are keyed by the control's Name, so each named
' instance keeps its own values. OpenPort resets the port, applies fixed line settings, opens it
' and starts a background thread. That thread polls for bytes, formats them as spaced hex and
' marshals them to the UI thread, where they are displayed and raised through PublishData.
' WriteBytes sends raw bytes and can echo them as hex, and errors while closing or writing show a
' message box and raise CloseProgram.
Imports System.ComponentModel
Imports System.Configuration
Imports System.IO.Ports
Imports System.Text

<DisplayName("Serial Port Manager"), _
Description("A serial port manager for communicating with LanreTix controllers."), _
ToolboxItem(True), _
ToolboxBitmap(GetType(SerialPortManager), "SerialPort.bmp")> _
Public Class SerialPortManager
    Inherits UserControl

    ''' <summary>
    ''' PortName returns this when the port drop-down shows no text.
    ''' </summary>
    Private Const _STARTINGPORT As String = "COM1"
    Private Const _STARTINGBAUDRATE As Integer = 4
    Private Const _IMPORT As String = "Import"
    Private Const _OPENPORT As String = "Click to open port."
    Private Const _CLOSEPORT As String = "Click to close port."
    Private Const _PORTOPEN As String = "Port Open"
    Private Const _PORTCLOSED As String = "Port Closed"
    ''' <summary>
    ''' Text and tooltip for the transmit toggle, swapped by its CheckedChanged handler.
    ''' </summary>
    Private Const _TransOffMsg As String = "Select to display transmitted image data."
    Private Const _TransOnMsg As String = "Transmitted image data is displayed."

    ''' <summary>
    ''' User-scoped settings. OnLoad sets SettingsKey to the control's Name before any value is
    ''' read, so each instance stores its own port index, baud value and first-run flag.
    ''' </summary>
    Protected PortSettings As New MySettings
    ''' <summary>
    ''' DisplayMessage sends all output through MC, which is assigned only in SetupRTB during
    ''' OnLoad, so messages depend on the control having loaded.
    ''' </summary>
    Protected WithEvents SP As New System.IO.Ports.SerialPort
    Protected WithEvents MC As MessageClass

    ''' <summary>
    ''' Normally holds the index of the selected rate in cbxBaudRate, so 2 is the third entry,
    ''' 57600. When the rate is locked, SetupBaudRate stores the rate itself here instead.
    ''' </summary>
    Protected CurrentBaudRate As Integer = 2
    ''' <summary>
    ''' PortIsOpen keeps the Read loop running, and RestReadThread set to True makes the loop wait
    ''' on ReadEWH instead of reading. Both fields are written on the UI thread and read on
    ''' ReadThread.
    ''' </summary>
    Private ReadThread As Threading.Thread
    Private ReadEWH As Threading.EventWaitHandle
    Private RestReadThread As Boolean
    Private PortIsOpen As Boolean

    Protected _BaudRateLock As Boolean = False
    Protected _BaudRateLockValue As BaudRates = BaudRates.BR57600
    ''' <summary>
    ''' Shared by all instances, so a FindAvailablePorts call in any instance replaces the array
    ''' that AvailablePorts returns for every instance.
    ''' </summary>
    Protected Shared _AvailablePorts As String()
    ''' <summary>
    ''' When True, the click and selection handlers return at once. Direct calls such as OpenPort or
    ''' the property setters still act.
    ''' </summary>
    Protected _LockControls As Boolean = False
    Private _TerminateDownload As Boolean = False
    Private _ShowTestControls As Boolean = False

    ''' <summary>
    ''' Read only by SetupBaudRate during OnLoad, so it has an effect only if set before the control
    ''' loads.
    ''' </summary>
    <Browsable(True), _
     Category("Serial Port Properties"), _
     Description("True: Locks the baud rate to the specified value. False: " & _
     "All baud rate values available")> _
    Public Property BaudRateLock() As Boolean
        Get
            Return _BaudRateLock
        End Get
        Set(ByVal value As Boolean)
            _BaudRateLock = value
        End Set
    End Property

    ''' <summary>
    ''' Used only when BaudRateLock is True, and like it read only at load time.
    ''' </summary>
    <Browsable(True), _
    Category("Serial Port Properties"), _
    Description("Specified value for baud rate lock.")> _
    Public Property BaudRateLockValue() As BaudRates
        Get
            Return _BaudRateLockValue
        End Get
        Set(ByVal value As BaudRates)
            _BaudRateLockValue = value
        End Set
    End Property

#Region " Serial Port Attributes "

    ''' <summary>
    ''' Writing while the port is open closes it, renames it and reopens it, so OpenPort reapplies
    ''' the rate from the drop-down and the default line settings.
    ''' </summary>
    <Browsable(True), _
     Category("Serial Port Properties"), _
     Description("Gets or sets the name of current serial port.")> _
    Public Property PortName() As String
        Get
            If cbxPorts.Text = String.Empty Then
                Return _STARTINGPORT
            Else
                Return cbxPorts.Text
            End If
        End Get
        Set(ByVal value As String)
            cbxPorts.Text = value
            If SP.IsOpen Then
                ClosePort()
                SP.PortName = cbxPorts.Text
                OpenPort()
            Else
                SP.PortName = cbxPorts.Text
            End If
        End Set
    End Property

    ''' <summary>
    ''' The handshake applied depends on the handshake drop-down as well as on value. Index 0 (Auto)
    ''' applies value, index 1 forces XOnXOff, index 2 forces None, and -1 (nothing selected) leaves
    ''' the port unchanged.
    ''' </summary>
    Public Property HandshakeCurrent() As Handshake
        Get
            Return SP.Handshake
        End Get
        Set(ByVal value As Handshake)
            Try
                Dim Shake As Integer = cbxHandshake.SelectedIndex
                Select Case Shake
                    Case Handshakes.NotSet
                        Exit Property
                    Case Handshakes.Auto
                        SP.Handshake = value
                    Case Handshakes.XOnXOff
                        SP.Handshake = Handshake.XOnXOff
                    Case Handshakes.None
                        SP.Handshake = Handshake.None
                End Select

                With New StringBuilder
                    .AppendLine()
                    .Append(SP.PortName).Append("'s Handshake is ").Append(SP.Handshake.ToString) _
                        .Append(" at ").Append(Date.Now).AppendLine()
                End With
            Catch ex As Exception
                ' A handshake the port refuses is shown, and the port keeps the one it had.
                DisplayMessage(ControlChars.CrLf & ex.Message & ControlChars.CrLf, MessageClass.MessageTypes.Error)
            End Try


        End Set
    End Property

    ''' <summary>
    ''' The getter falls back to "57600" when the drop-down is empty. Setting a rate while the port
    ''' is open closes the port, and the new rate applies at the next OpenPort.
    ''' </summary>
    <Browsable(True), _
    Category("Serial Port Properties"), _
    Description("Gets or sets the baud rate of current serial port.")> _
    Public Property BaudRate() As String
        Get
            If cbxBaudRate.Text = String.Empty Then
                Return "57600"
            Else
                Return cbxBaudRate.Text
            End If
        End Get
        Set(ByVal value As String)
            ' Only a string that matches a BaudRates value written as plain digits is accepted,
            ' such as "115200". Any other string, such as "115,200", leaves everything unchanged.
            For Each BR As Integer In [Enum].GetValues(GetType(BaudRates))
                If value = BR.ToString Then
                    cbxBaudRate.Text = value
                    If SP.IsOpen Then
                        ClosePort()
                        SP.BaudRate = cbxBaudRate.Text
                    Else
                        SP.BaudRate = cbxBaudRate.Text
                    End If
                    Exit For
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Tag is kept equal to Checked. WriteBytes reads Checked to decide whether ordinary outgoing
    ''' bytes and the trailing line break are shown.
    ''' </summary>
    <Browsable(True), _
    Category("Serial Port Properties"), _
    Description("Gets or sets if to display the transmitted data from the current serial port.")> _
    Public Property DisplayTransmittedData() As Boolean
        Get
            Return btnDisplayTransmitted.Checked
        End Get
        Set(ByVal value As Boolean)
            btnDisplayTransmitted.Checked = value
            btnDisplayTransmitted.Tag = btnDisplayTransmitted.Checked
        End Set
    End Property

    ''' <summary>
    ''' Returns the shared array itself, which stays Nothing until some instance has run
    ''' FindAvailablePorts.
    ''' </summary>
    <Browsable(True), _
     Category("Serial Port Properties"), _
     Description("List of available ports.")> _
    Public ReadOnly Property AvailablePorts() As String()
        Get
            Return _AvailablePorts
        End Get
    End Property

#End Region

    <Browsable(True), _
     Category("Serial Port Properties"), _
     Description("Lock the controls.")> _
    Public WriteOnly Property LockControls() As Boolean
        Set(ByVal value As Boolean)
            _LockControls = value
        End Set
    End Property

    <Browsable(True), _
     Category("Serial Port Properties"), _
     Description("Terminates the write procedure.")> _
    Public WriteOnly Property TerminateDownload() As Boolean
        Set(ByVal value As Boolean)
            _TerminateDownload = value
        End Set
    End Property

    ''' <summary>
    ''' Shows or hides the handshake separator, label and drop-down together. The property is
    ''' write-only, so the state can't be read back.
    ''' </summary>
    <Browsable(True), _
     Category("Serial Port Properties"), _
     Description("Shows test controls.")> _
    Public WriteOnly Property ShowTestControls() As Boolean
        Set(ByVal value As Boolean)
            If value Then
                tssepHandshake.Visible = True
                tslblHandshake.Visible = True
                cbxHandshake.Visible = True
            Else
                tssepHandshake.Visible = False
                tslblHandshake.Visible = False
                cbxHandshake.Visible = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Make a new SerialPortManager.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    <Browsable(True), _
     Description("Make a new SerialPortManager.")> _
    Public Sub New()

        InitializeComponent()

        ' Starts with transmitted data hidden and with Tag equal to Checked, the same pairing that
        ' the CheckedChanged handler keeps.
        With Me.btnDisplayTransmitted
            .CheckState = CheckState.Unchecked
            .Checked = False
            .Tag = .Checked
            .Image = My.Resources.Transmit_Icon_Slash
            .Text = _TransOffMsg
        End With
    End Sub

    ''' <summary>
    ''' Subclass this control.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' Sets up the form and gets the current settings.
    ''' </remarks>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' The key must be set before any setting is read, because otherwise every instance would
        ' read and write one shared store.
        PortSettings.SettingsKey = Me.Name


        ' SetupRTB runs first so MC exists before anything displays. UpdateFormInfo runs after the
        ' port and rate lists are filled so it can enable or disable them.
        SetupRTB()
        SetupBaudRate()
        FindAvailablePorts()
        UpdateFormInfo()
        SetupHandshake()

    End Sub

    ''' <summary>
    ''' Overridable so a subclass can build MC with its own display target. Every message passes
    ''' through MC, so an override must assign it.
    ''' </summary>
    Protected Overridable Sub SetupRTB()
        MC = New MessageClass(Nothing)
    End Sub

    ''' <summary>
    ''' Finds the stored baud rate and sets it to current.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub SetupBaudRate()

        ' Detached so filling and selecting the items doesn't run the handler, which would save
        ' settings and set the port rate while setup is still going on.
        RemoveHandler cbxBaudRate.SelectedIndexChanged, AddressOf cbxBaudRate_SelectedIndexChanged

        ' Unlocked: the list gets every BaudRates value in ascending order, from 9600 at index 0
        ' to 921600 at index 6, and the setting stores an index into that list.
        If Not _BaudRateLock Then
            For Each BR As Integer In [Enum].GetValues(GetType(BaudRates))
                cbxBaudRate.Items.Add(BR)
            Next

            Dim SBR As Integer = PortSettings.SelectedBaudRate

            ' On first run, index 2 (57600) is selected, saved, and the flag is cleared so later
            ' loads use the saved index.
            If PortSettings.FirstTime = FirstTimes.FirstTime Then
                PortSettings.FirstTime = FirstTimes.NotFirstTime
                CurrentBaudRate = 2
                cbxBaudRate.SelectedIndex = 2
                PortSettings.SelectedBaudRate = 2
                PortSettings.Save()
            Else
                CurrentBaudRate = SBR
                ' A saved index outside the list, such as 9 with seven entries, falls back to
                ' index 2 and is saved again.
                If SBR < cbxBaudRate.Items.Count And SBR >= 0 Then
                    cbxBaudRate.SelectedIndex = SBR
                Else
                    cbxBaudRate.SelectedIndex = 2
                    PortSettings.SelectedBaudRate = 2
                    PortSettings.Save()
                End If

            End If

        Else
            ' The enum value converts to the rate itself, such as 57600, and the list then holds
            ' only that rate.
            CurrentBaudRate = _BaudRateLockValue
            ' The list holds one item at index 0, while SelectedBaudRate receives the rate value,
            ' such as 57600, in the field that otherwise holds an index.
            cbxBaudRate.Items.Add(CurrentBaudRate)
            cbxBaudRate.SelectedIndex = 0
            PortSettings.SelectedBaudRate = CurrentBaudRate
            PortSettings.Save()
        End If

        ' Reattached only after the selection is in place, so later user choices are saved.
        AddHandler cbxBaudRate.SelectedIndexChanged, AddressOf cbxBaudRate_SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Updates the form dates about button images, colors, and text.
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Updates the form dates about button images, colors, and text.")> _
    Private Sub UpdateFormInfo()

        ' While the port is open, the port and rate drop-downs are disabled so neither changes
        ' under a live connection. The button's Checked state is what its click handler uses to
        ' choose between close and open.
        If SP.IsOpen Then
            btnOpenClosePort.ToolTipText = _CLOSEPORT
            btnOpenClosePort.Image = My.Resources.Port_Open_copy
            btnOpenClosePort.Checked = True
            btnOpenClosePort.Text = _PORTOPEN

            cbxPorts.Enabled = False
            cbxBaudRate.Enabled = False

        Else
            btnOpenClosePort.ToolTipText = _OPENPORT
            btnOpenClosePort.Image = My.Resources.Port_Closed_copy
            btnOpenClosePort.Checked = False
            btnOpenClosePort.Text = _PORTCLOSED
            cbxPorts.Enabled = True
            cbxBaudRate.Enabled = True

        End If


    End Sub

    ''' <summary>
    ''' Find Available Ports on the computer.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    <Description("Find Available Ports on the computer.")> _
    Private Sub FindAvailablePorts()

        ' Runs again each time the drop-down opens, so ports that appear later are listed. The
        ' saved setting is a position, so with ports COM1 and COM3 a saved 1 selects COM3.
        cbxPorts.Items.Clear()
        _AvailablePorts = IO.Ports.SerialPort.GetPortNames
        cbxPorts.Items.AddRange(_AvailablePorts)

        If _AvailablePorts.Count > 0 Then

            cbxPorts.ForeColor = Drawing.Color.Black

            ' Detached so restoring the saved selection doesn't save it again, which is why
            ' SP.PortName is set directly below.
            RemoveHandler cbxPorts.SelectedIndexChanged, AddressOf cbxPorts_SelectedIndexChanged

            Dim SavedPort As Integer = PortSettings.SelectedPort

            If SavedPort < cbxPorts.Items.Count And SavedPort >= 0 Then
                cbxPorts.SelectedIndex = SavedPort
            Else
                cbxPorts.SelectedIndex = 0
            End If

            SP.PortName = cbxPorts.Text

            AddHandler cbxPorts.SelectedIndexChanged, AddressOf cbxPorts_SelectedIndexChanged

        Else
            ' With no ports, the drop-down shows a red "None" and SP keeps its previous port name.
            cbxPorts.ForeColor = Drawing.Color.Red
            cbxPorts.Text = "None"
        End If


    End Sub

    Private Sub SetupHandshake()

        ' Items are added in the order Auto, XOnXOff, None so that indices 0 to 2 match the
        ' Handshakes values. Selecting Auto here doesn't run the handler, so the port's handshake
        ' is untouched.
        RemoveHandler cbxHandshake.SelectedIndexChanged, AddressOf cbxHandshake_SelectedIndexChanged
        cbxHandshake.Items.Add("Auto")
        cbxHandshake.Items.Add("XOnXOff")
        cbxHandshake.Items.Add("None")
        cbxHandshake.SelectedIndex = 0
        AddHandler cbxHandshake.SelectedIndexChanged, AddressOf cbxHandshake_SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Sets all the serial port attributes to the settings needed for the 
    ''' LanreTix controllers.
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Sets all the serial port attributes to the settings needed " & _
                 "for the LanreTix controllers.")> _
    Private Sub SetPortAttributesToDefault()

        ' OpenPort calls this after closing and before opening, so each open starts from these
        ' settings, including Handshake.None whatever the handshake drop-down shows. The buffer
        ' sizes can only be set while the port is closed, and this order keeps to that.
        SP.DtrEnable = False
        SP.Handshake = IO.Ports.Handshake.None
        SP.Parity = IO.Ports.Parity.None
        SP.ReadBufferSize = 18544
        ' A read or write waits without limit.
        SP.ReadTimeout = SerialPort.InfiniteTimeout
        SP.RtsEnable = False
        SP.StopBits = IO.Ports.StopBits.One
        SP.WriteBufferSize = 18544
        SP.WriteTimeout = SerialPort.InfiniteTimeout

    End Sub

    ''' <summary>
    ''' Besides answering, it writes an error line naming the port when the port is closed, so
    ''' callers can use it as a guard before writing.
    ''' </summary>
    <Description("Checks to see if the current port is open.")> _
    Public Function IsOpen() As Boolean

        If SP.IsOpen Then
            Return True

        Else
            Dim errmsg As StringBuilder = New StringBuilder(SP.PortName).Append(" is not open.").AppendLine
            DisplayMessage(errmsg.ToString, MessageClass.MessageTypes.Error)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Opens the current port.
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Opens the current port.")> _
    Public Sub OpenPort() 'Opens Port Command

        ' Calling this on an open port discards pending data both ways and reopens with the rate
        ' currently shown.
        Try
            If SP.IsOpen Then
                SP.DiscardInBuffer()
                SP.DiscardOutBuffer()
            End If

            ' RestReadThread is raised and PortIsOpen cleared before Close so that a reader from
            ' an earlier open stops reading while the port closes.
            RestReadThread = True
            SP.Close()
            PortIsOpen = False
            ' The rate is parsed from the drop-down each time. Non-numeric text throws into the
            ' catch below and leaves the port closed.
            SP.BaudRate = Integer.Parse(cbxBaudRate.Text)

            SetPortAttributesToDefault()

            SP.Open()
            PortIsOpen = True

            ' Manual-reset and created signalled, so ReadEWH.WaitOne in Read returns at once
            ' whenever RestReadThread is set, and the loop then rechecks both flags.
            ReadEWH = New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset)
            ReadEWH.Set()                       ' Sets event to true
            RestReadThread = False

            ReadThread = New Threading.Thread(AddressOf Read)
            ' A background thread, so it doesn't keep the process alive when the application
            ' exits.
            ReadThread.IsBackground = True
            ReadThread.Priority = Threading.ThreadPriority.Normal
            ReadThread.Start()

            With New StringBuilder
                .AppendLine()
                .Append(SP.PortName).Append(" at ").Append(SP.BaudRate) _
                    .Append(" opened at ").Append(Date.Now).AppendLine()

                DisplayMessage(.ToString, MessageClass.MessageTypes.Normal)
            End With

            UpdateFormInfo()

        Catch AppEx As UnauthorizedAccessException
            ' Open failures, such as a port held by another process, are only displayed. Unlike
            ' close and write failures, they don't raise CloseProgram.
            PortIsOpen = False
            With New StringBuilder
                .AppendLine(Replace(AppEx.Message, "The port", SP.PortName))
                .AppendLine(AppEx.StackTrace)
                DisplayMessage(.ToString, MessageClass.MessageTypes.Error)
            End With
        Catch ex As Exception
            PortIsOpen = False
            With New StringBuilder
                .AppendLine(Replace(ex.Message, "The port", SP.PortName))
                .AppendLine(ex.StackTrace)
                DisplayMessage(.ToString, MessageClass.MessageTypes.Error)
            End With
        End Try

    End Sub

    ''' <summary>
    ''' Closes the current port.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    <Description("Closes the current port.")> _
    Public Sub ClosePort() 'Close Port Command
        ' Does nothing when the port is already closed. PortIsOpen is cleared first so the
        ' reader's loop condition fails, and Join(0) returns at once instead of waiting for the
        ' thread.
        Try
            If SP.IsOpen Then

                PortIsOpen = False   ' Stops Reading
                ReadThread.Join(0)
                RestReadThread = True           ' Resets Reading Thread
                SP.DiscardInBuffer()
                SP.DiscardOutBuffer()

                ClosePortNow()

            End If
        Catch ex As Exception
            ' Any failure here goes through DisplayErrorMessage, which raises CloseProgram.
            DisplayErrorMessage(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Actually closes the port.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClosePortNow()

        ' Logs the port, rate and time of closing, then refreshes the button and drop-downs for
        ' the closed state.
        Try

            SP.Close()
            With New StringBuilder
                .AppendLine()
                .Append(SP.PortName).Append(" at ").Append(SP.BaudRate) _
                    .Append(" closed at ").Append(Date.Now).AppendLine()

                DisplayMessage(.ToString, MessageClass.MessageTypes.Normal)
            End With

            UpdateFormInfo()


        Catch ex As Exception
            DisplayErrorMessage(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Open or closes the current port. 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub btnOpenClosePort_Click(sender As Object, e As EventArgs) _
        Handles btnOpenClosePort.Click

        If _LockControls Then Exit Sub

        ' Checked was set by UpdateFormInfo to match SP.IsOpen, so it decides whether this click
        ' closes or opens.
        If btnOpenClosePort.Checked Then
            ClosePort()
        Else
            OpenPort()
        End If

    End Sub

    ''' <summary>
    ''' Updates available ports on the form.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub cbxPorts_DropDown(sender As Object, e As EventArgs) _
        Handles cbxPorts.DropDown

        ' Refreshes the list just before it opens.
        FindAvailablePorts()

    End Sub

    ''' <summary>
    ''' Selects a serial port on the control.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' Saves the setting.
    ''' </remarks>
    Private Sub cbxPorts_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cbxPorts.SelectedIndexChanged

        If _LockControls Then Exit Sub

        SP.PortName = cbxPorts.Text
        ' The index is saved, not the name, and FindAvailablePorts restores it by position on the
        ' next load.
        PortSettings.SelectedPort = cbxPorts.SelectedIndex
        PortSettings.Save()
        UpdateFormInfo()
    End Sub

    ''' <summary>
    ''' Select which baud rate to use.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cbxBaudRate_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cbxBaudRate.SelectedIndexChanged

        If _LockControls Then Exit Sub

        ' The port rate is set only when the index has changed. Because the drop-down is disabled
        ' while the port is open, this normally applies to a closed port.
        If CurrentBaudRate <> cbxBaudRate.SelectedIndex Then
            SP.BaudRate = CInt(cbxBaudRate.Text)
            UpdateFormInfo()
        End If

        ' The index is saved and becomes the current value whether or not the rate was changed.
        PortSettings.SelectedBaudRate = cbxBaudRate.SelectedIndex
        PortSettings.Save()
        CurrentBaudRate = cbxBaudRate.SelectedIndex

    End Sub

    Private Sub cbxHandshake_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbxHandshake.SelectedIndexChanged

        If _LockControls Then Exit Sub

        ' Choosing Auto leaves the handshake as it was, so Auto after XOnXOff keeps XOnXOff. The
        ' resulting handshake is logged in every case.
        Dim Shake As Integer = cbxHandshake.SelectedIndex
        Select Case Shake
            Case Handshakes.NotSet
            Case Handshakes.Auto
            Case Handshakes.XOnXOff
                SP.Handshake = Handshake.XOnXOff
            Case Handshakes.None
                SP.Handshake = Handshake.None
        End Select

        With New StringBuilder
            .AppendLine()
            .Append(SP.PortName).Append("'s Handshake is ").Append(SP.Handshake.ToString) _
                .Append(" at ").Append(Date.Now).AppendLine()

            DisplayMessage(.ToString, MessageClass.MessageTypes.Normal)
        End With
    End Sub

    Private Sub btnDisplayTransmitted_CheckedChanged(sender As Object, e As EventArgs) Handles btnDisplayTransmitted.CheckedChanged

        ' Checked shows no icon and the "displayed" text, while unchecked restores the slashed
        ' icon and the "select" text.
        With btnDisplayTransmitted
            .Tag = .Checked
            If .Tag.Equals(True) Then
                .Image = Nothing
                .Text = _TransOnMsg
                .ToolTipText = _TransOnMsg
            Else
                .Image = My.Resources.Transmit_Icon_Slash
                .Text = _TransOffMsg
                .ToolTipText = _TransOffMsg
            End If

        End With


    End Sub

#Region "Display Incoming Data"

    ''' <summary>
    ''' Public so a host can write to the same display. It depends on MC having been created by
    ''' SetupRTB.
    ''' </summary>
    Public Sub DisplayMessage(Text As String, Type As MessageClass.MessageTypes)

        MC.DisplayMessage(Text, Type)

    End Sub

#End Region

#Region "Read and Write"

    ''' <summary>
    ''' Used to marshal received data from ReadThread onto the UI thread.
    ''' </summary>
    Private Delegate Sub DelegateReadData(InComingData As String)
    ''' <summary>
    ''' Runs on ReadThread until PortIsOpen goes False. Each pass takes whatever bytes are waiting
    ''' at that moment, so one pass can deliver part of a message or several messages at once.
    ''' </summary>
    Private Sub Read()

        While PortIsOpen

            If RestReadThread Then
                ReadEWH.WaitOne()
            Else

                ' ClosePort and OpenPort set one of the two flags before closing the port and do not
                ' wait for this thread, so the port may close during a pass. The error that follows
                ' then only ends the pass.
                Try
                    Dim BytesInBuffer As Integer = SP.BytesToRead

                    If BytesInBuffer > 0 Then
                        Dim InBuffer(BytesInBuffer - 1) As Byte
                        SP.Read(InBuffer, 0, BytesInBuffer)

                        ' BitConverter gives "0A-FF" for bytes 10 and 255, and the replace turns
                        ' it into "0A FF".
                        Dim Data As String = BitConverter.ToString(InBuffer).Replace("-"c, " "c)

                        DelegateReadDataNow(Data)

                    End If
                Catch ex As Exception When RestReadThread OrElse Not PortIsOpen
                End Try

            End If

        End While

    End Sub

    Private Sub DelegateReadDataNow(InComingData As String)

        ' Invoke blocks the reader until the UI thread has displayed and published the data. As a
        ' result, PublishData handlers run on the UI thread, and no new read happens while they
        ' run.
        If InvokeRequired Then
            Dim Method As New DelegateReadData(AddressOf DelegateReadDataNow)
            Invoke(Method, New Object() {InComingData})
        Else

            ' Skips work once the control is disposed, because displaying would touch disposed
            ' controls.
            If IsDisposed Then Exit Sub

            DisplayMessage(InComingData & " ", MessageClass.MessageTypes.Incoming)

            ' Send data to subscribers.
            PublishDataNow(InComingData)

        End If

    End Sub

    ''' <summary>
    ''' Writes data out to the serial port.
    ''' </summary>
    ''' <param name="OutgoingData"></param>
    ''' <remarks></remarks>
    Public Sub WriteBytes(OutgoingData() As Byte, Command As Boolean)

        ' A command write always starts on a new line and echoes its bytes as hex. Other writes
        ' are echoed only when transmitted display is on. The message type also selects how the
        ' trailing line break is shown.
        Try

            Dim Message As MessageClass.MessageTypes

            If Command Then
                Message = MessageClass.MessageTypes.Command
                DisplayMessage(vbCrLf, Message)
                SP.Write(OutgoingData, 0, OutgoingData.Count)
                SendDataToDisplayNow(OutgoingData)
            Else
                Message = MessageClass.MessageTypes.Outgoing
                SP.Write(OutgoingData, 0, OutgoingData.Count)

                If btnDisplayTransmitted.Checked Then
                    SendDataToDisplayNow(OutgoingData)
                End If
            End If

            ' A command is always echoed, but its closing line break appears only when
            ' transmitted display is on.
            If btnDisplayTransmitted.Checked Then
                DisplayMessage(vbCrLf, Message)
            End If

        Catch ex As Exception
            ' Write failures, including writing to a closed port, go to DisplayErrorMessage and
            ' raise CloseProgram.
            DisplayErrorMessage(ex)

        Finally
        End Try

    End Sub

#End Region

#Region "Utilities"

    Private Delegate Sub SendDataToDisplay(OutgoingData() As Byte)
    ''' <summary>
    ''' Each byte is sent to the display as its own Outgoing message. When called off the UI thread,
    ''' it re-invokes itself through the delegate.
    ''' </summary>
    Private Sub SendDataToDisplayNow(OutgoingData() As Byte)

        If InvokeRequired Then
            Dim Method As New SendDataToDisplay(AddressOf SendDataToDisplayNow)
            Invoke(Method, New Object() {OutgoingData})

        Else

            If IsDisposed Then Exit Sub

            Dim OutgoingMessage As String = String.Empty
            ' Each byte becomes two uppercase hex digits and a space, so 10 gives "0A ".
            For i As Integer = 0 To OutgoingData.GetUpperBound(0)
                OutgoingMessage = Convert.ToString(OutgoingData(i), 16) _
                    .ToUpper.PadLeft(2, "0"c) _
                    .PadRight(3, " "c)

                DisplayMessage(OutgoingMessage, MessageClass.MessageTypes.Outgoing)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Logs the message and stack trace, shows the same text plus "Closing program now." in a
    ''' message box, and raises CloseProgram with True. The control doesn't end the program itself,
    ''' and a host decides whether to close when it handles the event.
    ''' </summary>
    Private Sub DisplayErrorMessage(ex As Exception)

        With New StringBuilder()
            .AppendLine().AppendLine(ex.Message)
            .AppendLine(ex.StackTrace)
            DisplayMessage(.ToString, MessageClass.MessageTypes.Error)

            .Append("Closing program now.")
            MessageBox.Show(.ToString, "Error with " & SP.PortName, _
                            MessageBoxButtons.OK, MessageBoxIcon.Hand)

            CloseProgramNow(True)
        End With

    End Sub

    ''' <summary>
    ''' Removes spaces and parses each pair of hex digits into one byte, so "0A FF" gives bytes 10
    ''' and 255. An odd digit count or a non-hex pair returns Nothing.
    ''' </summary>
    Protected Function Hex2Ascii(hexNum As String) As Byte()

        hexNum = hexNum.Replace(" ", String.Empty)
        Dim pos As String = String.Empty
        Dim bytes As Byte()
        If (hexNum.Length Mod 2 = 0) = True Then
            Dim bytelist As New List(Of Byte)
            Try
                For x As Integer = 0 To hexNum.Length - 1 Step 2
                    pos = hexNum.Substring(x, 2)
                    bytelist.Add(Convert.ToByte(pos, 16))
                Next
                bytes = bytelist.ToArray
            Catch fo_ex As FormatException
                bytes = Nothing
            Catch ex As Exception
                bytes = Nothing
            End Try
        Else
            bytes = Nothing
        End If
        Return bytes
    End Function

    ''' <summary>
    ''' Each pair of hex digits becomes the character with that code, then the result is uppercased,
    ''' so "41 62" gives "AB". An odd digit count shows a box and returns Nothing, and a non-hex
    ''' pair throws to the caller.
    ''' </summary>
    Protected Function Hex2Ascii2(HexString As String) As String

        HexString = HexString.Replace(" ", String.Empty)
        If (HexString.Length Mod 2) = 0 Then
            Dim sHex As String
            Dim sResults As New StringBuilder(HexString.Length \ 2 + 1)
            For i As Integer = 0 To HexString.Length - 1 Step 2
                sHex = Convert.ToChar(Convert.ToInt32((HexString.Substring(i, 2)), 16)).ToString
                sResults.Append(sHex)
            Next
            Return sResults.ToString.ToUpper

        Else
            With New StringBuilder("Invalid Hex format.").AppendLine()
                MessageBox.Show(.ToString, "Invalid Hex format", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Return Nothing
            End With
        End If

    End Function

    ''' <summary>
    ''' Encodes as ASCII, so characters outside it become "?" (3F), then formats each byte like the
    ''' display. For example, "Ab" gives "41 62 " with a trailing space, and the capacity allows
    ''' three characters per byte.
    ''' </summary>
    Protected Friend Function Ascii2Hex(byteNums As String) As String

        Dim results As New StringBuilder(byteNums.Length * 3)
        Dim numBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(byteNums)

        For x As Integer = 0 To numBytes.Length - 1
            results.Append(numBytes(x).ToString("x").ToUpper().PadLeft(2, "0"c).PadRight(3, " "c))
        Next

        Return results.ToString()

    End Function

#End Region

#Region "Data Publisher"

    ''' <summary>
    ''' Raised on the UI thread with the spaced hex string of each batch that Read receives.
    ''' </summary>
    Public Event PublishData(sender As Object, e As ReceivedDataEventArgs)
    Private Sub PublishDataNow(ReceivedData As String)

        Dim args As New ReceivedDataEventArgs
        args.ReceivedData = ReceivedData

        RaiseEvent PublishData(Me, args)

    End Sub

#End Region

#Region "Close Program"

    ''' <summary>
    ''' Raised only from DisplayErrorMessage, always with TimeToCloseProgram True.
    ''' </summary>
    Public Event CloseProgram(sender As Object, e As CloseProgramEventArgs)
    Private Sub CloseProgramNow(TimeToCloseProgram As Boolean)

        Dim args As New CloseProgramEventArgs
        args.TimeToCloseProgram = TimeToCloseProgram

        RaiseEvent CloseProgram(Me, args)

    End Sub

#End Region

    ''' <summary>
    ''' Each property reads or writes a named value in the user settings store under the key that
    ''' OnLoad assigns.
    ''' </summary>
    Protected Class MySettings
        Inherits ApplicationSettingsBase

        <UserScopedSetting()> _
         Public Property SelectedPort() As Integer
            Get
                Return CInt(Me("SelectedPort"))
            End Get
            Set(ByVal value As Integer)
                Me("SelectedPort") = value
            End Set
        End Property

        <UserScopedSetting()> _
        Public Property SelectedBaudRate() As Integer
            Get
                Return CInt(Me("SelectedBaudRate"))
            End Get
            Set(ByVal value As Integer)
                Me("SelectedBaudRate") = value
            End Set
        End Property

        ''' <summary>
        ''' Only exposes the base key, and values saved under different keys are stored apart.
        ''' </summary>
        Public Shadows Property SettingsKey As String
            Get
                Return MyBase.SettingsKey
            End Get
            Set(ByVal value As String)
                MyBase.SettingsKey = value
            End Set
        End Property


        <UserScopedSetting()> _
        Public Property FirstTime As FirstTimes
            Get
                Return CType(Me("FirstTime"), FirstTimes)
            End Get
            Set(ByVal value As FirstTimes)
                Me("FirstTime") = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' FirstTime is 0 and NotFirstTime is 1, and SetupBaudRate moves the flag to NotFirstTime once.
    ''' </summary>
    Protected Enum FirstTimes
        FirstTime
        NotFirstTime
    End Enum

    ''' <summary>
    ''' Values match the handshake drop-down's indices, and NotSet equals the -1 that SelectedIndex
    ''' has when nothing is selected.
    ''' </summary>
    Protected Enum Handshakes
        NotSet = -1
        Auto
        XOnXOff
        None
    End Enum

    ''' <summary>
    ''' Each value is the rate itself, and the ascending order gives the list indices 0 to 6 that
    ''' SelectedBaudRate stores when the rate isn't locked.
    ''' </summary>
    Public Enum BaudRates
        BR9600 = 9600
        BR19200 = 19200
        BR57600 = 57600
        BR115200 = 115200
        BR230400 = 230400
        BR460800 = 460800
        BR921600 = 921600

    End Enum

End Class
