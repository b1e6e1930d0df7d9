' Defines the shared base for a TCP transfer component: subclasses supply the transport, packet
' handling and hooks, and this class keeps the client table, client state and flag changes, and
' the block packing format. Clients are looked up or created on demand through GetClient, which
' stamps their last access. Cleanup later uses that stamp to drop idle clients. Flag and state
' changes always call the subclass hooks before the stored value changes, so a hook sees the old
' value. Blocks are a 16-byte header (8-byte position, then 8-byte length) followed by the
' payload, and several can be joined in one packet.
Imports System.Timers

Public MustInherit Class TCPBaseParent
    Protected Const BlockHeaderLength = 16
    Protected pSettings As TCPSettings = Nothing
    ''' <summary>
    ''' Keyed by the client name and id joined with a one-character separator. Every read or write
    ''' locks on this table itself.
    ''' </summary>
    Protected pClients As Hashtable = New Hashtable
    Public pActiveReceivers As Threading.Semaphore = Nothing
    Public pActivityTimer As Object = New Object
    Public pLastServerIODate As DateTime = Nothing

    Public pDataOutTotal As Long = 0
    Public pTotalkBytesOut As Long = 0
    Public pPacketCountOut As Long = 0
    Public pTotalPacketsOut As Long = 0
    Public pDataInTotal As Long = 0
    Public pTotalkBytesIn As Long = 0
    Public pPacketCountIn As Long = 0
    Public pTotalPacketsIn As Long = 0

    Public MustOverride Function QueueData(ByVal client As TCPClientParentData, ByVal position As Long, ByVal length As Long, ByVal data() As Byte, ByVal dataOffset As Long) As Boolean
    Public MustOverride Function SendData(ByVal client As TCPClientParentData, ByVal position As Long, ByVal length As Long, ByVal data() As Byte, ByVal dataOffset As Long, Optional ByVal bReply As Boolean = False) As Boolean
    Public MustOverride Function ConnectClients(ByVal endPoints As List(Of TCPEndPoint)) As Boolean
    Public MustOverride Function SetClientsState(ByVal state As TCPClientState, ByVal endPoints As List(Of TCPEndPoint), Optional ByVal name As String = Nothing, Optional ByVal port As Integer = -1) As Boolean
    Public MustOverride Function ReceiveData(ByVal client As TCPClientParentData, ByVal data() As Byte) As Boolean
    Public MustOverride Function HandlePacket(ByVal sender As TCPClientParentData, ByVal packet() As Byte) As Boolean
    Public MustOverride Function HandleBlock(ByVal sender As TCPClientParentData, ByVal buffer() As Byte) As Boolean
    Public MustOverride Function ReadBlock(ByVal sender As TCPClientParentData, ByRef buffer() As Byte) As Boolean
    Public MustOverride Function ReadPacket(ByVal sender As TCPClientParentData, ByRef packet() As Byte) As Boolean
    Public MustOverride Function OnFlagsSet(ByVal sender As TCPClientParentData, ByVal flags As TCPClientFlags) As Boolean
    Public MustOverride Function OnFlagsCleared(ByVal client As TCPClientParentData, ByVal flags As TCPClientFlags) As Boolean
    Public MustOverride Function OnStateChanging(ByVal client As TCPClientParentData, ByVal state As TCPClientState) As Boolean
    Public MustOverride Function OnNewClient(ByVal client As TCPClientParentData) As Boolean
    Public MustOverride Function GetPendingLength(ByVal client As TCPClientParentData, ByRef length As Long) As Boolean
    Public MustOverride Function GetKBytesInPerSec() As Long
    Public MustOverride Function GetKBytesOutPerSec() As Long
    Public MustOverride Function GetClientNames(ByVal names As List(Of String)) As Boolean

    ''' <summary>
    ''' The base class reports the network as never idle. Subclasses override this to give a real
    ''' answer.
    ''' </summary>
    Public Overridable Function IsIONetworkIdle() As Boolean
        Return False
    End Function

    Public Sub New(ByVal settings As TCPSettings)
        pSettings = settings
        ' Initial count comes from settings and the maximum is fixed at 100, so MaxReceivers must
        ' not exceed 100 or the constructor throws.
        pActiveReceivers = New Threading.Semaphore(pSettings.MaxReceivers, 100)
    End Sub

    Public Overridable Function CreateClient(ByVal endPoint As TCPEndPoint, ByVal state As TCPClientState, ByVal flags As TCPClientFlags) As TCPClientParentData
        Return New TCPClientParentData(endPoint, state, flags)
    End Function

    Public Function HasFlags(ByVal client As TCPClientParentData, ByVal flags As TCPClientFlags) As Boolean
        Return (client.Flags And flags) = flags
    End Function

    Public Function SetFlags(ByVal client As TCPClientParentData, ByVal flags As TCPClientFlags) As Boolean
        ' The hook runs only when at least one requested bit is missing. It receives the whole
        ' requested mask, not just the missing bits, and its result is ignored.
        If (client.Flags And flags) <> flags Then
            OnFlagsSet(client, flags)
            client.Flags = client.Flags Or flags
        End If
        Return True
    End Function

    Public Function ClearFlags(ByVal client As TCPClientParentData, ByVal flags As TCPClientFlags) As Boolean
        ' Runs when any requested bit is currently set, so clearing None or bits already clear
        ' does nothing.
        If (client.Flags And flags) <> 0 Then
            OnFlagsCleared(client, flags)
            client.Flags = client.Flags And Not flags
        End If
        Return True
    End Function

    Public Function ChangeState(ByVal client As TCPClientParentData, ByVal newState As TCPClientState) As Boolean
        ' OnStateChanging acts as a veto and is skipped when the state is unchanged. Flags are
        ' adjusted by the old state. Old states other than Opening, Open and Closed change no
        ' flags. For example, Closed to Open clears Pending and Ready, then sets Ready.
        If client.State <> newState AndAlso OnStateChanging(client, newState) Then
            Select Case client.State
                Case TCPClientState.Opening
                    ClearFlags(client, TCPClientFlags.Pending)
                    ClearFlags(client, TCPClientFlags.Handshake)
                    If newState = TCPClientState.Open Then
                        SetFlags(client, TCPClientFlags.Ready)
                    End If
                Case TCPClientState.Open
                    ClearFlags(client, TCPClientFlags.Pending)
                    ClearFlags(client, TCPClientFlags.Ready)
                Case TCPClientState.Closed
                    ClearFlags(client, TCPClientFlags.Pending)
                    ClearFlags(client, TCPClientFlags.Ready)
                    If newState = TCPClientState.Open Then
                        SetFlags(client, TCPClientFlags.Ready)
                    End If
            End Select
            client.State = newState
            Return True
        End If
        ' Returned both for a state that is unchanged and for one the hook rejected.
        Return False
    End Function

    Public Function GetClient(ByVal name As String, ByVal id As Long) As TCPClientParentData
        Dim bNew As Boolean
        Dim client As TCPClientParentData
        Dim key As String
        Dim separator(0) As Byte
        separator(0) = 45
        key = name & System.Text.Encoding.UTF8.GetString(separator) & id.ToString()
        client = Nothing
        bNew = False
        ' Lookup and insert share one lock, so two callers asking for the same key get the same
        ' instance.
        SyncLock pClients
            If pClients.Contains(key) Then
                client = CType(pClients(key), TCPClientParentData)
            Else
                client = CreateClient(New TCPEndPoint(name, id), TCPClientState.Idle, TCPClientFlags.None)
                pClients.Add(key, client)
                client.Touch()
                bNew = True
            End If
        End SyncLock
        ' OnNewClient runs after the lock is released, so the hook does not hold the table while
        ' it runs.
        If bNew Then
            OnNewClient(client)
        Else
            client.Touch()
        End If
        ' Updated on every lookup. Cleanup compares it with ClientTimeout to decide expiry.
        client.LastAccess = DateTime.Now
        Return client
    End Function

    Public Function PackBlock(ByVal position As Long, ByVal length As Long, ByVal data() As Byte, ByVal dataOffset As Long, ByRef packet() As Byte) As Boolean
        ' The array is sized for the header plus the payload. For a length of 10, it holds indices
        ' 0 to 25, which is 26 bytes, with the payload starting at index 16.
        ReDim packet(BlockHeaderLength + CInt(length) - 1)
        Common.Utility.WriteNumber(packet, 0, 8, position)
        Common.Utility.WriteNumber(packet, 8, 8, length)
        Array.Copy(data, dataOffset, packet, BlockHeaderLength, length)
        Return True
    End Function

    Public Function UnpackBlocks(ByVal packet() As Byte, ByVal map() As Byte, ByVal data() As Byte) As Boolean
        Dim position As Long = 0
        Dim index As Integer
        Dim length As Long = 0
        index = 0
        Try
            ' The map is reset first, so after the call it marks only the ranges in this packet.
            Array.Copy(pSettings.EmptyMap, 0, map, 0, map.Length)
            ' Walks the blocks one after another. With payloads of 10 and 4 bytes, index goes 0,
            ' then 26, then 46, and the loop ends when the packet is 46 bytes long.
            While index < packet.Length
                position = Common.Utility.ReadNumber(packet, index, 8)
                length = Common.Utility.ReadNumber(packet, index + 8, 8)
                Array.Copy(packet, CLng(index + BlockHeaderLength), data, position, length)
                ' Marks the received range by copying bytes from the start of FilledMap. FilledMap
                ' therefore needs at least as many bytes as the longest block.
                Array.Copy(pSettings.FilledMap, 0L, map, position, length)
                index = index + BlockHeaderLength + CInt(length)
            End While
        Catch ex As Exception
            pSettings.ErrorLog.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    Public Sub Cleanup()
        Dim expired As New List(Of String)
        Dim client As TCPClientParentData
        Dim expiredClient As TCPClientParentData
        SyncLock pClients
            For Each key As String In pClients.Keys
                client = CType(pClients(key), TCPClientParentData)
                ' Clients with pending items are kept however old they are. ClientTimeout is read
                ' as milliseconds.
                If client.GetPendingCount() = 0 AndAlso client.LastAccess.AddMilliseconds(pSettings.ClientTimeout) < DateTime.Now Then
                    expired.Add(key)
                End If
            Next
            ' Keys are collected first and removed in a second pass because a Hashtable cannot be
            ' changed while its keys are being enumerated.
            For Each expiredKey As String In expired
                expiredClient = CType(pClients(expiredKey), TCPClientParentData)
                expiredClient.Cleanup(Me)
                pClients.Remove(expiredKey)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resets each client but keeps the table entries. Clear, by contrast, also empties the table.
    ''' </summary>
    Public Overridable Sub Reset()
        SyncLock pClients
            For Each client As TCPClientParentData In pClients.Values
                client.Reset()
            Next
        End SyncLock
    End Sub

    Public Overridable Sub Clear()
        SyncLock pClients
            For Each client As TCPClientParentData In pClients.Values
                client.Clear()
            Next
            pClients.Clear()
        End SyncLock
    End Sub
End Class
