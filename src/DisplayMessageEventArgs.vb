' Event data for showing a message with its type, and for locking or unlocking user controls.
Option Strict On

Public Class DisplayMessageEventArgs
    Inherits EventArgs
    Public Property Text() As String
    Public Property Type() As MessageClass.MessageTypes
End Class

Public Class LockControlsEventArgs
    Inherits EventArgs
    Public Property Lock() As Boolean
End Class
