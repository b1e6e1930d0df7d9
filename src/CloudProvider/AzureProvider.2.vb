' Connects to a storage service through a pool of provider threads and matches its binary replies
' to the sync records they concern. Thread slot 0 takes ordinary downloads, slots
' 1..PrimaryThreadCount take uploads and deletes in turn, and the slots after those take re-issued
' downloads. The constructor stores the credentials before Login reads them, and each connected
' thread then sends a login message built from them. Pending requests are kept per thread under
' their ToString() key until ProcessResponse clears them or ThreadLost handles them.
Imports Common
Imports SolutionComms

Public Class AzureProvider
    Inherits BaseProvider
    ''' <summary>
    ''' Stored by the constructor; Login checks both with IsLocalHost and ThreadConnected sends both
    ''' in the login message.
    ''' </summary>
    Dim mAuthUserLogin As String = Nothing
    Dim mAuthPwd As String = Nothing
    ''' <summary>
    ''' Rotates over 0..PrimaryThreadCount-1; adding 1 gives the slot for the next upload or delete.
    ''' </summary>
    Dim _NextContainerIndex As Integer = 0
    ''' <summary>
    ''' Rotates over the secondary slots; with PrimaryThreadCount 4, MaxConnections 8 and
    ''' ConnectionsPerThread 2 it cycles 0..3, giving slots 5..8.
    ''' </summary>
    Dim _IdxContainerAzure As Integer = 0

    Sub New(ByVal pProviderName As cAddInItem, ByVal ThreadID As Integer, ByVal pAuthUserLogin As String, ByVal pAuthPwd As String)
        MyBase.New(pProviderName, ThreadID, False)
        mAuthUserLogin = pAuthUserLogin
        mAuthPwd = pAuthPwd
        ' Must come after the two assignments above, because Login tests the stored credentials.
        Login()
    End Sub

    Protected Overrides Sub Login()
        Dim ip As System.Net.IPAddress
        Dim th As Integer = GetNumThreads()
        ' The host name is an ASCII string built from a byte array; GetIPAddress's result is
        ' compared with IPAddress.None below.
        ip = GetIPAddress(System.Text.Encoding.ASCII.GetString(New Byte() {100, 97, 116, 97, 115, 101, 114, 118, 101, 114, 46, 101, 120, 97, 109, 112, 108, 101}))
        ' Thread setup happens only when neither credential passes IsLocalHost and the address is
        ' not IPAddress.None.
        If Not Common.Common.IsLocalHost(mAuthUserLogin) AndAlso Not Common.Common.IsLocalHost(mAuthPwd) AndAlso Not ip.Equals(System.Net.IPAddress.None) Then
            ' Calls AddIP once per slot index from the current thread count up to the last slot;
            ' with 3 threads now and 4 primary plus 4 secondary slots, the total is 9 and it runs
            ' for i = 3..8, six times.
            For i As Integer = th To 1 + SyncFile.PrimaryThreadCount + SyncFile.MaxConnections \ SyncFile.ConnectionsPerThread - 1
                AddIP(ip, ThreadID)
            Next
            ClearEachThreadSpecified(1 + SyncFile.PrimaryThreadCount + SyncFile.MaxConnections \ SyncFile.ConnectionsPerThread)
        End If
    End Sub

    ''' <summary>
    ''' On a lost thread, each pending download is sent again through a secondary slot, and each
    ''' pending upload has its record unlocked and saved and its transfer slot released.
    ''' </summary>
    Protected Overrides Sub ThreadLost(ByVal pThread As ProviderThread)
        Dim request As FileRequest
        Dim uploadRequest As FileRequest
        Dim uploadFile As SyncFile
        For Each sKey As String In pThread.Downloads.Keys
            request = CType(pThread.Downloads(sKey), FileRequest)
            RequestDownload(request, Nothing, True)
        Next

        For Each sKey As String In pThread.Uploads.Keys
            uploadRequest = CType(pThread.Uploads(sKey), FileRequest)
            uploadFile = SyncFile.GetSyncFile(uploadRequest.SessionID, uploadRequest.FileID)
            Try
            Finally
                ' Unlocks and saves the upload's record inside Finally.
                uploadFile.Unlock()
                uploadFile.Save()
            End Try
            ' Called once per pending upload, as the upload reply path does.
            SyncFile.TransferSlots.Release()
        Next
    End Sub

    Protected Overrides Sub ThreadConnected(ByVal pThread As ProviderThread)
        SendMessage(pThread, BuildLoginRequest(mAuthUserLogin, mAuthPwd))
    End Sub

    ''' <summary>
    ''' Returns True only when the request was sent and recorded in that thread's Downloads; if no
    ''' thread exists at the chosen slot, it waits one second and returns False.
    ''' </summary>
    Public Function RequestDownload(ByVal pRequest As FileRequest, ByVal pData As Byte(), ByVal pUseSecondaryThread As Boolean) As Boolean
        Dim providerThread As ProviderThread = Nothing
        If Not pUseSecondaryThread Then
            providerThread = GetThread(0)
        Else
            providerThread = GetThread(1 + SyncFile.PrimaryThreadCount + _IdxContainerAzure)
            _IdxContainerAzure = (_IdxContainerAzure + 1) Mod (SyncFile.MaxConnections \ SyncFile.ConnectionsPerThread)
        End If
        If providerThread IsNot Nothing Then
            If Not SendMessage(providerThread, BuildDownloadRequest(providerThread, pRequest.SessionID, pRequest.FileID)) Then
                Return False
            End If
            ' The reply removes this entry by the ToString() of a FileRequest rebuilt from session
            ' and file ID, so it is found only when that text matches.
            providerThread.Downloads(pRequest.ToString()) = pRequest
            Return True
        End If
        System.Threading.Thread.Sleep(1000)
        Return False
    End Function

    Public Function RequestDelete(ByVal pRequest As FileRequest) As Boolean
        ' The slot is read before the counter is advanced.
        Dim providerThread As ProviderThread = GetThread(1 + _NextContainerIndex)
        ' Deletes and uploads share this counter, so they interleave over primary slots
        ' 1..PrimaryThreadCount. Replies move it too, so it changes under SyncRoot.
        SyncLock SyncFile.SyncRoot
            _NextContainerIndex = (_NextContainerIndex + 1) Mod SyncFile.PrimaryThreadCount
        End SyncLock
        If providerThread IsNot Nothing Then Return SendMessage(providerThread, BuildDeleteRequest(providerThread, pRequest.SessionID, pRequest.FileID))
        System.Threading.Thread.Sleep(1000)
        Return False
    End Function

    ''' <summary>
    ''' Same slot rotation as RequestDelete, but a sent upload is also recorded in the thread's
    ''' Uploads until its reply arrives.
    ''' </summary>
    Public Function RequestUpload(ByVal pRequest As FileRequest, ByVal pData As Byte()) As Boolean
        Dim providerThread As ProviderThread = GetThread(1 + _NextContainerIndex)
        SyncLock SyncFile.SyncRoot
            _NextContainerIndex = (_NextContainerIndex + 1) Mod SyncFile.PrimaryThreadCount
        End SyncLock
        If providerThread IsNot Nothing Then
            If Not SendMessage(providerThread, BuildUploadRequest(providerThread, pRequest.SessionID, pRequest.FileID, pData)) Then
                Return False
            End If
            providerThread.Uploads(pRequest.ToString()) = pRequest
            Return True
        End If
        System.Threading.Thread.Sleep(1000)
        Return False
    End Function

    ''' <summary>
    ''' The first byte at pOffset selects the reply type. Returns False for an unknown type or a
    ''' length that does not fit the buffer, and True otherwise.
    ''' </summary>
    Protected Overrides Function ProcessResponse(ByVal pThread As ProviderThread, ByVal pBuffer As Byte(), ByVal pOffset As Integer, ByVal pLength As Integer, ByVal pBytesRead As Integer, ByVal pThreadIndex As Integer) As Boolean
        Dim uploadRequest As FileRequest
        Dim uploadFile As SyncFile
        Dim deleteRequest As FileRequest
        Dim deleteFile As SyncFile
        Dim data As Byte()
        Dim downloadRequest As FileRequest
        Dim dataLength As Long
        Select Case pBuffer(pOffset)
            Case 7
                Return True

            Case 3, 8
                'UPLOAD
                If pBuffer(pOffset) = 8 Then
                    uploadRequest = New FileRequest(pThread.SessionID, Common.Common.GetLongIntFromByteArray(pBuffer, pOffset + 1, 8))
                Else
                    uploadRequest = New FileRequest(Common.Common.GetStringFromByteArray(pBuffer, pOffset + 1, 256), Common.Common.GetLongIntFromByteArray(pBuffer, pOffset + 1 + 256, 8))
                    pThread.SessionID = uploadRequest.SessionID
                End If
                uploadFile = SyncFile.GetSyncFile(uploadRequest.SessionID, uploadRequest.FileID)
                Try
                    ' A record counts as changed when it was never synced (SyncedDate is MinValue)
                    ' or modified after its last sync. A changed Deleted record becomes Restored,
                    ' a changed Modified or Restored record is uploaded again if its local file
                    ' exists, and a Created record is completed with no data.
                    If uploadFile.GetAction() = SyncFile.SyncAction.Deleted AndAlso (uploadFile.SyncedDate = Date.MinValue OrElse uploadFile.ModifiedDate > uploadFile.SyncedDate) Then
                        uploadFile.SetAction(SyncFile.SyncAction.Restored, Nothing, False)
                    ElseIf (uploadFile.GetAction() = SyncFile.SyncAction.Modified OrElse uploadFile.GetAction() = SyncFile.SyncAction.Restored) AndAlso (uploadFile.SyncedDate = Date.MinValue OrElse uploadFile.ModifiedDate > uploadFile.SyncedDate) Then
                        If System.IO.File.Exists(uploadFile.GetLocalPath()) Then
                            uploadFile.Upload()
                        End If
                    ElseIf uploadFile.GetAction() = SyncFile.SyncAction.Created Then
                        SyncFile.Complete(uploadRequest.SessionID, uploadRequest.FileID, Nothing)
                    End If
                    SyncLock SyncFile.SyncRoot
                        _NextContainerIndex = (_NextContainerIndex + 1) Mod SyncFile.PrimaryThreadCount
                    End SyncLock
                Finally
                    uploadFile.Unlock()
                    uploadFile.Save()
                End Try
                ' Removing the entry and releasing the slot happen after Finally, so they are
                ' skipped if the Try body throws.
                pThread.Uploads.Remove(uploadRequest.ToString())
                SyncFile.TransferSlots.Release()
                Return True

            Case 6, 10
                'DELETE
                If pBuffer(pOffset) = 10 Then
                    deleteRequest = New FileRequest(pThread.SessionID, Common.Common.GetLongIntFromByteArray(pBuffer, pOffset + 1, 8))
                Else
                    deleteRequest = New FileRequest(Common.Common.GetStringFromByteArray(pBuffer, pOffset + 1, 256), Common.Common.GetLongIntFromByteArray(pBuffer, pOffset + 1 + 256, 8))
                    pThread.SessionID = deleteRequest.SessionID
                End If
                deleteFile = SyncFile.GetSyncFile(deleteRequest.SessionID, deleteRequest.FileID)
                Try
                    ' Delete replies remove the cached copy and only unlock the record, with no
                    ' save, no Uploads change and no slot release.
                    If System.IO.File.Exists(deleteFile.GetCachePath()) Then System.IO.File.Delete(deleteFile.GetCachePath())
                Finally
                    deleteFile.Unlock()
                End Try
                Return True

            Case 4, 9
                'DOWNLOAD
                dataLength = 0
                data = Nothing
                ' Type 9 layout is file ID at +1, length at +9 and data from +17. Type 4 puts a
                ' 256-byte session first, so the length is at +265 and data starts at +273.
                If pBuffer(pOffset) = 9 Then
                    downloadRequest = New FileRequest(pThread.SessionID, Common.Common.GetLongIntFromByteArray(pBuffer, pOffset + 1, 8))
                    dataLength = Common.Common.GetLongIntFromByteArray(pBuffer, pOffset + 1 + 8, 8)
                    ' The length must fit between the data start and the end of pBuffer; with a
                    ' 100-byte buffer and pOffset 0, at most 83 bytes are accepted. The check uses
                    ' pBuffer.Length, not pLength.
                    If dataLength < 0 OrElse dataLength > CLng(pBuffer.Length) - (CLng(pOffset) + 1 + 8 + 8) Then
                        Return False
                    End If
                    ReDim data(CInt(dataLength) - 1)
                    Array.Copy(pBuffer, pOffset + 1 + 8 + 8, data, 0, data.Length)
                Else
                    downloadRequest = New FileRequest(Common.Common.GetStringFromByteArray(pBuffer, pOffset + 1, 256), Common.Common.GetLongIntFromByteArray(pBuffer, pOffset + 1 + 256, 8))
                    dataLength = Common.Common.GetLongIntFromByteArray(pBuffer, pOffset + 1 + 256 + 8, 8)
                    If dataLength < 0 OrElse dataLength > CLng(pBuffer.Length) - (CLng(pOffset) + 1 + 256 + 8 + 8) Then
                        Return False
                    End If
                    ReDim data(CInt(dataLength) - 1)
                    Array.Copy(pBuffer, pOffset + 1 + 256 + 8 + 8, data, 0, data.Length)
                    pThread.SessionID = downloadRequest.SessionID
                End If

                ' A zero length yields an empty array, but Complete is given Nothing in that case.
                If dataLength > 0 Then
                    SyncFile.Complete(downloadRequest.SessionID, downloadRequest.FileID, data)
                Else
                    SyncFile.Complete(downloadRequest.SessionID, downloadRequest.FileID, Nothing)
                End If
                pThread.Downloads.Remove(downloadRequest.ToString())
                Return True

            Case Else
                Return False
        End Select

    End Function

End Class
