' Sends typed commands to the serial port. The combo box handler keeps a history of recent
' commands, saves it to ManualSettings and passes the text to SendManualCommand. SendManualCommand
' turns a command into bytes, either from hex through Hex2Ascii or as UTF-8 text, then writes them
' with WriteBytes.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Text
Imports System.Threading.Tasks

<DisplayName("Manual Command Manager"),
 Description("A manager for sending manual commands to the Serial Port Manager."),
 ToolboxBitmap(GetType(ManualCommandManagerAsync), "SerialPort.bmp"),
ToolboxItem(True)>
Partial Public Class ManualCommandManagerAsync

    Inherits SerialPortManager

    Private Async Sub cbxManualCommand_SelectedIndexChanged(sender As Object, e As EventArgs)

        If Not _LockControls AndAlso IsOpen() Then
            If Not cbxManualCommand.Items.Contains(cbxManualCommand.Text) Then
                ' Removing the oldest entry before adding keeps the history at nine commands at
                ' most; with nine already stored, a tenth pushes out the first.
                If cbxManualCommand.Items.Count >= 9 Then
                    cbxManualCommand.Items.RemoveAt(0)
                End If
                cbxManualCommand.Items.Add(cbxManualCommand.Text)
                cbxManualCommand.SelectedIndex = cbxManualCommand.Items.Count - 1
                ' The saved commands are the list as it now stands, so the oldest entry leaves them too.
                ManualSettings.ManualCommands = cbxManualCommand.Items.Cast(Of String).ToArray
                ManualSettings.Save()
            End If
            ' Text from the combo box is always sent as hex because asText is False.
            Await SendManualCommand(cbxManualCommand.Text, False)
        End If

    End Sub

    Public Async Function SendManualCommand(command As String, Optional asText As Boolean = False) As Task

        If command = String.Empty Then
            Exit Function
        End If
        Dim commandbytes As Byte()
        If Not asText Then
            commandbytes = Hex2Ascii(command)
        Else
            ' Spaces and tabs are also stripped in text mode, so "A B" is sent as the two bytes of
            ' "AB".
            command = command.Replace(" ", "")
            command = command.Replace(vbTab, "")
            commandbytes = Encoding.UTF8.GetBytes(command)
        End If
        ' Encoding.GetBytes doesn't return Nothing, so only a failed hex conversion reaches this
        ' branch, which warns, raises GotBadCommandNow and sends nothing.
        If IsNothing(commandbytes) Then
            Dim badcommandmessagebuilder As New StringBuilder()
            With badcommandmessagebuilder
                .AppendLine()
                .Append("Command: ").Append(""""c).Append(command).Append(""""c).AppendLine(" is not in proper Hex format. Command not transmitted.")
            End With
            DisplayMessage(badcommandmessagebuilder.ToString, MessageClass.MessageTypes.Warning)
            GotBadCommandNow(True)
            Exit Function
        End If
        Await WriteBytes(commandbytes, True, True)

    End Function

End Class
