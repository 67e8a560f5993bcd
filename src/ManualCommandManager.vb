' Provides a serial-port control where the user types commands in a combo box and sends them
' through the inherited port manager. Clicking Send adds new text to a history of at most nine
' entries, saves that history in user-scoped settings, and passes the text to SendManualCommand.
' SendManualCommand turns text into bytes either through Hex2Ascii or, after stripping spaces and
' tabs, as UTF-8. A failed hex conversion is shown as a warning and announced through
' GotBadCommand instead of being written. On load the saved history refills the combo box, whose
' width tracks the tool strip on construction and resize.
Option Strict On

Imports System.Configuration
Imports System.Text

Imports System.Drawing

<System.ComponentModel.DisplayName("Manual Command Manager"), _
 System.ComponentModel.Description("A manager for sending manual commands to the Serial Port Manager."), _
System.ComponentModel.ToolboxItem(True), _
 ToolboxBitmap(GetType(ManualCommandManager), "SerialPort.bmp")> _
Partial Public Class ManualCommandManager
    Inherits SerialPortManager

    ''' <summary>
    ''' Read in OnLoad and rewritten for each new command; its getter falls back to a one-item
    ''' default, so a first run still loads one entry.
    ''' </summary>
    Protected ManualSettings As MySettingsManual = New MySettingsManual

    Public Event GotBadCommand(ByVal sender As Object, ByVal e As BadCommandEventArgs)

    Public Sub New()
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        cbxManualCommand.Width = tsManualCommand.Width - btnSend.Width - btnClear.Width - 10
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        If Not IsNothing(ManualSettings.ManualCommands(0)) Then
            cbxManualCommand.Items.AddRange(ManualSettings.ManualCommands)
            ' Selecting the last item puts the newest saved command in the text box.
            cbxManualCommand.SelectedIndex = cbxManualCommand.Items.Count - 1
        End If
    End Sub
#Region "Send Manual Command"
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        ' Locked controls or a closed port make Send do nothing, so the history is not touched
        ' either.
        If _LockControls Then Exit Sub
        If Not IsOpen() Then Exit Sub
        If Not cbxManualCommand.Items.Contains(cbxManualCommand.Text) Then 'add string to list if it doesn't already exist in Items.
            ' Drops the oldest entry first, so the list never exceeds nine. The typed text is kept
            ' first, since Mono's combo box takes the selected item's text when an item is removed.
            Dim NewCommand As String = cbxManualCommand.Text
            If cbxManualCommand.Items.Count >= 9 Then cbxManualCommand.Items.RemoveAt(0)
            cbxManualCommand.Items.Add(NewCommand)
            cbxManualCommand.SelectedIndex = cbxManualCommand.Items.Count - 1
            ' The saved history is the list as it now stands, so the oldest entry leaves it too.
            ManualSettings.ManualCommands = cbxManualCommand.Items.Cast(Of String).ToArray
            ManualSettings.Save()
        End If
        ' Text already in the list skips only the history update; it is still sent, and always as
        ' hex.
        SendManualCommand(cbxManualCommand.Text, False)
    End Sub
    Public Sub SendManualCommand(ByVal aCommand As String, ByVal Characters As Boolean)
        ' Empty text returns before conversion, so neither a warning nor an event follows.
        If aCommand = String.Empty Then Exit Sub
        Dim bytCmd() As Byte
        If Characters = False Then
            bytCmd = Hex2Ascii(aCommand)
        Else
            aCommand = aCommand.Replace(" ", "")
            aCommand = aCommand.Replace(ControlChars.Tab, "")
            bytCmd = System.Text.Encoding.UTF8.GetBytes(aCommand)
        End If
        ' A Nothing result from Hex2Ascii counts as bad hex: the text is echoed in a warning,
        ' GotBadCommand fires and nothing is written.
        If IsNothing(bytCmd) Then
            Dim sb As New StringBuilder
            With sb
                .AppendLine()
                .Append("Command: ").Append(ControlChars.Quote).Append(aCommand). _
                    Append(ControlChars.Quote).AppendLine(" is not in proper Hex format. Command not transmitted.")
            End With
            DisplayMessage(sb.ToString, MessageClass.MessageTypes.Warning)
            GotBadCommandNow(True)
        Else
            WriteBytes(bytCmd, True)
        End If
    End Sub

    Private Sub cbxManualCommand_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cbxManualCommand.KeyPress
        If _LockControls Then Exit Sub
        ' Typed letters are uppercased as they enter the box, so "0a ff" appears as "0A FF".
        e.KeyChar = Char.ToUpper(e.KeyChar)
    End Sub

    Private Sub btnClear_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnClear.MouseDown
        btnClear.Image = My.Resources.Clear_btn_down
    End Sub

    Private Sub btnClear_MouseUp() Handles btnClear.MouseUp, btnClear.MouseLeave
        btnClear.Image = My.Resources.Clear_btn_up
    End Sub

    Private Sub btnSend_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnSend.MouseDown
        btnSend.Image = My.Resources.Send_Manual_btn_down
    End Sub

    Private Sub btnSend_MouseUp() Handles btnSend.MouseUp, btnSend.MouseLeave
        btnSend.Image = My.Resources.Send_Manual_btn_up
    End Sub
#End Region

    ''' <summary>
    ''' Repeats the constructor's width formula so the combo box fills what the two buttons leave of
    ''' the tool strip.
    ''' </summary>
    Protected Friend Sub HandlesResize() Handles Me.Resize
        cbxManualCommand.Width = tsManualCommand.Width - btnSend.Width - btnClear.Width - 10
    End Sub

    ''' <summary>
    ''' The shown caller always passes True.
    ''' </summary>
    Private Sub GotBadCommandNow(ByVal BadCommand As Boolean)
        Dim e As New BadCommandEventArgs
        e.BadCommand = BadCommand
        RaiseEvent GotBadCommand(Me, e)
    End Sub

    Protected Class MySettingsManual
        Inherits SerialPortManager.MySettings

        <UserScopedSetting()> _
        Public Property ManualCommands() As String()
            Get
                If IsNothing(Me("ManualCommands")) Then
                    Dim defaultCommands() As String = {"01"}
                    Return defaultCommands
                Else
                    Return CType(Me("ManualCommands"), String())
                End If
            End Get
            Set(ByVal value As String())
                Me("ManualCommands") = value
            End Set
        End Property
    End Class

End Class

''' <summary>
''' Carries one flag telling GotBadCommand handlers whether the command was rejected.
''' </summary>
Public Class BadCommandEventArgs
    Inherits EventArgs

    Private _BadCommand As Boolean
    Public Property BadCommand() As Boolean
        Get
            Return _BadCommand
        End Get
        Set(ByVal value As Boolean)
            _BadCommand = value
        End Set
    End Property
End Class
