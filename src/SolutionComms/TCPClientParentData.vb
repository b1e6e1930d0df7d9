Public Enum TCPClientState
    Idle = 0
    Opening = 1
    Open = 2
    Closed = 3
End Enum

<Flags()> _
Public Enum TCPClientFlags
    None = 0
    Pending = 1
    Handshake = 2
    Ready = 4
End Enum

''' <summary>
''' Names one client of a TCPBaseParent.
''' </summary>
Public Class TCPEndPoint
    Public Name As String
    Public Id As Long

    Public Sub New(ByVal endPointName As String, ByVal endPointId As Long)
        Name = endPointName
        Id = endPointId
    End Sub
End Class

''' <summary>
''' One client of a TCPBaseParent: its state, flags, the time it was last used, and the packets
''' queued for it and not yet sent.
''' </summary>
Public Class TCPClientParentData
    Public EndPoint As TCPEndPoint
    Public State As TCPClientState
    Public Flags As TCPClientFlags
    Public LastAccess As DateTime
    Public Pending As New Queue(Of Byte())

    Public Sub New(ByVal clientEndPoint As TCPEndPoint, ByVal initialState As TCPClientState, ByVal initialFlags As TCPClientFlags)
        EndPoint = clientEndPoint
        State = initialState
        Flags = initialFlags
    End Sub

    Public Sub Touch()
        LastAccess = DateTime.Now
    End Sub

    Public Function GetPendingCount() As Integer
        SyncLock Pending
            Return Pending.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Called when the parent drops this client: it is closed and its queue emptied.
    ''' </summary>
    Public Sub Cleanup(ByVal parent As TCPBaseParent)
        parent.ChangeState(Me, TCPClientState.Closed)
        Clear()
    End Sub

    ''' <summary>
    ''' Back to a new client: idle, no flags, nothing queued.
    ''' </summary>
    Public Sub Reset()
        Clear()
        State = TCPClientState.Idle
        Flags = TCPClientFlags.None
    End Sub

    Public Sub Clear()
        SyncLock Pending
            Pending.Clear()
        End SyncLock
    End Sub
End Class
