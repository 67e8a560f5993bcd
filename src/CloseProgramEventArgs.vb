''' <summary>
''' Event data holding one Boolean flag, TimeToCloseProgram, for handlers.
''' </summary>
Public Class CloseProgramEventArgs
    Inherits EventArgs
    Public Property TimeToCloseProgram As Boolean
End Class
