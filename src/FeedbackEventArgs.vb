' Carries one feedback string, such as "Downloading..." or an empty one after the user stops a
' download.
Option Strict On

Public Class FeedbackEventArgs
    Inherits EventArgs
    Public Property Feedback() As String
End Class
