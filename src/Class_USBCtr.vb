' Drives one USB device through the native SkCommIo library: USB_ConnectControl opens or closes
' the handle, and every command then runs a fixed three-step exchange of send, two-byte ACK/NAK
' reply, and response. The string and binary entry points share that sequence, the receive helpers
' and the error dialog. ReceiveBuffer holds the ACK/NAK reply, while the response goes into a
' buffer the caller supplies. CommandString and NAKType are set during each exchange so
' ErrorMessage can report which command failed and why.
Option Explicit On

''' <summary>
''' Wraps one device handle in the native library. DeviceID is NONE_DEVICE until an open succeeds,
''' and again after a close.
''' </summary>
Public Class Class_USBCtr
    Public Enum DEVICECTR_TYPE
        DEVICE_OPEN
        DEVICE_CLOSE
    End Enum

    Public Enum ERROR_TYPE
        ERR_CHECK
        ERR_NONE_CHECK
    End Enum

    Public Enum CMD_TYPE
        CMD_NORMAL
        CMD_DOWNLOAD
    End Enum

    ''' <summary>
    ''' Length is passed ByRef to the native calls; the receive paths set it to the buffer capacity
    ''' beforehand and then read it back as the count the library reports.
    ''' </summary>
    Structure COMM_CODE
        Dim Data() As Byte
        Dim Length As Integer
    End Structure

    Public Const SKIO_STS_SUCCESS As Long = 0
    Private Const SKIO_STS_EXECUTE_ERR As Long = &H20210001
    Private Const SKIO_STS_NONE_DEVICE As Long = &H20210002
    Private Const SKIO_STS_HANDLE_ERR As Long = &H20210003
    Private Const SKIO_STS_PARAM_ERR As Long = &H20210004
    Private Const SKIO_STS_MEM_ALLOC_ERR As Long = &H20210005
    Private Const SKIO_STS_CREATE_EVENT_ERR As Long = &H20210006
    Private Const SKIO_STS_WAIT_TIMEOUT As Long = &H2021000F
    ''' <summary>
    ''' This status does not come from the library; AckNakReceiveCtrl produces it when the reply is
    ''' not a well-formed ACK.
    ''' </summary>
    Private Const SKIO_STS_ACKNAK As Long = &H80000000
    Private Const ACK_CODE As Byte = &H6
    Private Const NAK_CODE As Byte = &H15
    Private Const NONE_DEVICE As Integer = -1
    Private Const TERGET_DRIVER As Integer = 13
    Public Const MAX_CMDBUF_SIZE As Integer = 64
    Public Const MAX_RESBUF_SIZE As Integer = 4160
    ''' <summary>
    ''' TIME_OUT is used for sends, for ACK/NAK reads and for normal responses; DL_TIME_OUT is used
    ''' only for responses to CMD_DOWNLOAD commands.
    ''' </summary>
    Private Const TIME_OUT As Long = 500
    Private Const DL_TIME_OUT As Long = 6000
    Private DeviceID As Integer = NONE_DEVICE
    Private TergetDriver As Integer = TERGET_DRIVER
    Public CommandString As String
    Public NAKType As Byte
    Public ReceiveBuffer As COMM_CODE
    ''' <summary>
    ''' ResponseReceiveCtrl overwrites this on every command, so the ACK/NAK read of the next
    ''' command uses whichever timeout the previous response chose.
    ''' </summary>
    Public ReceiveTimeout As Integer = TIME_OUT
    Public SendTimeout As Integer = TIME_OUT

    Private Declare Function SkCommIo_OpenDevice Lib "SkCommIo" _
                 (ByRef hSkDevice As Integer, _
                 ByRef iTergetDriver As Integer) As Integer

    Private Declare Function SkCommIo_CloseDevice Lib "SkCommIo" _
                 (ByVal hSkDevice As Integer) As Integer

    Private Declare Function SkCommIo_SendData Lib "SkCommIo" _
                 (ByVal hSkDevice As Integer, _
                 ByRef pBuffer As Byte, ByRef pLen As Integer, _
                 ByVal dwTimeout As Integer) As Integer

    Private Declare Function SkCommIo_RecvData Lib "SkCommIo" _
                 (ByVal hSkDevice As Integer, _
                 ByRef pBuffer As Byte, ByRef pLen As Integer, _
                 ByVal dwTimeout As Integer) As Integer

    Public Sub New()
        ' ReDim takes an upper bound, so Data gets MAX_RESBUF_SIZE + 1 elements (0..4160), enough
        ' for the 4160-byte length passed to RecvData.
        ReDim ReceiveBuffer.Data(MAX_RESBUF_SIZE)
    End Sub


    Public Function USB_ConnectControl(ByVal USBCtrType As DEVICECTR_TYPE) As Long
        Dim SKStatus As Long = SKIO_STS_SUCCESS
        Dim RecvStatus As Long
        ' An open handle is always closed first, so DEVICE_OPEN reopens and DEVICE_CLOSE only
        ' closes; the close status is discarded when an open follows.
        If (DeviceID <> NONE_DEVICE) Then
            SKStatus = SkCommIo_CloseDevice(DeviceID)
            DeviceID = NONE_DEVICE
        End If
        If (USBCtrType = DEVICECTR_TYPE.DEVICE_OPEN) Then
            SKStatus = SkCommIo_OpenDevice(DeviceID, TergetDriver)
            If (SKStatus = SKIO_STS_SUCCESS) Then
                ' Drains data already pending on the new handle with short reads. Success and
                ' timeout both continue, and the loop ends once a read reports zero length. Any
                ' other status stops the loop and is returned, with the handle left open.
                Do
                    ReceiveBuffer.Length = MAX_RESBUF_SIZE
                    RecvStatus = SkCommIo_RecvData(DeviceID, ReceiveBuffer.Data(0), ReceiveBuffer.Length, 10)
                    If ((RecvStatus = SKIO_STS_SUCCESS) Or (RecvStatus = SKIO_STS_WAIT_TIMEOUT)) Then
                    Else
                        SKStatus = RecvStatus
                        Exit Do
                    End If
                Loop While (ReceiveBuffer.Length <> 0)
            End If
        End If
        USB_ConnectControl = SKStatus
    End Function

    ''' <summary>
    ''' Each character becomes one byte via Asc, so Command must fit the send buffer of
    ''' MAX_CMDBUF_SIZE + 1 (65) bytes.
    ''' </summary>
    Public Function CommandCtr_String(ByVal Command As String, _
                                      ByRef Response As COMM_CODE, _
                                      Optional ByVal ErrCheck As ERROR_TYPE _
                                       = ERROR_TYPE.ERR_CHECK, _
                                       Optional ByVal CMDType As CMD_TYPE _
                                        = CMD_TYPE.CMD_NORMAL) As Long
        Dim SendData As COMM_CODE
        Dim SKStatus As Long
        Dim Index As Integer

        CommandString = Command
        ReDim SendData.Data(MAX_CMDBUF_SIZE)
        SendData.Length = Command.Length
        For Index = 0 To Command.Length - 1
            SendData.Data(Index) = Asc(Command.Substring(Index, 1))
        Next
        Index = 0
        SKStatus = SKIO_STS_SUCCESS
        ' Index walks the steps: 0 sends, 1 reads the ACK/NAK, 2 reads the response. With
        ' ERR_CHECK, the first failing step shows a dialog and jumps Index to 3. With
        ' ERR_NONE_CHECK, all three steps run and only the last status is returned; for example, a
        ' NAK followed by a good response returns success.
        Do
            Select Case Index
                Case 0
                    SKStatus = CommandSendCtrl(SendData)
                Case 1
                    SKStatus = AckNakReceiveCtrl()
                Case 2
                    SKStatus = ResponseReceiveCtrl(Response, CMDType)
            End Select
            Index = Index + 1
            If (ErrCheck = ERROR_TYPE.ERR_CHECK) And (SKStatus <> SKIO_STS_SUCCESS) Then
                ErrorMessage(SKStatus)
                Index = 3
            End If
        Loop While (Index < 3)
        CommandCtr_String = SKStatus
    End Function

    ''' <summary>
    ''' Same three-step exchange as CommandCtr_String, but the bytes are sent as given.
    ''' CommandString is rebuilt with Chr only so an ACK/NAK dialog can show the command.
    ''' </summary>
    Public Function CommandCtr_Binary(ByVal Command As COMM_CODE, _
                                      ByRef Response As COMM_CODE, _
                                      Optional ByVal ErrCheck As ERROR_TYPE _
                                       = ERROR_TYPE.ERR_CHECK, _
                                       Optional ByVal CMDType As CMD_TYPE _
                                        = CMD_TYPE.CMD_NORMAL) As Long

        Dim SKStatus As Long
        Dim Index As Integer

        CommandString = ""
        For Index = 0 To Command.Length - 1
            CommandString = CommandString & Chr(Command.Data(Index))
        Next
        Index = 0
        SKStatus = SKIO_STS_SUCCESS
        Do
            Select Case Index
                Case 0
                    SKStatus = CommandSendCtrl(Command)
                Case 1
                    SKStatus = AckNakReceiveCtrl()
                Case 2
                    SKStatus = ResponseReceiveCtrl(Response, CMDType)
            End Select
            Index = Index + 1
            If (ErrCheck = ERROR_TYPE.ERR_CHECK) And (SKStatus <> SKIO_STS_SUCCESS) Then
                ErrorMessage(SKStatus)
                Index = 3
            End If
        Loop While (Index <= 2)
        CommandCtr_Binary = SKStatus
    End Function

    ''' <summary>
    ''' Skips the first five response bytes and turns the rest into characters; for example, Length
    ''' 8 yields the characters of bytes 5 to 7, and any Length of 5 or less yields an empty string.
    ''' </summary>
    Public Function Binary2String(ByVal Response As COMM_CODE) As String
        Dim Index As Integer
        Dim RetString As String = ""

        For Index = 5 To Response.Length - 1
            RetString = RetString & Chr(Response.Data(Index))
        Next
        Binary2String = RetString
    End Function

    Private Function CommandSendCtrl(ByRef SendBuffer As COMM_CODE) As Long

        CommandSendCtrl = SkCommIo_SendData(DeviceID, SendBuffer.Data(0), SendBuffer.Length, SendTimeout)

    End Function

    Private Function AckNakReceiveCtrl() As Long

        Dim SKStatus As Long
        ReceiveBuffer.Length = MAX_RESBUF_SIZE
        SKStatus = SkCommIo_RecvData(DeviceID, ReceiveBuffer.Data(0), _
                                  ReceiveBuffer.Length, ReceiveTimeout)
        ' Cleared on every call so a failure that is not a NAK never shows the code from an
        ' earlier command.
        NAKType = 0
        If (SKStatus = SKIO_STS_SUCCESS) Then
            ' The reply must be exactly two bytes with ACK_CODE first. Any other length fails
            ' without a NAK code. Two bytes not starting with ACK_CODE fail and keep the second
            ' byte; for example, NAK_CODE followed by &H3 sets NAKType to 3. A failing RecvData
            ' status passes through unchanged.
            If (ReceiveBuffer.Length <> 2) Then
                SKStatus = SKIO_STS_ACKNAK
            ElseIf (ReceiveBuffer.Data(0) <> ACK_CODE) Then
                SKStatus = SKIO_STS_ACKNAK
                NAKType = ReceiveBuffer.Data(1)
            End If
        End If
        AckNakReceiveCtrl = SKStatus
    End Function

    ''' <summary>
    ''' The response is written into the caller's buffer, not the ReceiveBuffer field. Its Data must
    ''' already hold at least MAX_RESBUF_SIZE bytes.
    ''' </summary>
    Private Function ResponseReceiveCtrl(ByRef Response As COMM_CODE, _
                                         Optional ByVal CMDType As CMD_TYPE _
                                          = CMD_TYPE.CMD_NORMAL) As Long

        ' Downloads get the longer DL_TIME_OUT. The choice is stored in ReceiveTimeout rather than
        ' a local, so it carries over to later ACK/NAK reads.
        If (CMDType = CMD_TYPE.CMD_NORMAL) Then
            ReceiveTimeout = TIME_OUT
        Else
            ReceiveTimeout = DL_TIME_OUT
        End If
        ' Length is reset to the full capacity before each read, so the value it held on entry is
        ' ignored and replaced by the received count.
        Response.Length = MAX_RESBUF_SIZE
        ResponseReceiveCtrl = SkCommIo_RecvData(DeviceID, Response.Data(0), _
                                  Response.Length, ReceiveTimeout)

    End Function

    Private Sub ErrorMessage(ByVal ErrCode As Long)
        Dim MessageText As String

        ' Unknown codes fall through to Case Else and are shown in hexadecimal, as is NAKType for
        ' ACK/NAK failures.
        If (ErrCode <> SKIO_STS_SUCCESS) Then
            Select Case ErrCode
                Case SKIO_STS_EXECUTE_ERR
                    MessageText = "Windows API Execution Error"
                Case SKIO_STS_NONE_DEVICE
                    MessageText = "None Device"
                Case SKIO_STS_HANDLE_ERR
                    MessageText = "Handle Error"
                Case SKIO_STS_PARAM_ERR
                    MessageText = "Parameter Error"
                Case SKIO_STS_MEM_ALLOC_ERR
                    MessageText = "Memory Allocation Failed"
                Case SKIO_STS_CREATE_EVENT_ERR
                    MessageText = "Event Creation Failed"
                Case SKIO_STS_WAIT_TIMEOUT
                    MessageText = "Timeout"
                Case SKIO_STS_ACKNAK
                    MessageText = "ACK/NAK Error" + vbCrLf _
                                 + "Command=" + CommandString + vbCrLf _
                                 + "Command Error Information=" + Convert.ToString(NAKType, 16)
                Case Else
                    MessageText = "Other Errors (Code=" + Convert.ToString(ErrCode, 16) + ")"
            End Select
            ' The dialog is modal, so the command call does not return until the user dismisses
            ' it.
            MessageBox.Show(MessageText, "Communication Error", _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

End Class
