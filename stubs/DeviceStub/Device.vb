''' <summary>
''' Stand-in for the device that SeedTCPlibv2 talks to; it is not the device. It listens on
''' 127.0.0.1, serves several connections at once and answers every byte that it reads with that
''' byte plus one (255 gives 0), so that a reply can be told from its command.
''' </summary>
Public Class Device
    Dim Listener As TcpListener
    Dim Clients As New List(Of TcpClient)

    Public ReadOnly Property Port As Integer

    Public Shared Sub Main(ByVal Args() As String)
        Dim Stub As New Device()
        Stub.Start(CInt(Args(0)))
        Console.WriteLine("Device stand-in listening on 127.0.0.1:" & Stub.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Port 0 takes a free port, which Port then tells.
    ''' </summary>
    Public Sub Start(ByVal ListenPort As Integer)
        Listener = New TcpListener(IPAddress.Loopback, ListenPort)
        Listener.Start()
        _Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim AcceptThread As New Thread(AddressOf AcceptLoop)
        AcceptThread.IsBackground = True
        AcceptThread.Start()
    End Sub

    Private Sub AcceptLoop()
        Try
            While True
                Dim Client As TcpClient = Listener.AcceptTcpClient()
                SyncLock Clients
                    Clients.Add(Client)
                End SyncLock
                Dim ServeThread As New Thread(Sub() Serve(Client))
                ServeThread.IsBackground = True
                ServeThread.Start()
            End While
        Catch
            'The listener was stopped.
        End Try
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Dim Buf(255) As Byte
        Try
            Dim Stream As NetworkStream = Client.GetStream()
            Dim N As Integer = Stream.Read(Buf, 0, Buf.Length)
            While N > 0
                For i As Integer = 0 To (N - 1)
                    Buf(i) = CByte((Buf(i) + 1) And 255)
                Next
                Stream.Write(Buf, 0, N)
                N = Stream.Read(Buf, 0, Buf.Length)
            End While
        Catch
            'The connection was dropped.
        End Try
        Client.Close()
    End Sub

    ''' <summary>
    ''' Closes every open connection and keeps listening.
    ''' </summary>
    Public Sub DropConnections()
        SyncLock Clients
            For Each Client As TcpClient In Clients
                Client.Close()
            Next
            Clients.Clear()
        End SyncLock
    End Sub

    Public Sub [Stop]()
        Listener.Stop()
        DropConnections()
    End Sub
End Class
