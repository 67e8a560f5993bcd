' Event data holding a lock flag, and a continue-download flag paired with a command-verification
' flag.
Option Strict On

Public Class PublishLockControlsEventArgs
    Inherits EventArgs
    Public Property Lock() As Boolean
End Class

Public Class ContinueDownloadEventArgs
    Inherits EventArgs
    Public Property Download() As Boolean
    Public Property VerifyCommands() As Boolean
End Class
