''' <summary>
''' The main form: it hosts the SerialPortMaster and closes when the controls ask the program to
''' close.
''' </summary>
Public Class MainForm

    Private Sub SerialPortMaster1_CloseProgram(sender As Object, e As CloseProgramEventArgs) Handles SerialPortMaster1.CloseProgram
        If e.TimeToCloseProgram Then Close()
    End Sub

End Class
