' Opens the port named as the first argument, posts the command given as hex bytes in the
' other arguments, prints each response as hex, and closes the port.
Module Program
    Private WithEvents Comm As New MPQComm.MPQComm

    Sub Main(Args() As String)
        Comm.CommPort = Args(0)
        If Comm.Open() <> MPQComm.MPQComm.STS_SUCCESS Then
            Console.WriteLine("Cannot open " & Args(0))
            Environment.Exit(1)
        End If
        Dim Command = Args.Skip(1).Select(Function(Pair) Convert.ToByte(Pair, 16)).ToArray()
        Comm.PostCommand(Command, Command.Length)
        Threading.Thread.Sleep(500)
        Comm.Close()
    End Sub

    Private Sub Comm_NewResp(RespData() As Byte) Handles Comm.NewResp
        Console.WriteLine("Response: " & BitConverter.ToString(RespData).Replace("-", " "))
    End Sub
End Module
