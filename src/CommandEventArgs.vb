' Event data holding the command text that the download manager asks to have sent.
Option Strict On

Public Class CommandEventArgs
    Inherits EventArgs
    Public Property Command() As String
End Class
