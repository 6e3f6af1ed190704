' Runs a fixed-length request/response exchange over one TCP connection, using a ring of
' preallocated command slots shared by caller threads and two worker threads. SendCommand writes
' into the ring under QueueLock. CommandManager sends each slot, reads the reply back into the
' same buffer, and then either releases a blocking caller or hands a copy to ResponseQueue.
' CommandResponseManager drains that queue and raises CommandResponse. Init must come before
' Connect, because CmdLen and CmdQueueLen size the ring.
Imports System.Net.Sockets
Imports System.Collections.Generic
Imports System.Threading
Imports Microsoft.VisualBasic
Imports System.Net.NetworkInformation

Public Class SeedTCP
    'Variables that are used as read only by the command response thread

    Public Event CommandResponse(ByVal ConnectionIndex As Integer, ByRef Response() As Byte, ByVal TimeoutExpired As Boolean)

    'Variables that are used in read/write by the command response thread (protected by mutex)
    Dim Connected As Boolean
    Dim ConnectionIdx As Integer
    Dim CmdQueueLen As Integer
    Dim CmdLen As Integer

    'Connection status constants
    Private Const CONNECTION_SUCCESS As Integer = 0
    Private Const CONNECTION_TIMEOUT As Integer = 1
    Private Const CONNECTION_FAILED As Integer = 2

    'Command status constants
    Private Const COMMAND_SUCCESS As Integer = 0
    Private Const COMMAND_TIMEOUT As Integer = 1
    Private Const COMMAND_ENQUEUE_FAILED As Integer = 2

    Private Const RECONNECTION_TIMEOUT_MS As Integer = 3000

    Dim Client As TcpClient
    Dim Stream As NetworkStream

    Dim QueueLock As Object

    Dim cmdThread As Thread
    Dim cmdResThread As Thread

    Dim cmdThreadCancelRequest As Boolean
    Dim cmdResThreadCancelRequest As Boolean

    Dim CommandQueue As cmdQueue 'Variable that can be read and written by the two threads
    Dim ResponseQueue As Queue

    Dim HostAddress As String
    Dim HostPort As Integer

    Public Sub Init(ByVal ConnectionIndex As Integer, ByVal CommandLength As Integer, ByVal CommandQueueLength As Integer)
        Me.ConnectionIdx = ConnectionIndex
        Me.CmdLen = CommandLength
        Me.CmdQueueLen = CommandQueueLength
    End Sub

    ''' <summary>
    ''' Makes the command ring and the response queue anew, connects within msTimeout and starts
    ''' the two threads, so Connect works again after Disconnect. A connection still open is
    ''' first closed through Disconnect, so its threads never serve the new ring beside new ones.
    ''' </summary>
    Public Function Connect(ByVal Host As String, ByVal Port As Integer, ByVal msTimeout As Integer) As Integer
        Disconnect()
        Me.HostAddress = Host
        Me.HostPort = Port

        QueueLock = New Object
        CommandQueue = New cmdQueue
        ' Every slot gets its own CmdLen buffer up front, so SendCommand and CommandManager only
        ' copy into arrays that already exist.
        ReDim CommandQueue.Command(Me.CmdQueueLen - 1)
        For i As Integer = 0 To (Me.CmdQueueLen - 1)
            CommandQueue.Command(i) = New cmd(Me.CmdLen)
        Next
        ' Synchronized because the command thread enqueues while the response thread dequeues.
        ResponseQueue = Queue.Synchronized(New Queue)

        Dim ErrCode As Integer = Reconnect(msTimeout)
        If ErrCode <> CONNECTION_SUCCESS Then Return ErrCode

        ' Both flags are cleared before the threads start, so a cancel left over from an earlier
        ' Disconnect does not stop them at once.
        cmdThreadCancelRequest = False
        cmdResThreadCancelRequest = False
        cmdThread = New Thread(AddressOf CommandManager)
        cmdThread.IsBackground = True
        cmdResThread = New Thread(AddressOf CommandResponseManager)
        cmdResThread.IsBackground = True
        cmdResThread.Start()
        cmdThread.Start()

        Return CONNECTION_SUCCESS
    End Function

    ''' <summary>
    ''' Polls every 50 ms for up to msTimeout, by default RECONNECTION_TIMEOUT_MS with about 61
    ''' polls, before returning CONNECTION_TIMEOUT.
    ''' </summary>
    Private Function Reconnect(Optional ByVal msTimeout As Integer = RECONNECTION_TIMEOUT_MS) As Integer
        Dim ElapsedTime As Integer = 0

        Try
            ' On first use Stream and Client are still Nothing; the exception this raises is
            ' swallowed.
            Stream.Close()
            Client.Close()
        Catch
            'Do nothing...
        End Try

        Client = New TcpClient

        Try
            Client.BeginConnect(Me.HostAddress, HostPort, Nothing, Nothing)

            ' The BeginConnect callback is unused and Connected is polled instead; an exception
            ' from BeginConnect or GetStream ends as CONNECTION_FAILED.
            While Not Client.Connected
                Thread.Sleep(50)
                ElapsedTime += 50
                If (ElapsedTime > msTimeout) Then
                    Client.Close()
                    Connected = False
                    Return CONNECTION_TIMEOUT
                End If
            End While

            Stream = Client.GetStream()
            Connected = True

        Catch ex As Exception
            Connected = False
            Return CONNECTION_FAILED
        End Try

        Return CONNECTION_SUCCESS

    End Function

    Public Function Disconnect() As Integer

        If Connected Then

            ' Commands still pending are sent first. Once the ring is empty, the command thread
            ' sees the cancel and joins the response thread, so this Join returns only after both
            ' threads have ended.
            If cmdThread.IsAlive Then
                cmdThreadCancelRequest = True
                cmdThread.Join()
            End If

            Try
                Stream.Close()
                Client.Close()
                Connected = False

            Catch
                'Do nothing...
            End Try
        End If

        Return 0

    End Function

    Public Function IsConnected() As Boolean
        Return Connected
    End Function

    'Return: 0 success, 1 timeout error
    Public Function SendCommand(ByRef cmdBuf() As Byte, ByVal msTimeout As Integer, ByVal Blocking As Boolean, ByVal IgnoreResponse As Boolean) As Integer

        Dim wIdx As Integer

        Dim ErrCode As Integer = COMMAND_SUCCESS

        ' QueueLock serialises callers so that only one writes the ring and wIdx at a time; a
        ' blocking caller keeps it until its reply arrives.
        SyncLock QueueLock

            If Blocking Then
                ' A blocking command first waits for the ring to drain, so it runs alone and its
                ' reply can be taken from its own slot.
                If WaitQueueEmpty() > 0 Then
                    ErrCode = COMMAND_ENQUEUE_FAILED
                End If
            Else
                ' While the ring is full this waits as long as the link is up; on a dropped link
                ' the command is refused.
                While CommandQueue.NrPendingCommands = CmdQueueLen
                    If Connected Then
                        Thread.Sleep(50)
                    Else
                        ErrCode = COMMAND_ENQUEUE_FAILED
                        Exit While
                    End If
                End While
            End If

            If ErrCode <> COMMAND_ENQUEUE_FAILED Then


                wIdx = CommandQueue.wIdx
                Array.Copy(cmdBuf, CommandQueue.Command(wIdx).Data, Me.CmdLen)
                CommandQueue.Command(wIdx).msTimeout = msTimeout
                CommandQueue.Command(wIdx).Blocking = Blocking
                CommandQueue.Command(wIdx).IgnoreResponse = IgnoreResponse

                Interlocked.Increment(CommandQueue.NrPendingCommands)

                ' Wraps the write index: with CmdQueueLen 4, a wIdx of 3 becomes 4 and is reset to
                ' 0.
                CommandQueue.wIdx += 1
                If CommandQueue.wIdx = Me.CmdQueueLen Then
                    CommandQueue.wIdx = 0
                End If

                If Blocking Then
                    If (WaitQueueEmpty() > 0) Then
                        ErrCode = COMMAND_TIMEOUT
                    ElseIf (IgnoreResponse = False) Then
                        ' CommandManager reads the reply into the slot's Data in place, so this
                        ' copies the reply back over the caller's ByRef buffer.
                        Array.Copy(CommandQueue.Command(wIdx).Data, cmdBuf, Me.CmdLen)
                    End If
                End If

            End If

        End SyncLock

        Return ErrCode


    End Function

    Private Function WaitQueueEmpty() As Integer
        While CommandQueue.NrPendingCommands > 0
            If Connected Then
                Thread.Sleep(10)
            Else
                Return 1
            End If
        End While
        Return 0
    End Function

    Private Sub CommandManager()

        While True

            ' Cancellation is checked only when the ring is empty, so every queued command is sent
            ' before the thread stops.
            If CommandQueue.NrPendingCommands > 0 Then

                Try
                    Stream.WriteTimeout = CommandQueue.Command(CommandQueue.rIdx).msTimeout
                    Stream.ReadTimeout = CommandQueue.Command(CommandQueue.rIdx).msTimeout

                    Stream.Write(CommandQueue.Command(CommandQueue.rIdx).Data, 0, Me.CmdLen)
                    ' The reply overwrites the command bytes in the same slot, which SendCommand
                    ' relies on for blocking calls.
                    Stream.ReadExactly(CommandQueue.Command(CommandQueue.rIdx).Data, 0, Me.CmdLen)

                Catch ex As Exception
                    ' The Integer from Reconnect is read as a Boolean. Any nonzero code (timeout
                    ' or failure) takes this branch: it queues a Nothing marker for a non-blocking
                    ' command and stops both threads. A zero code retries the same slot without
                    ' moving rIdx.
                    If Reconnect() Then
                        If (Not CommandQueue.Command(CommandQueue.rIdx).Blocking) Then
                            Me.ResponseQueue.Enqueue(Nothing)
                        End If
                        Me.cmdResThreadCancelRequest = True
                        Me.cmdResThread.Join()
                        Exit While
                    Else
                        Continue While
                    End If

                End Try

                If CommandQueue.Command(CommandQueue.rIdx).Blocking Then
                    ' For a blocking slot the decrement alone releases the waiting SendCommand,
                    ' which then copies the reply itself.
                    Interlocked.Decrement(CommandQueue.NrPendingCommands)
                ElseIf CommandQueue.Command(CommandQueue.rIdx).IgnoreResponse = False Then
                    Dim RespBuf(Me.CmdLen - 1) As Byte

                    ' The copy is taken before the decrement because, once freed, the slot may be
                    ' rewritten by SendCommand.
                    Array.Copy(CommandQueue.Command(CommandQueue.rIdx).Data, RespBuf, Me.CmdLen)
                    Interlocked.Decrement(CommandQueue.NrPendingCommands)
                    Me.ResponseQueue.Enqueue(RespBuf)
                Else
                    Interlocked.Decrement(CommandQueue.NrPendingCommands)
                End If

                CommandQueue.rIdx += 1
                If CommandQueue.rIdx = Me.CmdQueueLen Then
                    CommandQueue.rIdx = 0
                End If

            Else
                If cmdThreadCancelRequest Then
                    cmdResThreadCancelRequest = True
                    Me.cmdResThread.Join()
                    Exit While
                Else
                    Thread.Sleep(5)
                End If
            End If

        End While

    End Sub

    Private Sub CommandResponseManager()

        While True
            If ResponseQueue.Count > 0 Then

                Dim CmdRet() As Byte = ResponseQueue.Dequeue

                ' A Nothing entry marks a command lost to a dropped link; listeners get a single
                ' zero byte with TimeoutExpired set to True.
                If IsNothing(CmdRet) Then
                    Dim CmdNoRespRet(0) As Byte
                    CmdNoRespRet(0) = 0
                    RaiseEvent CommandResponse(Me.ConnectionIdx, CmdNoRespRet, True)
                Else
                    RaiseEvent CommandResponse(Me.ConnectionIdx, CmdRet, False)
                End If

            Else
                ' Exits only when the queue is empty, so responses already queued are still raised
                ' after a cancel.
                If cmdResThreadCancelRequest Then
                    Exit While
                Else
                    Thread.Sleep(5)
                End If
            End If

        End While

    End Sub

End Class
