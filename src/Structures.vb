''' <summary>
''' Data is allocated only by New(qCmdLen) and holds the command, then the reply.
''' </summary>
Structure cmd
    Public Data() As Byte
    Public Blocking As Boolean
    Public IgnoreResponse As Boolean
    Public msTimeout As Integer

    Public Sub New(ByVal qCmdLen As Integer)
        ReDim Data(qCmdLen - 1)
    End Sub
End Structure

''' <summary>
''' Ring of CmdQueueLen slots. rIdx and wIdx wrap to 0, and NrPendingCommands stays between 0 and
''' CmdQueueLen.
''' </summary>
Structure cmdQueue
    Dim Command() As cmd
    Dim rIdx As Integer 'Command queue read index
    Dim wIdx As Integer 'Command queue write index
    Dim NrPendingCommands As Integer 'Total number of commands in the queue
End Structure
