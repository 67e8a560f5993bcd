''' <summary>
''' Event data carrying a single string of received data to handlers.
''' </summary>
Public Class ReceivedDataEventArgs
    Inherits EventArgs
    Public Property ReceivedData As String
End Class
