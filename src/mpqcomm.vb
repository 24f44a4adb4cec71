Imports System.IO.Ports
Imports System.Threading

Public Class MPQComm

    Public Event NewResp(ByVal RespData() As Byte) 'Response event that raises when new response is received 
    'Constants for return status and port status
    Public Const STS_SUCCESS As Integer = 0
    Public Const STS_PORTOPENFAIL As Integer = 1
    Public Const STS_ILLEGAL_COMM As Integer = 2
    Public Const STS_PORTCLOSEFAIL As Integer = 3
    Public Const RCV_BUF_SIZE As Integer = 20000 'received message count reached max for receive buffer
    Public Const MSG_BUF_SIZE As Integer = 20000 'received message count max for client to support
    Public Const COMM_STS_OK As Integer = 0 'communication status code
    Public Const COMM_STS_RCV_OVFL As Integer = 1 'communication status code
    Public Const PORT_STS_CLOSED As Integer = 0 'Serial port successfully closed
    Public Const PORT_STS_OPEN As Integer = 1 'Serial port successfully open
    Public Const PORT_STS_ERROR As Integer = 2 'Error opening the serial port
    'Constants for handling escape & end char for serial communication
    Private Const ESC As Integer = &H1B 'The common escape for most embedded posix message
    Private Const SOF As Integer = &H53 'Start of Frame  'codes processing
    Private Const EOF As Integer = &H45 'Frame delimiter  'for inter-processor comm.
    Public BaudRate As Integer, CommType As UInt32
    Public CommPort As String 'Name of COM Port at connection
    Private WithEvents CommSerial As SerialPort
    Public PortStatus As Byte = PORT_STS_CLOSED
    Private RcvMsgState As UInt16
    Private RcvDataCount As UInt16
    Private RcvDataUB(MSG_BUF_SIZE) As Byte
    Private RcvStatus As UInt32
    Public PostResp() As Byte
    Function Open() As UInt32
        Dim ReturnStatus As UInt32 = STS_SUCCESS
        ' A status left by an earlier failed Open would skip the wait below.
        If (PortStatus = PORT_STS_ERROR) Then PortStatus = PORT_STS_CLOSED

        Dim ThreadObject As New Threading.Thread(AddressOf Me.CommService)
        ThreadObject.IsBackground = True
        ThreadObject.Start()

        'Wait for thread to start. Do a hold if PortStatus is closed
        While (PortStatus = PORT_STS_CLOSED) : System.Threading.Thread.Sleep(10) : End While
        If (PortStatus <> PORT_STS_OPEN) Then ReturnStatus = STS_PORTOPENFAIL

        Return ReturnStatus

    End Function

    Function Close() As UInt32
        ' The loop in CommService exits on this value and closes the port on its own thread.
        PortStatus = PORT_STS_CLOSED
        System.Threading.Thread.Sleep(10)

        Return STS_SUCCESS
    End Function    'Close the Client Communication Port

    Sub CommService()
        CommSerial = New SerialPort()
        CommSerial.BaudRate = BaudRate 'Do not hard code this
        CommSerial.Parity = Parity.None
        CommSerial.DataBits = 8
        CommSerial.Handshake = Handshake.None
        CommSerial.PortName = CommPort

        Try
            CommSerial.Open()
        Catch
            PortStatus = PORT_STS_ERROR
            Exit Sub
        End Try
        PortStatus = PORT_STS_OPEN
        ' The handler is attached only after Open succeeds, so no data is read from a port
        ' that failed to open.
        AddHandler CommSerial.DataReceived, AddressOf CommReceive
        'Received data procesing is done via CommReceive, this sub is only called when new data is available
        While (PortStatus = PORT_STS_OPEN)
            System.Threading.Thread.Sleep(0)
        End While

        CommSerial.Close()

    End Sub

    Function PostCommand(ByVal Command() As Byte, ByVal CommandSize As UInt32)
        Dim CommandBytes As UInt32
        Dim Sym As Integer 'Signed, so an empty command runs the loop below no times
        ' Worst case every command byte is ESC and gets doubled, so 2 header + 2N data + 2
        ' trailer bytes = 2N+4, exactly the 0..2N+3 bounds. For N=3 all ESC that is 10 bytes.
        Dim SendData(CommandSize * 2 + 3) As Byte

        CommandBytes = 2
        SendData(0) = ESC
        SendData(1) = SOF
        For Sym = 0 To CommandSize - 1
            SendData(CommandBytes) = Command(Sym)
            CommandBytes = CommandBytes + 1
            ' A data ESC is sent twice so the receiver cannot read it as the start of a
            ' marker.
            If (Command(Sym) = ESC) Then
                SendData(CommandBytes) = ESC
                CommandBytes = CommandBytes + 1
            End If
        Next Sym
        SendData(CommandBytes) = ESC
        CommandBytes = CommandBytes + 1
        SendData(CommandBytes) = EOF
        ' CommandBytes is the index of the EOF byte, so the count to send is one more.
        CommSerial.Write(SendData, 0, CommandBytes + 1)

        Return STS_SUCCESS

    End Function                                        'Process Net Client posted command

    Private Sub CommReceive(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        Dim Nbytes As UInt32 = CommSerial.BytesToRead
        If Nbytes > 0 Then
            Dim MsgData(Nbytes - 1) As Byte
            CommSerial.Read(MsgData, 0, Nbytes)
            ProcComm(MsgData, Nbytes)
        End If
    End Sub

    Private Sub ProcComm(ByVal MsgData() As Byte, ByVal Nbytes As UInt32)
        Dim MsgPtr As UInt32
        Dim PostPtr As UInt32

        For MsgPtr = 0 To Nbytes - 1
            ' The states are 0 waiting for ESC, 1 expecting SOF, 2 inside a frame, 3 after an
            ' ESC inside a frame. The state lives in fields, so a frame may span several
            ' DataReceived calls.
            Select Case RcvMsgState
                Case 0
                    If (MsgData(MsgPtr) = ESC) Then
                        RcvMsgState = 1
                    End If
                Case 1
                    If (MsgData(MsgPtr) = SOF) Then
                        RcvMsgState = 2
                        RcvDataCount = 0
                        RcvStatus = COMM_STS_OK
                    ElseIf (MsgData(MsgPtr) <> ESC) Then
                        RcvMsgState = 0
                    End If
                Case 2
                    If (MsgData(MsgPtr) = ESC) Then
                        RcvMsgState = 3
                    Else
                        If (RcvDataCount < MSG_BUF_SIZE) Then
                            RcvDataUB(RcvDataCount) = MsgData(MsgPtr)
                            RcvDataCount = RcvDataCount + 1
                        Else
                            ' Bytes past MSG_BUF_SIZE are dropped, but the shortened frame is
                            ' still delivered when EOF arrives.
                            RcvStatus = COMM_STS_RCV_OVFL
                        End If
                    End If
                Case 3
                    ' ESC SOF inside a frame drops the partial data and starts a new frame.
                    If (MsgData(MsgPtr) = SOF) Then
                        RcvMsgState = 2
                        RcvDataCount = 0
                    ElseIf (MsgData(MsgPtr) = EOF) Then
                        ' The count minus one widens to Integer, so an empty frame gives -1
                        ' and a zero-length array, which is still raised.
                        ReDim PostResp(RcvDataCount - 1)
                        If RcvDataCount > 0 Then
                            For PostPtr = 0 To RcvDataCount - 1
                                PostResp(PostPtr) = RcvDataUB(PostPtr)
                            Next PostPtr
                        End If
                        ' ReDim gives a new array for each frame, so a handler that keeps an
                        ' earlier response keeps its own bytes. This runs on the serial port's
                        ' event thread.
                        RaiseEvent NewResp(PostResp)
                        RcvMsgState = 0
                    Else
                        If (RcvDataCount < MSG_BUF_SIZE) Then
                            RcvDataUB(RcvDataCount) = MsgData(MsgPtr)
                            RcvDataCount = RcvDataCount + 1
                        Else
                            RcvStatus = COMM_STS_RCV_OVFL
                        End If
                        RcvMsgState = 2
                    End If
            End Select
        Next MsgPtr

    End Sub                                 'Process Net Client received serial port message

    Sub New()
        BaudRate = 115200
        CommPort = "COM1"
    End Sub
End Class
