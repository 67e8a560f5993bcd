' Provides a toolbar control, derived from SerialPortManager, where the user types a hexadecimal
' command into a combo box and sends it to the port. Sending checks the text, writes it through
' WriteToPort, reports the outcome with the GotBadCommand event, and stores the sent text as the
' last entry of a user-scoped string array. OnLoad fills the combo box from that array and selects
' its last entry, so the most recently sent command shows again. Clear empties the box and blanks
' the stored entries after the first.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Design
Imports System.ComponentModel


<DisplayName("Manual Command Manager"), Description("A manager for sending manual commands to the Serial Port Manager."), ToolboxBitmap(GetType(ManualCommandManagerAsync), "SerialPort.bmp")> <ToolboxItem(True)>
Partial Public Class ManualCommandManagerAsync
    Inherits SerialPortManager

#Region " Form Properties "

    ''' <summary>
    ''' User-scoped settings that hold the command history as a string array, extending the base
    ''' manager's settings.
    ''' </summary>
    Protected Class MySettingsManual
        Inherits SerialPortManager.MySettings

        <Global.System.Configuration.UserScopedSettingAttribute()> _
        Public Property ManualCommands() As String()
            Get
                ' When nothing is stored yet, a one-element list holding "01" is returned instead
                ' of Nothing, so callers can index both element 0 and the last element.
                If IsNothing(Me("ManualCommands")) Then
                    Dim manualCommandsDefault(0) As String
                    manualCommandsDefault(0) = "01"
                    Return manualCommandsDefault
                Else
                    Return CType(Me("ManualCommands"), String())
                End If
            End Get
            Set(ByVal value As String())
                Me("ManualCommands") = value
            End Set
        End Property

    End Class

#End Region

    ''' <summary>
    ''' Changes reach storage only when Save is called on this object.
    ''' </summary>
    Protected ManualSettings As New MySettingsManual

#Region " Object Events for Manual Command Manager "

#Region " General Methods for Manual Command Manager "

#End Region

#Region " Constructors for Manual Command Manager "

    ''' <summary>
    ''' Sizes the combo box to fill the toolstrip minus both buttons and a 10-pixel margin;
    ''' HandlesResize repeats this on every resize.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.cbxManualCommand.Width = Me.tsManualCommand.Width - Me.btnSend.Width - Me.btnClear.Width - 10

    End Sub

#End Region

#Region " Destructors for Manual Command Manager "

#End Region

#Region " Methods for Manual Command Manager "

#End Region

#Region " Properties for Manual Command Manager "

#End Region

#Region " Functions for Manual Command Manager "

#End Region

#Region " Subroutines for Manual Command Manager "

#End Region

#End Region

#Region " Control Events for Manual Command Manager "

#Region " General Control Events for Manual Command Manager "

#End Region

