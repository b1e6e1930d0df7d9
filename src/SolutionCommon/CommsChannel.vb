Partial Public Class CommsChannel

#Region " Privates "
    '
    ' buffer list for sessions
    '
    Private sessionBuffers As Hashtable
    '
    ' last buffer usage
    '
    Private bufferLastUsed As Hashtable
    '
    ' free buffer list
    '
    Private freeBuffers As List(Of Byte())

    '
    ' file size
    '
    Public FileSize As Int64
    '
    ' progress tracking
    '
    Public Progress As Int64
    '
    ' current channel state
    '
    Public ChannelActive As Boolean

    '
    ' resets the communication channel and all local and remote states
    '
    Private resetChannel As Boolean
    '
    ' the current active action
    '
    Private currentAction As String
    '
    ' last file progress report
    '
    Private lastFileProgress As Double
    '
    ' last file action string
    '
    Private lastFileAction As String
    '
    ' last file name
    '
    Private lastFileName As String
    '
    ' has incoming data
    '
    Private hasIncomingData As Boolean
    '
    ' completion state of channel
    '
    Public IsComplete As Boolean

    '
    ' remote error description
    '
    Private remoteError As String

    '
    ' file cache label
    '
    Private fileCacheBuilt As Boolean

    '
    ' file info cache (for faster comparison)
    '
    Private fileCache As CloudProvider.FileInfoCache

    '
    ' cached partner identifier
    '
    Private partnerId As String

    '
    ' buffer size
    '
    Private bufferSize As Int32

    '
    ' notification handle for action completion
    '
    Private actionCompleted As System.Threading.ManualResetEvent

    '
    ' channel closing state
    '
    Private isClosing As Boolean

    Private pendingRequests As Hashtable
    Private receivedBytes As Int64

    Private receiveThread As System.Threading.Thread
    Private sendThread As System.Threading.Thread
    Private commandThread As System.Threading.Thread
    Private cleanupThread As System.Threading.Thread
    Private fileThread As System.Threading.Thread
    Private cacheThread As System.Threading.Thread
    Private uploadThread As System.Threading.Thread
    Private downloadThread As System.Threading.Thread
    Private monitorThread As System.Threading.Thread
    Private keepAliveThread As System.Threading.Thread

#End Region

#Region " Delegates "
    Private ProcessCommandCallback As ProcessCommandCallback
    Private makeCacheCallback As System.Threading.WaitCallback
#End Region

    Private BufferHelper As BufferHelper

