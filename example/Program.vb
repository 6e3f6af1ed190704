''' <summary>
''' Does a COM client's part with mSeedTCP, as there is no COM here. Arguments: host, port, then
''' the command's bytes, e.g. 127.0.0.1 5000 1 2 255.
''' </summary>
Module Program
    WithEvents Seed As New mSeedTCP()
    ''' <summary>
    ''' OnScanResponse sets this event. Main waits on it before connecting because Scan with False
    ''' for its last argument returns before the scan has finished. The found hosts arrive only
    ''' through ScanResponse.
    ''' </summary>
    ReadOnly ScanDone As New ManualResetEvent(False)

    Sub Main(ByVal Args() As String)
        Dim Host As String = Args(0)
        Dim Port As Integer = CInt(Args(1))
        ' Each argument after the port goes through CByte, so it must lie in 0 to 255. The number
        ' of these bytes becomes the command length that Init gets on the next line.
        Dim Command() As Byte = Args.Skip(2).Select(Function(Arg) CByte(Arg)).ToArray()

        Console.WriteLine("Init: " & Seed.Init(1, Command.Length, 8))
        Console.WriteLine("HostAddresses: " & String.Join(", ", Seed.HostAddresses()))
        Console.WriteLine("Scan: " & String.Join(", ", Seed.Scan({Host}, Port, 500, False)))
        ScanDone.WaitOne()
        Console.WriteLine("Connect: " & Seed.Connect(0, Host, Port, 1000))

        ' A blocking SendCommand writes the reply into the array it is given, so it gets a copy.
        ' Command keeps the original bytes for the later calls.
        Dim Buf() As Byte = CType(Command.Clone(), Byte())
        Console.WriteLine("SendCommand, blocking: " & Seed.SendCommand(0, Buf, 1000, True, False) &
                          "; reply " & String.Join(" ", Buf))
        ' These non-blocking sends print only their return codes. Their replies are printed later
        ' by OnCommandResponse.
        For i As Integer = 1 To 2
            Console.WriteLine("SendCommand, non-blocking: " & Seed.SendCommand(0, Command, 1000, False, False))
        Next
        ' With the last argument True, no CommandResponse is raised for this command.
        Console.WriteLine("SendCommand, IgnoreResponse: " & Seed.SendCommand(0, Command, 1000, False, True))
        Console.WriteLine("IsConnected: " & Seed.IsConnected(0))
        ' Disconnect answers the commands still queued before it returns, so their CommandResponse
        ' lines print before this one.
        Console.WriteLine("Disconnect: " & Seed.Disconnect(0))
    End Sub

    Sub OnCommandResponse(ByVal ConnectionIndex As Integer, ByRef Response() As Byte, ByVal TimeoutExpired As Boolean) Handles Seed.CommandResponse
        Console.WriteLine("CommandResponse, index " & ConnectionIndex & ": " & String.Join(" ", Response) &
                          If(TimeoutExpired, " (timed out)", ""))
    End Sub

    Sub OnScanResponse(ByRef HostFound() As String) Handles Seed.ScanResponse
        Console.WriteLine("ScanResponse: " & String.Join(", ", HostFound))
        ScanDone.Set()
    End Sub
End Module