#Region " Control Events for Manual Command Manager "

    ''' <summary>
    ''' Raised with BadCommand True when the text is rejected and with False after a successful
    ''' write, so a listener can also clear an earlier error state.
    ''' </summary>
    Event GotBadCommand(ByVal sender As Object, ByVal e As BadCommandEventArgs)

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Stored {"01","A0"} fills the box with both entries and selects "A0", the last one, which
        ' is where SendManualCommand writes each sent command.
        If Not IsNothing(ManualSettings.ManualCommands(0)) Then
            Me.cbxManualCommand.Items.AddRange(ManualSettings.ManualCommands)
            Me.cbxManualCommand.SelectedIndex = Me.cbxManualCommand.Items.Count - 1
        End If
    End Sub

    Private Sub btnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Me.cbxManualCommand.Text = String.Empty

        Me.cbxManualCommand.Items.Clear()

        ' Starts at index 1, so element 0 is kept; stored {"01","A0","FF"} becomes {"01","",""}
        ' and the array keeps its length.
        For i As Integer = 1 To ManualSettings.ManualCommands.Count - 1
            ManualSettings.ManualCommands(i) = String.Empty
        Next

        ManualSettings.Save()

    End Sub

    ''' <summary>
    ''' Sends the box text in hex mode; the handler is Async Sub because event handlers return
    ''' nothing.
    ''' </summary>
    Private Async Sub btnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSend.Click

        If Not IsNothing(sender) Then
            Await SendManualCommand(Me.cbxManualCommand.Text, False)
        End If

    End Sub

    Async Function SendManualCommand(ByVal aCommand As String, ByVal Characters As Boolean) As Task

        Dim aChar As Char
        Dim aString As String = String.Empty

        aString = aCommand

        ' In hex mode every character must be 0-9, A-F or a-f; "0A1F" passes, while "0G" or "01
        ' 02" (space) raises GotBadCommand with True and returns before anything is written or
        ' saved.
        If Not Characters Then
            'strip non hexadecimal characters
            For Each aChar In aString
                If (aChar >= Convert.ToChar("0") AndAlso aChar <= Convert.ToChar("9")) OrElse (aChar >= Convert.ToChar("A") AndAlso aChar <= Convert.ToChar("F")) OrElse (aChar >= Convert.ToChar("a") AndAlso aChar <= Convert.ToChar("f")) Then
                    'Do nothing, continue
                Else
                    'stop and exit
                    GotBadCommandNow(True)

                    Exit Function
                End If
            Next
        End If

        ' Character mode skips the validation above and passes the string through unchanged.
        If Characters Then
            Await WriteToPort(aString, Characters)
        Else
            Await WriteToPort(aString, Characters, True)
        End If

        GotBadCommandNow(False)

        ' Only the last entry is overwritten, so the stored list keeps its length. The list is
        ' written back, so the default list is stored too.
        Dim savedCommands() As String = ManualSettings.ManualCommands
        savedCommands(savedCommands.Count - 1) = aString
        ManualSettings.ManualCommands = savedCommands

        ManualSettings.Save()

    End Function

    Private Sub cbxManualCommand_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cbxManualCommand.KeyPress
        ' Typed characters are uppercased so hex input shows in capitals; while controls are
        ' locked the key is left as typed.
        If _LockControls Then
            'do nothing if we are locking the form
        Else
            e.KeyChar = Char.ToUpper(e.KeyChar)
        End If

    End Sub

    Private Sub btnClear_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnClear.MouseDown
        Me.btnClear.Image = My.Resources.Clear_btn_down

    End Sub

    ''' <summary>
    ''' MouseLeave also restores the up image, so the button is not left drawn as pressed if the
    ''' pointer leaves while the button is held.
    ''' </summary>
    Private Sub btnClear_MouseUp() Handles btnClear.MouseUp, btnClear.MouseLeave
        Me.btnClear.Image = My.Resources.Clear_btn_up

    End Sub

    Private Sub btnSend_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnSend.MouseDown
        Me.btnSend.Image = My.Resources.Send_Manual_btn_down

    End Sub

    ''' <summary>
    ''' Same pressed and released image swap as the Clear button, including on MouseLeave.
    ''' </summary>
    Private Sub btnSend_MouseUp() Handles btnSend.MouseUp, btnSend.MouseLeave
        Me.btnSend.Image = My.Resources.Send_Manual_btn_up

    End Sub

    Protected Friend Sub HandlesResize() Handles Me.Resize
        Me.cbxManualCommand.Width = Me.tsManualCommand.Width - Me.btnSend.Width - Me.btnClear.Width - 10
    End Sub

    ''' <summary>
    ''' Wraps the flag in new event args and raises GotBadCommand, whose handlers run synchronously
    ''' before this returns.
    ''' </summary>
    Private Sub GotBadCommandNow(ByVal BadCommand As Boolean)
        Dim newE As New BadCommandEventArgs()
        newE.BadCommand = BadCommand 'set to true for BadCommand event

        RaiseEvent GotBadCommand(Me, newE)
    End Sub

#End Region

#End Region

End Class
