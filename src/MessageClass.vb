Option Strict On
Option Explicit On


Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Appends text to a RichTextBox, coloured and styled by message type; built with Nothing, it
''' displays nothing.
''' </summary>
Public Class MessageClass
    Private WithEvents myRtb As RichTextBox
    ''' <summary>
    ''' Indexed by the MessageTypes value, so the order must match the enum; a type without a
    ''' colour here throws when displayed.
    ''' </summary>
    Private MessageColors() As Color = {Color.Green, Color.Blue, Color.DarkBlue, Color.Black, Color.Orange, Color.DarkRed}
    Private NoRtb As Boolean = False 'flag used to determine if NO RichTextBox was specified and therefore do not display messages.
    Private _MessageText As String = "blank"
    Public Property MessageText() As String
        Get
            Return _MessageText
        End Get
        Set(ByVal value As String)
            _MessageText = value
        End Set
    End Property
    Private _MessageType As MessageTypes
    Public Property MessageType() As MessageTypes
        Get
            Return _MessageType
        End Get
        Set(ByVal value As MessageTypes)
            _MessageType = value
        End Set
    End Property
    Private _FontStyle As FontStyle
    Public ReadOnly Property FontStyle() As FontStyle
        Get
            Return _FontStyle
        End Get
    End Property
    Private _FontColor As Color
    Public ReadOnly Property FontColor() As Color
        Get
            Return _FontColor
        End Get
    End Property
    Public Enum MessageTypes
        Incoming
        Outgoing
        Command
        Normal
        Warning
        [Error]
    End Enum
    Public Sub New(ByVal rtb As RichTextBox)
        'if superclass needs to display message then create new class set rtb and use DisplayMessage
        If rtb Is Nothing Then
            NoRtb = True
        Else
            myRtb = rtb
        End If
    End Sub
    Public Sub DisplayMessage(ByVal Text As String, ByVal Type As MessageTypes)
        If NoRtb Then Exit Sub 'exit if no Rtb defined
        'check type then display message in myRtb color differences. use the correct MessageClass instance to access myRtb
        _MessageType = Type
        _FontColor = MessageColors(CInt(Type))
        Select Case Type
            Case MessageTypes.Incoming
                _FontStyle = FontStyle.Bold
                ' Shows a hex byte as two upper-case digits and a space, e.g. "a" becomes "0A
                ' "; text of three or more characters is only upper-cased.
                _MessageText = Text.ToUpper.PadLeft(2, "0"c).PadRight(3, " "c)
            Case MessageTypes.Outgoing
                _FontStyle = FontStyle.Bold
                _MessageText = Text
            Case MessageTypes.Command
                _FontStyle = FontStyle.Bold
                _MessageText = Text
            Case MessageTypes.Normal
                _FontStyle = FontStyle.Bold
                ' Pads only text shorter than two characters: "x" becomes "x ".
                _MessageText = Text.PadRight(2, " "c)
            Case MessageTypes.Warning
                _FontStyle = FontStyle.Bold
                _MessageText = Text.PadRight(2, " "c)
            Case MessageTypes.Error
                _FontStyle = FontStyle.Bold
                _MessageText = Text.PadRight(2, " "c)
        End Select
        UpdateDisplayNow(_MessageText, _FontColor, _FontStyle)
    End Sub
    Private Delegate Sub UpdateDisplay(ByVal txt As String, ByVal FC As Color, ByVal FS As FontStyle)
    Private Sub UpdateDisplayNow(ByVal txt As String, ByVal FC As Color, ByVal FS As FontStyle)
        If myRtb.InvokeRequired Then
            ' Invoke reruns this method on the box's owning thread and blocks the caller until
            ' it finishes.
            myRtb.Invoke(New UpdateDisplay(AddressOf UpdateDisplayNow), txt, FC, FS)
        Else
            If myRtb.IsDisposed Then Exit Sub
            ' Colour and style are set before appending so the appended text takes them.
            myRtb.SelectionColor = FC
            ' Keeps the current font family and size, replacing only the style; a font is made
            ' only when the style changes.
            If myRtb.SelectionFont.Style <> FS Then myRtb.SelectionFont = New Font(myRtb.SelectionFont, FS)
            myRtb.AppendText(txt)
        End If
    End Sub
End Class
