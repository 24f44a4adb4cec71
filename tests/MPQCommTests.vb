' Each test opens a real MPQComm on one end of its own socat pseudo-terminal pair and plays
' the device at the other end. All tests are in one class, so xunit runs them one at a time.
Public Class MPQCommTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own temp path prefix, so socat's two links (Link &amp; "A" and Link
    ''' &amp; "B") name a pseudo-terminal pair that no other test shares.
    ''' </summary>
    Private ReadOnly Link As String = Path.Combine(Path.GetTempPath(), "mpqcomm-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Socat As Process
    Private ReadOnly Device As SerialPort
    Private WithEvents Comm As New MPQComm
    Private ReadOnly Responses As New BlockingCollection(Of Byte())

    Public Sub New()
        Socat = Process.Start("socat", $"pty,raw,echo=0,link={Link}A pty,raw,echo=0,link={Link}B")
        ' The links appear only after socat starts. WaitUntil returns after 5 s without throwing,
        ' so if socat is slow the failure shows up when Device.Open runs.
        WaitUntil(Function() File.Exists(Link & "A") AndAlso File.Exists(Link & "B"))
        ' The 5000 ms ReadTimeout makes Device.ReadByte throw instead of hanging when MPQComm
        ' writes fewer bytes than a test expects.
        Device = New SerialPort(Link & "B") With {.ReadTimeout = 5000}
        Device.Open()
        Comm.CommPort = Link & "A"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Comm.Close()
        Device.Close()
        Socat.Kill()
        Socat.WaitForExit()
    End Sub

    Private Shared Sub WaitUntil(Condition As Func(Of Boolean))
        Dim Deadline = DateTime.Now.AddSeconds(5)
        ' Checks the condition every 10 ms and stops once it is true or the deadline passes,
        ' leaving the caller's assertion to report a timeout.
        While Not Condition() AndAlso DateTime.Now < Deadline
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Private Sub Comm_NewResp(RespData() As Byte) Handles Comm.NewResp
        ' The handler may run off the test thread, so responses are queued here and NextResp takes
        ' them in order.
        Responses.Add(RespData)
    End Sub

    Private Shared Function Hex(Text As String) As Byte()
        ' For example, "01 1B 02" gives {&H01, &H1B, &H02}, and "" gives an empty array because
        ' empty entries are removed.
        Return Text.Split(" "c, StringSplitOptions.RemoveEmptyEntries).Select(Function(Pair) Convert.ToByte(Pair, 16)).ToArray()
    End Function

    Private Sub Send(Data() As Byte)
        Device.Write(Data, 0, Data.Length)
    End Sub

    Private Function NextResp() As Byte()
        Dim Resp As Byte() = Nothing
        ' TryTake waits up to 5000 ms. If nothing arrives, Resp stays Nothing and the assertion
        ' fails.
        Assert.True(Responses.TryTake(Resp, 5000), "no NewResp within 5 s")
        Return Resp
    End Function

    ' True while this process still holds the pseudo-terminal behind MPQComm's end.
    Private Function PortHeld() As Boolean
        Dim Pty = New FileInfo(Link & "A").LinkTarget
        ' Compares the pty path behind Link & "A" with the target of every descriptor this process
        ' has open, which relies on Linux's /proc.
        Return Directory.GetFiles("/proc/self/fd").Any(Function(Fd) New FileInfo(Fd).LinkTarget = Pty)
    End Function

    <Fact>
    Public Sub OpenFailsOnAMissingPathThenSucceedsOnAPort()
        Comm.CommPort = Link & "-missing"
        Assert.Equal(Of Long)(MPQComm.STS_PORTOPENFAIL, Comm.Open())
        Assert.Equal(Of Long)(MPQComm.PORT_STS_ERROR, Comm.PortStatus)
        Comm.CommPort = Link & "A"
        Assert.Equal(Of Long)(MPQComm.STS_SUCCESS, Comm.Open())
        Assert.Equal(Of Long)(MPQComm.PORT_STS_OPEN, Comm.PortStatus)
    End Sub

    <Fact>
    Public Sub PostCommandWritesTheFrameWithEachEscDoubled()
        Comm.Open()
        Comm.PostCommand(Hex("01 1B 02"), 3)
        Comm.PostCommand(Hex(""), 0)
        ' The command 01 1B 02 becomes 1B 53, 01, 1B 1B, 02, 1B 45. The empty command still yields
        ' a bare 1B 53 1B 45 frame.
        Dim Expected = Hex("1B 53 01 1B 1B 02 1B 45 1B 53 1B 45")
        Dim Written = Expected.Select(Function(B) CByte(Device.ReadByte())).ToArray()
        Assert.Equal(Expected, Written)
        ' The pause lets any stray extra bytes arrive, so a zero BytesToRead shows that nothing
        ' follows the two frames.
        Threading.Thread.Sleep(100)
        Assert.Equal(0, Device.BytesToRead)
    End Sub

    <Fact>
    Public Sub AFrameFromTheDeviceRaisesNewRespWithItsData()
        Comm.Open()
        Send(Hex("1B 53 01 02 1B 45"))
        Assert.Equal(Hex("01 02"), NextResp())
        Assert.Equal(Hex("01 02"), Comm.PostResp)
    End Sub

    <Fact>
    Public Sub CloseReleasesThePortAndItOpensAgain()
        Comm.Open()
        Assert.True(PortHeld())
        Assert.Equal(Of Long)(MPQComm.STS_SUCCESS, Comm.Close())
        ' Polls so the descriptor can be released after Close returns, before the check on the
        ' next line.
        WaitUntil(Function() Not PortHeld())
        Assert.False(PortHeld())
        Assert.Equal(Of Long)(MPQComm.STS_SUCCESS, Comm.Open())
        Assert.True(PortHeld())
    End Sub

    ' A "|" in Sent marks a pause, so the frame reaches MPQComm in several reads.
    <Theory>
    <InlineData("41 1B 45 1B 1B 53 07 1B 45", "07")>
    <InlineData("1B 53 01 1B|1B 02 1B|45", "01 1B 02")>
    <InlineData("1B 53 01 02 1B 53 03 1B 45", "03")>
    <InlineData("1B 53 1B 45", "")>
    Public Sub ReceiveRules(Sent As String, Expected As String)
        Comm.Open()
        ' The rows cover four cases: bytes before a start are ignored, a doubled 1B split across
        ' reads decodes to one 1B, a second start discards earlier data, and an empty frame still
        ' raises NewResp.
        For Each Part In Sent.Split("|"c)
            Send(Hex(Part))
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(Hex(Expected), NextResp())
    End Sub

    <Fact>
    Public Sub DataPastMsgBufSizeIsDroppedAndTheFrameStillDelivered()
        Comm.Open()
        Dim Data = Enumerable.Repeat(CByte(&H41), MPQComm.MSG_BUF_SIZE)
        ' The 41 bytes fill exactly MSG_BUF_SIZE, so both 42 bytes fall past the buffer and are
        ' dropped, while 1B 45 still delivers the 41 bytes.
        Send(Hex("1B 53").Concat(Data).Concat(Hex("42 42 1B 45")).ToArray())
        Assert.Equal(Data, NextResp())
    End Sub
End Class
