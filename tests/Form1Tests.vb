Option Explicit On

' Drives the main window as the program shows it (needs a display: xvfb-run).
Public Class Form1Tests

    ''' <summary>
    ''' Opens the device on a fresh window before sending, and returns the response box text as it
    ''' stands after the send.
    ''' </summary>
    Private Function SendFromWindow(ByVal Text As String, ByVal Binary As Boolean) As String
        Using Window As New Form1
            ' PerformClick acts only on a visible, enabled button, so the window must be shown
            ' first.
            Window.Show()
            Window.OpenButton.PerformClick()
            Window.CommandTextBox.Text = Text
            Window.BinaryCheckBox.Checked = Binary
            Window.SendButton.PerformClick()
            SendFromWindow = Window.ResponseTextBox.Text
        End Using
    End Function

    <Fact>
    Public Sub TextCommandEchoes()
        Assert.Equal("VER", SendFromWindow("VER", False))
    End Sub

    <Fact>
    Public Sub BinaryCommandEchoes()
        Assert.Equal("ABC", SendFromWindow("41 42 43", True))
    End Sub
End Class
