' Tests the SolutionComms building blocks through small subclasses: Manager records the
' BaseCommsManager shutdown hooks, Parent fills in TCPBaseParent's overridable members by queuing
' packed blocks and recording flag events, and XClientComms runs over real loopback sockets.
' TCPBaseParent's own logic (client registry, idle cleanup, reset, flags, state changes and block
' packing) is driven directly and checked through client fields, the recorded events and the error
' log.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports SolutionComms
Imports Xunit

Public Class BaseCommsManagerTests
    Private Class Manager
        Inherits BaseCommsManager

        Public Calls As New List(Of String)

        Public Sub New()
            MyBase.New(New CommsController, ComponentState.Running, ComponentImportance.Critical)
        End Sub

        Public Overrides Sub StopComponent()
            Record("stop")
        End Sub

        Public Overrides Sub ReleaseResources()
            Record("release")
        End Sub

        ' Both hooks can still lock while the first Shutdown runs.
        Private Sub Record(ByVal name As String)
            ' Once Shutdown has set m_lock to Nothing, the hook records an "after close" entry
            ' instead of taking the lock.
            If m_lock Is Nothing Then
                Calls.Add(name & " after close")
            Else
                AcquireLock()
                Calls.Add(name)
                ReleaseLock()
            End If
        End Sub
    End Class

    <Fact>
    Public Sub LockingAndShutdown()
        Dim manager As New Manager
        Dim entered As New ManualResetEventSlim
        ' The main thread holds the lock, so the waiter thread blocks inside its own AcquireLock.
        manager.AcquireLock()
        Dim waiter As New Thread(Sub()
                                     manager.AcquireLock()
                                     entered.Set()
                                     manager.ReleaseLock()
                                 End Sub)
        waiter.Start()
        ' GetSyncCount reaches 2 while one thread holds the lock and the other waits, so it counts
        ' waiters as well as the holder; it is 0 again once both have released.
        Assert.True(SpinWait.SpinUntil(Function() manager.GetSyncCount = 2, 5000))
        ' No signal within 200 ms shows that the second thread is kept out while the lock is held.
        Assert.False(entered.Wait(200))
        manager.ReleaseLock()
        Assert.True(entered.Wait(5000))
        waiter.Join()
        Assert.Equal(0L, manager.GetSyncCount)

        ' The first Shutdown runs StopComponent and then ReleaseResources while the lock still
        ' exists, and then sets m_lock to Nothing.
        manager.Shutdown(ExitState.MainApplicationClosing)
        Assert.Null(manager.m_lock)
        ' A second Shutdown calls both hooks again, and they now see no lock.
        manager.Shutdown(ExitState.MainApplicationClosing)
        Assert.Equal({"stop", "release", "stop after close", "release after close"}, manager.Calls)
    End Sub
End Class

Public Class TCPBaseParentTests
    ''' <summary>A caller's parent: it queues packed blocks on the client and records the events.</summary>
    Private Class Parent
        Inherits TCPBaseParent

        ''' <summary>
        ''' Counts OnNewClient calls, one for each client that GetClient creates.
        ''' </summary>
        Public NewClients As Integer
        Public Events As New List(Of String)
        ''' <summary>
        ''' Returned by OnStateChanging, so a test can refuse a state change.
        ''' </summary>
        Public AllowStateChange As Boolean = True

        Public Sub New(ByVal settings As TCPSettings)
            MyBase.New(settings)
        End Sub

        Public Overrides Function QueueData(ByVal client As TCPClientParentData, ByVal position As Long, ByVal length As Long, ByVal data() As Byte, ByVal dataOffset As Long) As Boolean
            Dim packet() As Byte = Nothing
            ' The packed block is queued on the client, so GetPendingCount counts it and Cleanup
            ' treats the client as busy.
            PackBlock(position, length, data, dataOffset, packet)
            SyncLock client.Pending
                client.Pending.Enqueue(packet)
            End SyncLock
            Return True
        End Function

        Public Overrides Function OnFlagsSet(ByVal sender As TCPClientParentData, ByVal flags As TCPClientFlags) As Boolean
            Events.Add("set " & flags.ToString)
            Return True
        End Function

        Public Overrides Function OnFlagsCleared(ByVal client As TCPClientParentData, ByVal flags As TCPClientFlags) As Boolean
            Events.Add("cleared " & flags.ToString)
            Return True
        End Function

        Public Overrides Function OnStateChanging(ByVal client As TCPClientParentData, ByVal state As TCPClientState) As Boolean
            Return AllowStateChange
        End Function

        Public Overrides Function OnNewClient(ByVal client As TCPClientParentData) As Boolean
            NewClients += 1
            Return True
        End Function

        Public Overrides Function SendData(ByVal client As TCPClientParentData, ByVal position As Long, ByVal length As Long, ByVal data() As Byte, ByVal dataOffset As Long, Optional ByVal bReply As Boolean = False) As Boolean
            Return True
        End Function

        Public Overrides Function ConnectClients(ByVal endPoints As List(Of TCPEndPoint)) As Boolean
            Return True
        End Function

        Public Overrides Function SetClientsState(ByVal state As TCPClientState, ByVal endPoints As List(Of TCPEndPoint), Optional ByVal name As String = Nothing, Optional ByVal port As Integer = -1) As Boolean
            Return True
        End Function

        Public Overrides Function ReceiveData(ByVal client As TCPClientParentData, ByVal data() As Byte) As Boolean
            Return True
        End Function

        Public Overrides Function HandlePacket(ByVal sender As TCPClientParentData, ByVal packet() As Byte) As Boolean
            Return True
        End Function

        Public Overrides Function HandleBlock(ByVal sender As TCPClientParentData, ByVal buffer() As Byte) As Boolean
            Return True
        End Function

        Public Overrides Function ReadBlock(ByVal sender As TCPClientParentData, ByRef buffer() As Byte) As Boolean
            Return True
        End Function

        Public Overrides Function ReadPacket(ByVal sender As TCPClientParentData, ByRef packet() As Byte) As Boolean
            Return True
        End Function

        Public Overrides Function GetPendingLength(ByVal client As TCPClientParentData, ByRef length As Long) As Boolean
            Return True
        End Function

        Public Overrides Function GetKBytesInPerSec() As Long
            Return 0
        End Function

        Public Overrides Function GetKBytesOutPerSec() As Long
            Return 0
        End Function

        Public Overrides Function GetClientNames(ByVal names As List(Of String)) As Boolean
            Return True
        End Function
    End Class

    Private Shared Function NewParent() As Parent
        ' ClientTimeout is 100 ms, and both maps are 16 bytes long to match the 16-byte buffers in
        ' PackAndUnpackBlocks; FilledMap is all ones and EmptyMap all zeros.
        Return New Parent(New TCPSettings With {
            .MaxReceivers = 4,
            .ClientTimeout = 100,
            .EmptyMap = New Byte(15) {},
            .FilledMap = Enumerable.Repeat(CByte(1), 16).ToArray,
            .ErrorLog = New Common.Logger("TCPBaseParentTests")})
    End Function

    <Fact>
    Public Sub ClientRegistryAndCleanup()
        Dim parent = NewParent()
        Dim idle = parent.GetClient("host", 1)
        ' The same name and id return the same object, while a new id creates a new client.
        Assert.Same(idle, parent.GetClient("host", 1))
        Dim busy = parent.GetClient("host", 2)
        Assert.Equal(2, parent.NewClients)
        parent.QueueData(busy, 0, 2, {1, 2}, 0)
        ' Both clients are backdated by 1 s, past the 100 ms ClientTimeout, while fresh is created
        ' just now and stays under it.
        idle.LastAccess = DateTime.Now.AddSeconds(-1)
        busy.LastAccess = idle.LastAccess
        Dim fresh = parent.GetClient("host", 3)

        ' Cleanup drops only a client that is past the timeout with nothing queued: idle is closed
        ' and dropped, busy stays because of its queued packet, and fresh stays because it is
        ' recent. Asking for id 1 then creates a fourth client.
        parent.Cleanup()
        Assert.Equal(TCPClientState.Closed, idle.State)
        Assert.Same(busy, parent.GetClient("host", 2))
        Assert.Same(fresh, parent.GetClient("host", 3))
        Assert.NotSame(idle, parent.GetClient("host", 1))
        Assert.Equal(4, parent.NewClients)
    End Sub

    <Fact>
    Public Sub ResetAndClear()
        Dim parent = NewParent()
        Dim client = parent.GetClient("host", 1)
        parent.ChangeState(client, TCPClientState.Opening)
        parent.SetFlags(client, TCPClientFlags.Handshake)
        parent.QueueData(client, 0, 2, {1, 2}, 0)

        ' Reset returns each client to Idle with no flags and an empty queue, and keeps it
        ' registered under the same object.
        parent.Reset()
        Assert.Equal(TCPClientState.Idle, client.State)
        Assert.Equal(TCPClientFlags.None, client.Flags)
        Assert.Equal(0, client.GetPendingCount)
        Assert.Same(client, parent.GetClient("host", 1))

        parent.QueueData(client, 0, 2, {1, 2}, 0)
        ' Clear empties the queues and also drops the clients, so the next GetClient creates a new
        ' object.
        parent.Clear()
        Assert.Equal(0, client.GetPendingCount)
        Assert.NotSame(client, parent.GetClient("host", 1))
    End Sub

    <Fact>
    Public Sub FlagsAndStateChanges()
        Dim parent = NewParent()
        Dim client = parent.GetClient("host", 1)
        parent.SetFlags(client, TCPClientFlags.Pending Or TCPClientFlags.Handshake)
        ' Setting a flag that is already set, or clearing one that is not set, raises no event, so
        ' only the first call is recorded.
        parent.SetFlags(client, TCPClientFlags.Pending)
        parent.ClearFlags(client, TCPClientFlags.Ready)
        Assert.Equal({"set Pending, Handshake"}, parent.Events)

        Assert.True(parent.ChangeState(client, TCPClientState.Opening))
        ' Moving to Open clears Pending and Handshake with one event each and sets Ready, which
        ' leaves Flags exactly Ready.
        Assert.True(parent.ChangeState(client, TCPClientState.Open))
        Assert.Equal(TCPClientFlags.Ready, client.Flags)
        Assert.Equal({"set Pending, Handshake", "cleared Pending", "cleared Handshake", "set Ready"}, parent.Events)
        ' Changing to the current state returns False.
        Assert.False(parent.ChangeState(client, TCPClientState.Open))

        parent.AllowStateChange = False
        ' When OnStateChanging returns False, ChangeState returns False and the state stays Open.
        Assert.False(parent.ChangeState(client, TCPClientState.Closed))
        Assert.Equal(TCPClientState.Open, client.State)
        parent.AllowStateChange = True
        Assert.True(parent.ChangeState(client, TCPClientState.Closed))
        Assert.Equal(TCPClientFlags.None, client.Flags)
    End Sub

    <Fact>
    Public Sub PackAndUnpackBlocks()
        Dim parent = NewParent()
        Dim first() As Byte = Nothing
        Dim second() As Byte = Nothing
        ' Packs bytes 1, 2, 3 (from offset 1) for positions 4 to 6, and the next call packs 7 and
        ' 8 for positions 10 and 11; joined into one packet, the two blocks are unpacked in
        ' sequence.
        parent.PackBlock(4, 3, {9, 1, 2, 3}, 1, first)
        parent.PackBlock(10, 2, {7, 8}, 0, second)
        Dim packet = first.Concat(second).ToArray
        Dim data(15) As Byte
        Dim map(15) As Byte
        ' The preset 5 ends as 0, so UnpackBlocks also overwrites map positions that no block
        ' covers.
        map(0) = 5

        Assert.True(parent.UnpackBlocks(packet, map, data))
        Assert.Equal(New Byte() {0, 0, 0, 0, 1, 2, 3, 0, 0, 0, 7, 8, 0, 0, 0, 0}, data)
        Assert.Equal(New Byte() {0, 0, 0, 0, 1, 1, 1, 0, 0, 0, 1, 1, 0, 0, 0, 0}, map)

        ' A length past the end of the data is logged and reported as a failure, not thrown.
        packet(15) = 200
        Assert.False(parent.UnpackBlocks(packet, map, data))
        ' The failure goes to the ErrorLog logger from the settings, together with the exception's
        ' type name.
        Assert.Contains("ArgumentException", LogText("TCPBaseParentTests"))
    End Sub
End Class

Public Class XClientCommsTests
    <Fact>
    Public Sub SocketOptionsAndClose()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            ' Runs both constructor paths on freshly accepted sockets.
            For Each allowDelays In {True, False}
                Using client As New TcpClient
                    client.Connect(CType(listener.LocalEndpoint, IPEndPoint))
                    Dim socket = listener.AcceptSocket
                    ' Taken before the constructor runs, so the False path can be checked as left
                    ' at the OS default.
                    Dim defaultReceiveBuffer = socket.ReceiveBufferSize
                    Dim comms As New XClientComms(socket, Nothing, allowDelays)
                    Assert.Equal(allowDelays, socket.NoDelay)
                    Assert.Equal(If(allowDelays, XClientComms.MAX_WORKER_BUFFER, defaultReceiveBuffer), socket.ReceiveBufferSize)
                    ' Compared with ">" rather than for equality, because the OS may report a
                    ' different size than the one requested.
                    Assert.Equal(allowDelays, socket.SendBufferSize > XClientComms.MAX_WORKER_BUFFER)
                    Assert.Equal(XClientComms.MAX_WORKER_BUFFER, comms.receiveBuffer.Length)

                    comms.CloseSocket()
                    ' Available throws ObjectDisposedException only once the socket is closed,
                    ' which shows that CloseSocket closed it.
                    Assert.Throws(Of ObjectDisposedException)(Function() socket.Available)
                    Assert.Null(comms.zAutoResetAsync)
                End Using
            Next

            ' A socket that is already closed.
            Using client As New TcpClient
                client.Connect(CType(listener.LocalEndpoint, IPEndPoint))
                Dim socket = listener.AcceptSocket
                Dim comms As New XClientComms(socket, Nothing)
                ' Closing an already closed socket again inside CloseSocket must not throw, and
                ' the event is still released.
                socket.Close()
                comms.CloseSocket()
                Assert.Null(comms.zAutoResetAsync)
            End Using
        Finally
            ' Stopped in Finally so that a failed assert does not leave the port listening.
            listener.Stop()
        End Try
    End Sub
End Class
