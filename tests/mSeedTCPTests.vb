''' <summary>
''' Drives mSeedTCP as a COM client does, WithEvents, against the device stand-in on 127.0.0.1.
''' </summary>
Public Class mSeedTCPTests
    Implements IDisposable

    ''' <summary>
    ''' This is the longest wait, in milliseconds, for an event before a test fails. A missing event
    ''' therefore fails the test instead of hanging it.
    ''' </summary>
    Const WAIT_MS As Integer = 10000

    Private WithEvents Seed As New mSeedTCP()
    Private ReadOnly Device As New DeviceStub.Device()
    ''' <summary>
    ''' The event handlers fill this collection and ScanResponse's. Tests take from them with
    ''' TryTake and a timeout, or read them after a call that must already have raised the events.
    ''' </summary>
    Private ReadOnly Responses As New BlockingCollection(Of Tuple(Of Integer, Byte(), Boolean))
    Private ReadOnly Scans As New BlockingCollection(Of String())
    ''' <summary>
    ''' This is how many indices Dispose disconnects. ConnectAll sets it, or a test sets it directly
    ''' before calling Init itself.
    ''' </summary>
    Private NrConnections As Integer

    Public Sub New()
        Device.Start(0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For i As Integer = 0 To (NrConnections - 1)
            Seed.Disconnect(i)
        Next
        Device.Stop()
    End Sub

    Private Sub OnCommandResponse(ByVal ConnectionIndex As Integer, ByRef Response() As Byte, ByVal TimeoutExpired As Boolean) Handles Seed.CommandResponse
        Responses.Add(Tuple.Create(ConnectionIndex, Response, TimeoutExpired))
    End Sub

    Private Sub OnScanResponse(ByRef HostFound() As String) Handles Seed.ScanResponse
        Scans.Add(HostFound)
    End Sub

    Private Sub ConnectAll(ByVal Count As Integer)
        NrConnections = Count
        Assert.Equal(0, Seed.Init(Count, 4, 8))
        For i As Integer = 0 To (Count - 1)
            Assert.Equal(0, Seed.Connect(i, "127.0.0.1", Device.Port, 1000))
        Next
    End Sub

    Private Function NextResponse() As Tuple(Of Integer, Byte(), Boolean)
        Dim Response As Tuple(Of Integer, Byte(), Boolean) = Nothing
        Assert.True(Responses.TryTake(Response, WAIT_MS), "no CommandResponse came")
        Return Response
    End Function

    ''' <summary>
    ''' Port 0 makes the OS choose a free port. Stopping the listener right away leaves nothing
    ''' listening there, so Connect and Scan against that port fail.
    ''' </summary>
    Private Shared Function ClosedPort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        ClosedPort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    <Fact>
    Public Sub InitChecksItsSizes()
        ' Zero connections is accepted. A negative count, or 0 for either of the other two sizes,
        ' returns 1.
        Assert.Equal(0, Seed.Init(2, 4, 8))
        Assert.Equal(0, Seed.Init(0, 4, 8))
        Assert.Equal(1, Seed.Init(-1, 4, 8))
        Assert.Equal(1, Seed.Init(1, 0, 8))
        Assert.Equal(1, Seed.Init(1, 4, 0))
    End Sub

    <Fact>
    Public Sub HostAddressesAreIPAddresses()
        Dim Addresses() As String = Seed.HostAddresses()
        Assert.NotEmpty(Addresses)
        Assert.All(Addresses, Sub(Address) Assert.True(IPAddress.TryParse(Address, Nothing), Address))
    End Sub

    <Fact>
    Public Sub BlockingScanFindsOnlyTheListeningHost()
        Dim Hosts() As String = {"127.0.0.1", "127.0.0.2"}
        Assert.Equal({"127.0.0.1"}, Seed.Scan(Hosts, Device.Port, 500, True))
        Assert.Equal({""}, Seed.Scan(Hosts, ClosedPort(), 500, True))
    End Sub

    <Fact>
    Public Sub NonBlockingScanReportsThroughScanResponse()
        Dim Hosts() As String = {"127.0.0.1", "127.0.0.2"}
        Dim Found() As String = Nothing
        ' A non-blocking scan returns only the marker at once. The real result comes later through
        ' ScanResponse.
        Assert.Equal({"SCAN_IN_PROGRESS"}, Seed.Scan(Hosts, Device.Port, 500, False))
        Assert.True(Scans.TryTake(Found, WAIT_MS), "no ScanResponse came")
        Assert.Equal({"127.0.0.1"}, Found)
        ' An empty list ends at once; its ScanResponse must still come.
        Assert.Equal({"SCAN_IN_PROGRESS"}, Seed.Scan(New String() {}, Device.Port, 500, False))
        Assert.True(Scans.TryTake(Found, WAIT_MS), "no ScanResponse came for an empty list")
        Assert.Equal({""}, Found)
    End Sub

    <Fact>
    Public Sub ConnectSucceedsOnlyWhereTheDeviceListens()
        NrConnections = 1
        Assert.Equal(0, Seed.Init(1, 4, 8))
        ' A failed Connect returns 1 and leaves the index disconnected, so the same index can be
        ' connected again on the next lines.
        Assert.Equal(1, Seed.Connect(0, "127.0.0.1", ClosedPort(), 200))
        Assert.False(Seed.IsConnected(0))
        Assert.Equal(0, Seed.Connect(0, "127.0.0.1", Device.Port, 1000))
        Assert.True(Seed.IsConnected(0))
        ' Connect on a connected index: one pair of threads alone serves the ring, so each
        ' command is answered once and in order.
        Assert.Equal(0, Seed.Connect(0, "127.0.0.1", Device.Port, 1000))
        For Value As Byte = 1 To 40
            Assert.Equal(0, Seed.SendCommand(0, {Value, 0, 0, 0}, 1000, False, False))
        Next
        Assert.Equal(0, Seed.Disconnect(0))
        Assert.Equal(Enumerable.Range(2, 40).Select(Function(V) CByte(V)), Responses.Select(Function(R) R.Item2(0)))
    End Sub

    <Fact>
    Public Sub BlockingCommandGetsItsReplyInTheBuffer()
        ConnectAll(1)
        Dim Buf() As Byte = {1, 2, 255, 0}
        Assert.Equal(0, Seed.SendCommand(0, Buf, 1000, True, False))
        ' Each byte comes back plus one, so 255 wraps to 0 and 0 becomes 1.
        Assert.Equal(New Byte() {2, 3, 0, 1}, Buf)
    End Sub

    <Fact>
    Public Sub NonBlockingRepliesComeInOrderWithTheirConnectionIndex()
        ConnectAll(2)
        For Each Value As Byte In {10, 20, 30}
            Assert.Equal(0, Seed.SendCommand(0, {Value, Value, Value, Value}, 1000, False, False))
            Assert.Equal(0, Seed.SendCommand(1, {Value, 0, 0, 0}, 1000, False, False))
        Next
        ' This holds the first byte expected next on each index. It starts at 11, the reply to 10,
        ' and rises by 10 per reply. Only the order within one index is checked, so the two
        ' indices may interleave.
        Dim NextValue() As Byte = {11, 11}
        For i As Integer = 1 To 6
            Dim Response As Tuple(Of Integer, Byte(), Boolean) = NextResponse()
            Dim V As Byte = NextValue(Response.Item1)
            Assert.False(Response.Item3)
            ' On index 1 the zero bytes come back as 1, which tells the two indices' replies
            ' apart.
            Assert.Equal(If(Response.Item1 = 0, New Byte() {V, V, V, V}, New Byte() {V, 1, 1, 1}), Response.Item2)
            NextValue(Response.Item1) += CByte(10)
        Next
    End Sub

    <Fact>
    Public Sub IgnoredResponseIsNotReported()
        ConnectAll(1)
        Assert.Equal(0, Seed.SendCommand(0, {5, 5, 5, 5}, 1000, False, True))
        Dim Buf() As Byte = {7, 7, 7, 7}
        Assert.Equal(0, Seed.SendCommand(0, Buf, 1000, True, False))
        ' The ignored reply would have been {6, 6, 6, 6}. Getting {8, 8, 8, 8} here shows that it
        ' did not take the blocking command's place.
        Assert.Equal(New Byte() {8, 8, 8, 8}, Buf)
        Assert.Equal(0, Seed.Disconnect(0))
        Assert.Empty(Responses)
    End Sub

    <Fact>
    Public Sub LostDeviceIsReportedAsTimedOutResponse()
        ConnectAll(1)
        ' Stop closes the listener and every connection, so the device cannot be reached again.
        ' The failure shows up as a timed-out CommandResponse holding the single byte 0, and the
        ' index ends up disconnected.
        Device.Stop()
        Assert.Equal(0, Seed.SendCommand(0, {1, 1, 1, 1}, 1000, False, False))
        Dim Response As Tuple(Of Integer, Byte(), Boolean) = NextResponse()
        Assert.True(Response.Item3)
        Assert.Equal(New Byte() {0}, Response.Item2)
        Assert.False(Seed.IsConnected(0))
    End Sub

    <Fact>
    Public Sub DroppedConnectionIsMadeAgain()
        ConnectAll(1)
        ' DropConnections leaves the listener running, so the blocking send still gets its reply
        ' and the index reports as connected afterwards.
        Device.DropConnections()
        Dim Buf() As Byte = {1, 2, 3, 4}
        Assert.Equal(0, Seed.SendCommand(0, Buf, 1000, True, False))
        Assert.Equal(New Byte() {2, 3, 4, 5}, Buf)
        Assert.True(Seed.IsConnected(0))
    End Sub

    <Fact>
    Public Sub DisconnectAnswersQueuedCommandsFirst()
        ConnectAll(1)
        For Value As Byte = 1 To 5
            Assert.Equal(0, Seed.SendCommand(0, {Value, 0, 0, 0}, 1000, False, False))
        Next
        Assert.Equal(0, Seed.Disconnect(0))
        ' The five responses are counted right after Disconnect, without waiting, so they must all
        ' have been raised before it returned.
        Assert.Equal(5, Responses.Count)
        Assert.False(Seed.IsConnected(0))
        ' Disconnecting an index that is already disconnected still returns 0.
        Assert.Equal(0, Seed.Disconnect(0))
        Assert.Equal(0, Seed.Connect(0, "127.0.0.1", Device.Port, 1000))
        ' These calls take the five earlier responses, so the next NextResponse returns the reply
        ' to the command sent after reconnecting.
        For i As Integer = 1 To 5
            NextResponse()
        Next
        Assert.Equal(0, Seed.SendCommand(0, {9, 9, 9, 9}, 1000, False, False))
        Assert.Equal(New Byte() {10, 10, 10, 10}, NextResponse().Item2)
    End Sub

End Class
