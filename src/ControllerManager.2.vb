' Handles the buttons that talk to the controller over the serial port: call, query, reboot, and
' downloading command lists read from a text or Excel file. Call and query both go through
' CallController, which clears and records incoming data, sends the command once, then polls the
' shared _ReceivedData buffer for the controller's replies. Every button handler first checks
' _LockControls and whether the port is open. The shared lock flag is published through
' PublishLockControlsNow whenever it changes. Downloads hold the lock for their whole run and pass
' the gathered lines to DCMA.DownloadCommandNow.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
<ToolboxItem(True)>
<DisplayName("Controller Manager")>
<Description("A manager for sending common commands for SmartSwitch controller by the serial port.")>
<ToolboxBitmap(GetType(ControllerManager), "SerialPort.bmp")>
Partial Public Class ControllerManager : Inherits ManualCommandManagerAsync

    ''' <summary>
    ''' Exits silently while another operation holds the lock; with the port closed it shows the
    ''' unknown state rather than a failed call.
    ''' </summary>
    Private Async Sub btnCall_Click(sender As Object, e As EventArgs)
        If _LockControls Then Exit Sub
        If Not IsOpen() Then
            lblCallResult.Image = My.Resources.CheckNothing
            lblCallResult.ToolTipText = _CONTROLLERUNKNOWN
            lblQMessage.Text = String.Empty
            Exit Sub
        End If
        _Got61 = Await CallController(_CALL)
        If _Got61 Then
            lblCallResult.Image = My.Resources.CheckYes
            lblCallResult.ToolTipText = _CONTROLLERRESPONDS
        Else
            lblCallResult.Image = My.Resources.CheckNo
            lblCallResult.ToolTipText = _CONTROLLERNOTRESPONDS
        End If
        lblQMessage.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Sends the call command through the same path as the Call button, so it also clears the
    ''' received data and sets and restores the lock.
    ''' </summary>
    Public Async Function IsControllerResponding() As Task(Of Boolean)
        Return Await CallController(_CALL)
    End Function

    Private Async Function CallController(command As String) As Task(Of Boolean)
        ' Clearing before recording starts means only data that arrives after this point is
        ' searched for replies.
        _ReceivedData = String.Empty
        _RecordReceivedData = True
        ' A caller that set the lock before calling this finds it still set on return; otherwise
        ' the lock is released at the end.
        Dim callerLock As Boolean = _LockControls
        _LockControls = True
        PublishLockControlsNow(_LockControls)
        _QueryResults = String.Empty
        Dim gotIAmHere As Boolean = False
        Dim gotComplete As Boolean = False
        Dim sendCommand As Boolean = True
        Dim received As String
        Dim start As Integer
        Dim length As Integer
        ' Eleven passes of 10 ms each give the controller roughly 110 ms to answer after the
        ' single send; the command goes out only on the first pass.
        For attempt As Integer = 0 To 10
            If sendCommand Then
                sendCommand = False
                Await SendManualCommand(command, False)
            End If
            Await Task.Delay(10)
            ' Re-reads the shared buffer on each pass, so data that arrived during the delay is
            ' seen.
            received = _ReceivedData
            gotIAmHere = received.Contains(_IAMHERE)
            gotComplete = received.Contains(_COMMANDCOMPLETE)
            ' Commands other than query and call never end the loop early, so they always wait all
            ' eleven passes.
            Select Case command
                Case _QUERY
                    If gotComplete Then
                        ' The reply text lies between a point two characters past the start of the
                        ' _IAMHERE marker and the start of the _COMMANDCOMPLETE marker; for
                        ' example, markers at index 0 and 10 give start 2 and length 8.
                        start = received.IndexOf(_IAMHERE) + 2
                        length = received.IndexOf(_COMMANDCOMPLETE) - start
                        _QueryResults = Hex2Ascii2(received.Substring(start, length))
                        Exit For
                    End If
                Case _CALL
                    If gotIAmHere Then
                        Exit For
                    End If
            End Select
        Next
        _RecordReceivedData = False
        _LockControls = callerLock
        PublishLockControlsNow(_LockControls)
        ' The result is whether _IAMHERE was seen on the last pass, for a query too, so a query
        ' can report a response even when no _COMMANDCOMPLETE arrived and _QueryResults stays
        ' empty.
        Return gotIAmHere
    End Function

    Private Async Sub btnQuery_Click(sender As Object, e As EventArgs)
        If _LockControls Then Exit Sub
        If Not IsOpen() Then
            lblCallResult.Image = My.Resources.CheckNothing
            lblCallResult.ToolTipText = _CONTROLLERUNKNOWN
            lblQMessage.Text = String.Empty
            Exit Sub
        End If
        _Got61 = Await CallController(_QUERY)
        If _Got61 Then
            lblCallResult.Image = My.Resources.CheckYes
            lblCallResult.ToolTipText = _CONTROLLERRESPONDS
        Else
            lblCallResult.Image = My.Resources.CheckNo
            lblCallResult.ToolTipText = _CONTROLLERNOTRESPONDS
        End If
        ' The text is measured with the label's current font, which is the size left from the
        ' previous query.
        Dim textSize As Size = TextRenderer.MeasureText(_QueryResults, lblQMessage.Font)
        ' The 6-pixel margin leaves room for the label's padding. Text that would not fit at the
        ' current size is shown in 8 pt. A font is made only when the size changes.
        If textSize.Width >= lblQMessage.Width - 6 Then
            If lblQMessage.Font.Size <> 8.0F Then
                lblQMessage.Font = New Font("Segoe UI", 8.0F)
            End If
        ElseIf lblQMessage.Font.Size <> 9.0F Then
            lblQMessage.Font = New Font("Segoe UI", 9.0F)
        End If
        lblQMessage.Text = _QueryResults
    End Sub

    Private Async Sub btnReboot_Click(sender As Object, e As EventArgs)
        If _LockControls Then Exit Sub
        If Not IsOpen() Then
            lblCallResult.Image = My.Resources.CheckNothing
            lblCallResult.ToolTipText = _CONTROLLERUNKNOWN
            lblQMessage.Text = String.Empty
            Exit Sub
        End If
        ' Reboot is sent without taking the lock or waiting for any reply.
        Await SendManualCommand(_REBOOT, False)
    End Sub

    Private Async Sub DCMA_SendCommand(sender As Object, e As CommandEventArgs)
        ' Handles command requests raised by DCMA; the buffer is cleared first so later reads see
        ' only what arrives after this send, and IsCharacters is passed as the second argument to
        ' SendManualCommand.
        _ReceivedData = String.Empty
        Await SendManualCommand(e.Command, IsCharacters)
    End Sub

    Private Async Sub btnDownloadText_Click(sender As Object, e As EventArgs)
        If _LockControls Then Exit Sub
        If Not IsOpen() Then
            lblCallResult.Image = My.Resources.CheckNothing
            lblCallResult.ToolTipText = _CONTROLLERUNKNOWN
            lblQMessage.Text = String.Empty
            Exit Sub
        End If
        Try
            ' The lock is taken before the optional call check, so CallController finds it already
            ' set and leaves it set on return.
            _LockControls = True
            PublishLockControlsNow(_LockControls)
            If btnCommandCheck.Checked Then
                _Got61 = Await CallController(_CALL)
                If Not _Got61 Then
                    lblCallResult.Image = My.Resources.CheckNo
                    lblCallResult.ToolTipText = _CONTROLLERNOTRESPONDS
                    lblQMessage.Text = String.Empty
                    If MessageBox.Show("No response from controller. Continue download?", "No Response.", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.Cancel Then
                        ' Finally also releases the lock on this and every other exit from the Try
                        ' block, including the early exits below.
                        _LockControls = False
                        PublishLockControlsNow(_LockControls)
                        Exit Sub
                    End If
                End If
            End If
            Dim fileName As String = ChooseTextFile()
            If fileName = String.Empty Then Exit Sub
            If Not CheckFirstLine(fileName) Then Exit Sub
            lblFeedBack.Text = "Reading From file..."
            Dim commandLines = GetTextFileData(fileName)
            If commandLines Is Nothing Then
                _LockControls = False
                PublishLockControlsNow(_LockControls)
                Exit Sub
            End If
            ' Terminate is enabled only while DownloadCommandNow runs and is disabled again in
            ' Finally.
            btnTerminate.Enabled = True
            lblFeedBack.Text = "Downloading..."
            Await DCMA.DownloadCommandNow(commandLines)
        Catch ex As Exception
            ' Errors are shown with message and stack trace rather than rethrown, since an
            ' exception leaving an Async Sub handler cannot be awaited by its caller.
            Dim sb As New StringBuilder()
            sb.AppendLine(ex.Message).Append(ex.StackTrace)
            MessageBox.Show(sb.ToString(), "Error Downloading from file", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Finally
            btnTerminate.Enabled = False
            lblFeedBack.Text = String.Empty
            _LockControls = False
            PublishLockControlsNow(_LockControls)
        End Try
    End Sub

    Private Async Sub btnDownloadExcel_Click(sender As Object, e As EventArgs)
        If _LockControls Then Exit Sub
        If Not IsOpen() Then
            lblCallResult.Image = My.Resources.CheckNothing
            lblCallResult.ToolTipText = _CONTROLLERUNKNOWN
            lblQMessage.Text = String.Empty
            Exit Sub
        End If
        Try
            _LockControls = True
            PublishLockControlsNow(_LockControls)
            If btnCommandCheck.Checked Then
                _Got61 = Await CallController(_CALL)
                If Not _Got61 Then
                    lblCallResult.Image = My.Resources.CheckNo
                    lblCallResult.ToolTipText = _CONTROLLERNOTRESPONDS
                    lblQMessage.Text = String.Empty
                    If MessageBox.Show("No response from controller. Continue download?", "No Response.", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.Cancel Then
                        ' Unlike the text download, this path releases the lock only through
                        ' Finally.
                        Exit Sub
                    End If
                End If
            End If
            Dim fileName As String = ChooseExcelFile()
            If fileName = String.Empty Then Exit Sub
            lblFeedBack.Text = "Reading from file..."
            ' GetCommandLines returns Nothing for a missing file or when no sheet data comes back,
            ' which ends the download.
            Dim commandLines As List(Of String) = Await GetCommandLines(fileName)
            If commandLines Is Nothing Then Exit Sub
            btnTerminate.Enabled = True
            lblFeedBack.Text = "Downloading..."
            Await DCMA.DownloadCommandNow(commandLines)
        Catch ex As Exception
            Dim sb As New StringBuilder()
            sb.AppendLine(ex.Message).Append(ex.StackTrace)
            MessageBox.Show(sb.ToString(), "Error Downloading from file", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Finally
            btnTerminate.Enabled = False
            _LockControls = False
            PublishLockControlsNow(_LockControls)
            lblFeedBack.Text = String.Empty
        End Try
    End Sub

    Private Async Function GetCommandLines(fileName As String) As Task(Of List(Of String))
        If Not File.Exists(fileName) Then
            Dim message As StringBuilder = New StringBuilder("File name ").Append(fileName).Append(" does not exist.")
            MessageBox.Show(message.ToString(), "Error Downloading from File", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return Nothing
        End If
        ' The chosen path is saved to settings before reading, so it is kept even if reading
        ' fails.
        ctrlSettings.ExcelFile = fileName
        ctrlSettings.Save()
        Dim data As Object(,) = CType(Await GetExcelData(fileName), Object(,))
        If IsNothing(data) Then Return Nothing
        ' The column counter runs from 1 to the upper bound of the second dimension, which matches
        ' a one-based array; For Each visits a two-dimensional array row by row, so reaching that
        ' bound ends a row.
        Dim columnCount As Integer = data.GetUpperBound(1)
        Dim commandLines As New List(Of String)
        Dim column As Integer = 1
        Dim line As String = String.Empty
        Dim isSkipped As Boolean = False
        For Each cell As Object In data
            If Not IsNothing(cell) Then
                ' A marker in any cell stops the rest of that row from being added, but cells
                ' already joined are kept: with cells "A1", "B;", "C" in a three-column row, the
                ' line is "A1".
                If cell.ToString().Contains(";") Then isSkipped = True
                If cell.ToString().Contains(_RAWDATA) Then isSkipped = True
                If cell.ToString().Contains(_CHARACTER) Then isSkipped = True
                If Not isSkipped Then line &= cell.ToString()
            End If
            ' Empty cells still advance the column counter; rows that yield nothing are dropped,
            ' and the skip flag resets for the next row.
            If column = columnCount Then
                If Not String.IsNullOrEmpty(line) Then commandLines.Add(line)
                isSkipped = False
                line = String.Empty
                column = 1
            Else
                column += 1
            End If
        Next
        Return commandLines
    End Function

End Class
