Option Explicit On

''' <summary>
''' Main window: opens and closes the device and sends it text or binary commands.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' One controller serves every handler here, so SendButton uses whatever device state
    ''' OpenButton and CloseButton last left in it.
    ''' </summary>
    Private USBCtr As New Class_USBCtr

    Private Sub OpenButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OpenButton.Click
        ShowStatus(USBCtr.USB_ConnectControl(Class_USBCtr.DEVICECTR_TYPE.DEVICE_OPEN))
    End Sub

    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CloseButton.Click
        ShowStatus(USBCtr.USB_ConnectControl(Class_USBCtr.DEVICECTR_TYPE.DEVICE_CLOSE))
    End Sub

    Private Sub SendButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SendButton.Click
        Dim Command As Class_USBCtr.COMM_CODE
        Dim Response As Class_USBCtr.COMM_CODE
        Dim CMDType As Class_USBCtr.CMD_TYPE = Class_USBCtr.CMD_TYPE.CMD_NORMAL
        Dim SKStatus As Long
        Dim HexBytes() As String
        Dim Index As Integer

        If (DownloadCheckBox.Checked) Then
            CMDType = Class_USBCtr.CMD_TYPE.CMD_DOWNLOAD
        End If
        ' The response buffer is sized before either send path runs; ReDim with MAX_RESBUF_SIZE
        ' gives MAX_RESBUF_SIZE + 1 elements.
        ReDim Response.Data(Class_USBCtr.MAX_RESBUF_SIZE)
        If (BinaryCheckBox.Checked) Then
            ' Hex bytes separated by spaces, such as "41 42 43".
            HexBytes = CommandTextBox.Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Data gets one element more than there are tokens, but Length holds the true count,
            ' so "41 42 43" gives Length 3.
            ReDim Command.Data(HexBytes.Length)
            Command.Length = HexBytes.Length
            For Index = 0 To HexBytes.Length - 1
                ' A token that is not hex or is above FF makes Convert.ToByte throw before
                ' anything is sent.
                Command.Data(Index) = Convert.ToByte(HexBytes(Index), 16)
            Next
            ' ERR_CHECK, unlike the ERR_NONE_CHECK the tests use, lets a failure raise a
            ' MessageBox that waits for the user.
            SKStatus = USBCtr.CommandCtr_Binary(Command, Response, _
                                               Class_USBCtr.ERROR_TYPE.ERR_CHECK, CMDType)
        Else
            SKStatus = USBCtr.CommandCtr_String(CommandTextBox.Text, Response, _
                                               Class_USBCtr.ERROR_TYPE.ERR_CHECK, CMDType)
        End If
        ShowStatus(SKStatus)
        ' The response box changes only on success, so after a failure it still shows the previous
        ' reply.
        If (SKStatus = Class_USBCtr.SKIO_STS_SUCCESS) Then
            ResponseTextBox.Text = USBCtr.Binary2String(Response)
        End If
    End Sub

    Private Sub ShowStatus(ByVal SKStatus As Long)
        ' The status is written as hex without leading zeros, so a zero status shows as
        ' "Status=0".
        StatusLabel.Text = "Status=" + Convert.ToString(SKStatus, 16)
    End Sub

End Class
