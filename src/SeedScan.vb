' Finds which hosts in a list both answer a ping and accept a TCP connection on a given port,
' working on one background thread. StartAsync launches Scan, which starts every ping
' asynchronously and waits until the shared counter NrHostPinged reaches the host count. It then
' tries a TCP connection to each answering address in turn. Replies reach PingedList through
' OnPingCompletion on other threads, while a ping that fails to start bumps the counter itself.
' The result is raised through Completed and kept for WaitScanCompletion.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net.NetworkInformation
Imports Microsoft.VisualBasic


Public Class SeedScan
    '------------ Events ------------------------------
    Public Event Completed(ByRef HostFound() As String)

    '-------- CONSTANTS ----------------------------------------
    Private Const CONNECTION_SUCCESS As Integer = 0
    Private Const CONNECTION_TIMEOUT As Integer = 1
    Private Const CONNECTION_FAILED As Integer = 2

    '-------- VARIABLES ------------------------------------------
    Dim Result() As String
    Dim ScanThread As Thread
    Dim NrHostPinged As Integer
    Dim PingedList() As String
    Dim HostFoundList As New ArrayList


    Public Function StartAsync(ByVal HostList() As String,
                ByVal Port As Integer, ByVal Timeout As Integer) As Integer

        ' The lambda carries the arguments into Scan on the new thread; IsBackground keeps the
        ' thread from holding the process open.
        ScanThread = New Thread(Sub() Scan(HostList, Port, Timeout))
        ScanThread.IsBackground = True
        ScanThread.Start()

        Return 0

    End Function


    Private Function Scan(ByVal HostList() As String,
                          ByVal Port As Integer,
                          ByVal Timeout As Integer) As Integer

        NrHostPinged = 0
        ' One slot per host, filled in reply order rather than host order; a ping that failed to
        ' start leaves its slot Nothing.
        ReDim PingedList(HostList.Length - 1)

        For i As Integer = 0 To (HostList.Length - 1)
            Ping(HostList(i), Timeout)
            Thread.Sleep(3)
        Next

        ' Ends once every ping has counted itself, either in OnPingCompletion or in the Catch in
        ' Ping.
        While NrHostPinged < HostList.Length
            Thread.Sleep(10)
        End While

        For i As Integer = 0 To (HostList.Length - 1)
            ' VB string comparison treats Nothing as empty, so failed pings and unanswered ones
            ' are both skipped here.
            If PingedList(i) <> "" Then
                If (TryConnect(PingedList(i), Port, Timeout) = CONNECTION_SUCCESS) Then
                    HostFoundList.Add(PingedList(i))
                End If
            End If
        Next

        If HostFoundList.Count = 0 Then
            ' When no host is found the result is a one-element array holding an empty string,
            ' never an empty array.
            Result = {""}
        Else
            ReDim Result(0 To HostFoundList.Count - 1)

            For i As Integer = 0 To (HostFoundList.Count - 1)
                Result(i) = HostFoundList.Item(i)
            Next
        End If

        RaiseEvent Completed(Result)

        Return 0

    End Function

    Public Function WaitScanCompletion() As String()
        If ScanThread.IsAlive Then
            ScanThread.Join()
        End If

        Return (Me.Result)
    End Function

    Private Sub Ping(ByVal Host As String, ByVal Timeout As Integer)

        Dim pingSender As New Ping()
        AddHandler pingSender.PingCompleted, AddressOf OnPingCompletion

        Try
            pingSender.SendAsync(Host, Timeout, Nothing)
        Catch ex As Exception
            pingSender.Dispose()
            Interlocked.Increment(NrHostPinged)
        End Try

    End Sub

    Private Sub OnPingCompletion(ByVal Sender As Object, ByVal EventArgs As PingCompletedEventArgs)
        ' The lock keeps two replies that complete together from writing the same slot.
        SyncLock PingedList
            If (EventArgs.Reply IsNot Nothing AndAlso EventArgs.Reply.Status = IPStatus.Success) Then
                ' NrHostPinged doubles as the next free slot, so with three hosts the first reply
                ' lands in slot 0, whichever host sent it.
                PingedList(NrHostPinged) = EventArgs.Reply.Address.ToString()
            Else
                PingedList(NrHostPinged) = ""
            End If
            Interlocked.Increment(NrHostPinged)
        End SyncLock
        CType(Sender, Ping).Dispose()
    End Sub

    Private Function TryConnect(ByVal Host As String, ByVal Port As Integer, ByVal msTimeout As Integer) As Integer
        Dim msElapsed As Integer = 0
        Dim Client As New TcpClient()

        Try
            Client.BeginConnect(Host, Port, Nothing, Nothing)

            While Not Client.Connected
                Thread.Sleep(10)
                msElapsed += 10
                ' Polls every 10 ms: with msTimeout 100 the 11th poll reaches 110 and gives up. A
                ' connection that succeeds is closed at once, since only reachability is checked.
                If msElapsed > msTimeout Then
                     Client.Close()
                     Return CONNECTION_TIMEOUT
                End If
            End While
        Catch ex As Exception
            Return CONNECTION_FAILED
        End Try

        Client.Close()
        Return CONNECTION_SUCCESS

    End Function


End Class
