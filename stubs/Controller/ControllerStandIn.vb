' Stand-in for the controller, a device that is not here. It reads what the program writes from
' standard input and answers on standard output; socat joins it to a pseudo-terminal. Each read is
' taken as one command and answered with the codes that ControllerManager and DownloadCommandManager
' expect: call 01 -> 61; query 26 52 58 -> 61, the identification text, 79; reboot 24 -> nothing;
' any other command -> 61, then 79. Each command received is logged in hex on standard error.
Module ControllerStandIn

    Private Const Identification As String = "STAND-IN 1.0"

    Sub Main()
        Dim Input As IO.Stream = Console.OpenStandardInput()
        Dim Output As IO.Stream = Console.OpenStandardOutput()
        Dim Buffer(4095) As Byte
        Dim Count As Integer = Input.Read(Buffer, 0, Buffer.Length)
        While Count > 0
            Dim Command As String = BitConverter.ToString(Buffer, 0, Count).Replace("-", " ")
            Console.Error.WriteLine(Command)
            Select Case Command
                Case "01"
                    Answer(Output, {CByte(&H61)})
                Case "26 52 58"
                    Dim Reply As New List(Of Byte) From {&H61}
                    Reply.AddRange(Text.Encoding.ASCII.GetBytes(Identification))
                    Reply.Add(&H79)
                    Answer(Output, Reply.ToArray())
                Case "24"
                Case Else
                    Answer(Output, {CByte(&H61)})
                    Threading.Thread.Sleep(20)
                    Answer(Output, {CByte(&H79)})
            End Select
            Count = Input.Read(Buffer, 0, Buffer.Length)
        End While
    End Sub

    Private Sub Answer(Output As IO.Stream, Bytes() As Byte)
        Output.Write(Bytes, 0, Bytes.Length)
        Output.Flush()
    End Sub

End Module
