Imports System.Drawing

Public Class MessageTests

    <Test>
    Public Sub MessageClassColoursAndPadsEachType()
        Using Box As New RichTextBox()
            Dim Messages As New MessageClass(Box)
            Dim Colours As New List(Of Color)
            ' Enum order fixes the order of both the colours and the text checked below; FontColor
            ' is read right after each message.
            For Each Type As MessageClass.MessageTypes In [Enum].GetValues(GetType(MessageClass.MessageTypes))
                Messages.DisplayMessage("a", Type)
                Colours.Add(Messages.FontColor)
            Next
            Assert.That(Colours, Iz.EqualTo({Color.Green, Color.Blue, Color.DarkBlue, Color.Black, Color.Orange, Color.DarkRed}))
            ' Six one-letter messages, one per type, must render as exactly this text, so each
            ' type's padding is pinned here.
            Assert.That(Box.Text, Iz.EqualTo("0A aaa a a "))
            ' A MessageClass with no RichTextBox must still accept DisplayMessage, and its
            ' MessageText then stays "blank".
            Dim Silent As New MessageClass(Nothing)
            Silent.DisplayMessage("a", MessageClass.MessageTypes.Normal)
            Assert.That(Silent.MessageText, Iz.EqualTo("blank"))
        End Using
    End Sub

    <Test>
    Public Sub ClearButtonAndMenuItemEmptyTheDisplay()
        Using Master As New Master()
            Master.Control.DisplayMessage("text", MessageClass.MessageTypes.Normal)
            Master.Click("btnClear")
            Assert.That(Master.Display.Text, Iz.Empty)
            Master.Control.DisplayMessage("text", MessageClass.MessageTypes.Normal)
            ' The display's context menu has a Clear item that must behave like btnClear.
            Master.Display.ContextMenuStrip.Items("Clear").PerformClick()
            Assert.That(Master.Display.Text, Iz.Empty)
        End Using
    End Sub

End Class