#Region " Buffer Functions "

    '
    ' copies data into a cached buffer of the session/action
    ' the buffer's last usage is then refreshed
    '
    Private Sub SetBuffer( _
        ByVal machineId As String, _
        ByVal bufferId As Int64, _
        ByVal bufferOffset As Int64, _
        ByVal count As Int64, _
        ByVal data() As Byte, _
        ByVal dataOffset As Int64 _
        )
        '
        ' get machine id id to use as the map key
        '
        Dim key As String = machineId & Text.Encoding.ASCII.GetString(New Byte() {45}) & bufferId.ToString

        ' The lock on sessionBuffers also guards bufferLastUsed and freeBuffers in every
        ' method here, so any new access to those three tables needs this same lock.
        SyncLock sessionBuffers
            '
            ' if the buffer exists copy the data into it
            '
            If (sessionBuffers.Contains(key) = True) Then

                Dim buffer As Byte() = sessionBuffers(key)
                ' When no buffer exists for the key, nothing is copied and the caller is not
                ' told. The offsets and count must fit both arrays, or Array.Copy throws.
                Array.Copy(data, dataOffset, buffer, bufferOffset, count)
                ' Refreshing the time keeps an active buffer from being expired by
                ' CleanupBuffers.
                bufferLastUsed(key) = System.DateTime.Now

            End If

        End SyncLock

    End Sub

    '
    ' copies data out of a cached buffer of the session/action
    ' returns false when the buffer is not present
    '
    Private Function GetBuffer( _
        ByVal machineId As String, _
        ByVal bufferId As Int64, _
        ByVal bufferOffset As Int64, _
        ByVal count As Int64, _
        ByVal data() As Byte, _
        ByVal dataOffset As Int64 _
        ) As Boolean
        '
        ' get machine id id to use as the map key
        '
        Dim key As String = machineId & Text.Encoding.ASCII.GetString(New Byte() {45}) & bufferId.ToString

        SyncLock sessionBuffers
            '
            ' if the buffer exists copy the data out of it
            '
            If (sessionBuffers.Contains(key) = True) Then

                Dim buffer As Byte() = sessionBuffers(key)
                Array.Copy(buffer, bufferOffset, data, dataOffset, count)
                bufferLastUsed(key) = System.DateTime.Now
                Return True

            End If

        End SyncLock

        ' No buffer for this machine and id, so data is left untouched.
        Return False

    End Function

    '
    ' adds a transfer back to the free list to be used again
    '
    Private Sub ReleaseBuffer( _
        ByVal data() As Byte _
        )

        ' The list does not check for duplicates. An array released twice can be handed out to
        ' two users at once.
        SyncLock sessionBuffers
            '
            ' add back into the free list to be used again
            '
            freeBuffers.Add(data)
        End SyncLock

    End Sub

    Private Function AllocateBuffer() As Byte()

        Dim data As Byte() = Nothing

        SyncLock sessionBuffers
            '
            ' look for first free transfer daa buffer
            '
            If (freeBuffers.Count > 0) Then
                '
                ' get and remove the first free daa buffer that was not returned yet
                '
                data = freeBuffers(freeBuffers.Count - 1)
                '
                ' remove
                '
                freeBuffers.RemoveAt(freeBuffers.Count - 1)
                ' Recycled buffers may still hold an expired session's data, so they are
                ' cleared before reuse.
                Win32.Memory.Clear(data, data.Length, 0)

            End If

        End SyncLock
        '
        ' no existing buffer
        '
        If (data Is Nothing = True) Then
            ' A VB array bound is the upper index, so a BufferSize of 65536 gives indices 0 to
            ' 65535, exactly 65536 bytes. Recycled arrays are not checked against this size.
            data = New Byte(SolutionComms.Config.BufferSize - 1) {}
        End If

        Return data

    End Function

    '
    ' sets a buffer to be available for the internal cache
    ' puts the buffer into the internal list by it's session id so future reads for that buffer will get it
    ' the buffer's last usage is then refreshed
    '
    Private Sub AddBuffer( _
             ByVal machineId As String, _
             ByVal bufferId As Int64, _
             ByVal buffer() As Byte _
          )

        Dim key As String

        ' When the key already exists, the old buffer is kept and the passed one is not
        ' stored, so the caller still owns it. The time is refreshed either way.
        SyncLock sessionBuffers
            '
            ' get machine id id to use as the map key
            '
            key = machineId & Text.Encoding.ASCII.GetString(New Byte() {45}) & bufferId.ToString
            '
            ' if the buffer is not present yet add it
            '
            If (sessionBuffers.Contains(key) = False) Then
                '
                ' add the byte buffer for the session/action/type
                '
                sessionBuffers.Add(key, buffer)
            End If

            bufferLastUsed(key) = System.DateTime.Now

        End SyncLock

    End Sub

    ''' <summary>
    ''' Each call drops at most one free buffer, so the free list shrinks gradually. Expired
    ''' session buffers are moved to the free list rather than discarded.
    ''' </summary>
    Public Sub CleanupBuffers()

        Dim staleKeys As New List(Of String)
        Dim key As String
        Dim staleKey As String

        SyncLock sessionBuffers
            '
            ' drop one buffer from the free cache
            '
            If (freeBuffers.Count > 0) Then
                freeBuffers.RemoveAt(freeBuffers.Count - 1)
            End If
            '
            ' find stale current buffers
            ' get a list of all timeouts keys
            '
            For Each key In sessionBuffers.Keys
                '
                ' check
                '
                If (System.DateTime.Now.Subtract(CDate(bufferLastUsed(key))).TotalSeconds > SolutionComms.Config.BufferTimeout) Then
                    ' With a timeout of 60, a buffer last used 61 seconds ago is stale. Keys
                    ' are gathered first because removing from a Hashtable while enumerating
                    ' its keys throws.
                    staleKeys.Add(key)
                End If
            Next
            '
            ' remove stale buffers
            '
            For Each staleKey In staleKeys
                ' The array must be taken before the key is removed from sessionBuffers.
                freeBuffers.Add(sessionBuffers(staleKey))
                sessionBuffers.Remove(staleKey)
                bufferLastUsed.Remove(staleKey)
            Next

        End SyncLock

    End Sub

    Public Function GetBufferCount() As Int32

        ' Caps the count at 32: a bufferSize of 100 gives 32, 8 gives 8. Zero or negative
        ' values pass through unchanged.
        Return Math.Min(bufferSize, 32)

    End Function

#End Region

End Class
