Option Explicit On

' Runs Class_USBCtr against the stand-in stubs/SkCommIo.c, whose device echoes each command
' after a five-byte header. Error paths use ERR_NONE_CHECK so that no MessageBox waits.
Public Class USBCtrTests
    Private ReadOnly USBCtr As New Class_USBCtr
    Private Response As Class_USBCtr.COMM_CODE

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test starts with its own unopened
    ''' controller and a response buffer sized as Form1 sizes it.
    ''' </summary>
    Public Sub New()
        ReDim Response.Data(Class_USBCtr.MAX_RESBUF_SIZE)
    End Sub

    <Fact>
    Public Sub CommandsEchoAndDownloadKeepsLongTimeout()
        Dim Command As Class_USBCtr.COMM_CODE
        Command.Data = New Byte() {&H58, &H59}
        Command.Length = 2
        Assert.Equal(0L, USBCtr.USB_ConnectControl(Class_USBCtr.DEVICECTR_TYPE.DEVICE_OPEN))
        Assert.Equal(0L, USBCtr.CommandCtr_String("DL", Response, Class_USBCtr.ERROR_TYPE.ERR_NONE_CHECK, Class_USBCtr.CMD_TYPE.CMD_DOWNLOAD))
        Assert.Equal("DL", USBCtr.Binary2String(Response))
        ' A download command leaves ReceiveTimeout at 6000, and the normal command that follows
        ' sets it back to 500.
        Assert.Equal(6000, USBCtr.ReceiveTimeout)
        ' No command type is passed here, and the result matches a normal command, giving the 500
        ' timeout checked below.
        Assert.Equal(0L, USBCtr.CommandCtr_Binary(Command, Response, Class_USBCtr.ERROR_TYPE.ERR_NONE_CHECK))
        Assert.Equal("XY", USBCtr.Binary2String(Response))
        Assert.Equal(500, USBCtr.ReceiveTimeout)
    End Sub

    <Fact>
    Public Sub EmptyCommandGetsNak()
        USBCtr.USB_ConnectControl(Class_USBCtr.DEVICECTR_TYPE.DEVICE_OPEN)
        ' The status of the empty send is not checked; only NAKType, expected to be 1, is.
        USBCtr.CommandCtr_String("", Response, Class_USBCtr.ERROR_TYPE.ERR_NONE_CHECK)
        Assert.Equal(CByte(1), USBCtr.NAKType)
    End Sub

    <Fact>
    Public Sub CommandBeforeOpenGivesHandleError()
        ' No open precedes this send, so the handle error comes back as the returned status
        ' itself.
        Assert.Equal(&H20210003L, USBCtr.CommandCtr_String("A", Response, Class_USBCtr.ERROR_TYPE.ERR_NONE_CHECK))
    End Sub

    <Fact>
    Public Sub ReopenKeepsDeviceUsable()
        USBCtr.USB_ConnectControl(Class_USBCtr.DEVICECTR_TYPE.DEVICE_OPEN)
        ' A second open and, below, a second close both report 0, and the device still answers a
        ' command in between.
        Assert.Equal(0L, USBCtr.USB_ConnectControl(Class_USBCtr.DEVICECTR_TYPE.DEVICE_OPEN))
        Assert.Equal(0L, USBCtr.CommandCtr_String("R", Response, Class_USBCtr.ERROR_TYPE.ERR_NONE_CHECK))
        Assert.Equal(0L, USBCtr.USB_ConnectControl(Class_USBCtr.DEVICECTR_TYPE.DEVICE_CLOSE))
        Assert.Equal(0L, USBCtr.USB_ConnectControl(Class_USBCtr.DEVICECTR_TYPE.DEVICE_CLOSE))
    End Sub
End Class
