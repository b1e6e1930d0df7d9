' Copies a named file's bytes into a caller-supplied buffer, trying peers through the group
' downloader first and falling back to the cloud store. The peer attempt needs a hash file on disk
' of exactly 16 bytes and at least one peer, then waits briefly on the request's completion event.
' The cloud attempt either waits on that same event, for an asynchronous store, or uses the
' store's return value. Shared counters on the request type, guarded by its stats lock, record
' peer hits and misses.
Partial Public Class SolutionCommsClient
    Private LoggingEnabled As Boolean
    ''' <summary>
    ''' When this is Nothing, DownloadGroupFileData skips both attempts, leaves ReadBytesFailed
    ''' untouched and returns False.
    ''' </summary>
    Private CloudStorage As CloudProvider.CloudFileStore
    ''' <summary>
    ''' Dereferenced whenever the hash file exists, so it must be set by then.
    ''' </summary>
    Private GroupFileDownloader As GroupFileDownloader


    ''' <summary>
    ''' Returns True only after ReadByteData has been filled. ReadBytesFailed becomes True once the
    ''' peer attempt is abandoned and the cloud store is tried.
    ''' </summary>
    Private Function DownloadGroupFileData(ByVal FileRequest As SolutionComms.GroupFileRequest, ByVal ReadByteData As Byte(), ByVal IsDownloader As Boolean, ByRef ReadBytesFailed As Boolean) As Boolean
        If Not Me.CloudStorage Is Nothing Then
            ReadBytesFailed = False

            ' Used only to report elapsed milliseconds in the completion log messages.
            Dim StartTime As DateTime = DateTime.Now

            If LoggingEnabled Then SolutionComms.GroupFileRequest.Logger.Log((System.Text.Encoding.ASCII.GetString(New Byte() {&H44, &H6F, &H77, &H6E, &H6C, &H6F, &H61, &H64, &H20, &H73, &H74, &H61, &H72, &H74, &H20})) & FileRequest.FileName.ToString)


            If System.IO.File.Exists(FileRequest.HashFilePath) Then
                If Me.GroupFileDownloader.PeerCount > 0 Then
                    Dim FileData() As Byte = System.IO.File.ReadAllBytes(FileRequest.HashFilePath)

                    ' A hash file of any other length skips the peer attempt entirely.
                    If FileData.Length = 16 Then
                        Me.GroupFileDownloader.DownloadFile(FileRequest.FileName, FileData)

                        ' Peers get only 125 ms. A timeout falls through to the cloud store.
                        If FileRequest.DownloadCompleteEvent.WaitOne(125) Then
                            If LoggingEnabled Then
                                With SolutionComms.GroupFileRequest.Logger
                                    .Log((System.Text.Encoding.ASCII.GetString(New Byte() {&H44, &H6F, &H77, &H6E, &H6C, &H6F, &H61, &H64, &H20, &H66, &H69, &H6E, &H69, &H73, &H68, &H65, &H64, &H20, &H28, &H4E, &H65, &H74, &H77, &H6F, &H72, &H6B, &H41, &H63, &H63, &H65, &H6C, &H65, &H72, &H61, &H74, &H6F, &H72, &H29, &H20})) & FileRequest.FileName.ToString & (System.Text.Encoding.ASCII.GetString(New Byte() {&H20})) & CInt(DateTime.Now.Subtract(StartTime).TotalMilliseconds) & (System.Text.Encoding.ASCII.GetString(New Byte() {&H20, &H6D, &H53})))
                                End With
                            End If

                            ' The counters are shared through the type, so concurrent downloads
                            ' must update them under the lock.
                            SyncLock SolutionComms.GroupFileRequest.NetworkStatsLock
                                SolutionComms.GroupFileRequest.TotalDownloads += 1
                            End SyncLock


                            ' If the event fires without data, the method returns False and the
                            ' cloud store is not tried.
                            If Not FileRequest.DownloadData Is Nothing Then
                                Dim Data() As Byte = GetFileData(FileRequest.FileName.ToString, FileRequest.DownloadData)
                                ' ReadByteData must be at least as long as the data GetFileData
                                ' returns, or Array.Copy throws.
                                Array.Copy(Data, 0, ReadByteData, 0, Data.Length)
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    End If
                End If
            End If

            ' Reached on any peer miss: no hash file, no peers, wrong hash length or a 125 ms
            ' timeout.
            ReadBytesFailed = True

            ' Every one of those misses is counted as a timeout, even when no peer request was
            ' made.
            SyncLock SolutionComms.GroupFileRequest.NetworkStatsLock
                SolutionComms.GroupFileRequest.TotalDownloadsTimedOut += 1
                SolutionComms.GroupFileRequest.LastDownloadTime = DateTime.Now
            End SyncLock

            ' An asynchronous store signals completion through the request's event and fills
            ' DownloadData, which is read after the wait.
            If Me.CloudStorage.IsAsynchronous Then
                Me.CloudStorage.DownloadFile(FileRequest.FileName, ReadByteData, IsDownloader)
                ' Waits up to 120000 ms, two minutes, before treating the download as timed out.
                If FileRequest.DownloadCompleteEvent.WaitOne(120000) Then
                    If Not FileRequest.DownloadData Is Nothing Then
                        Dim Data() As Byte = GetFileData(FileRequest.FileName.ToString, FileRequest.DownloadData)
                        Array.Copy(Data, 0, ReadByteData, 0, Data.Length)


                        If LoggingEnabled Then
                            With SolutionComms.GroupFileRequest.Logger
                                .Log((System.Text.Encoding.ASCII.GetString(New Byte() {&H44, &H6F, &H77, &H6E, &H6C, &H6F, &H61, &H64, &H20, &H66, &H69, &H6E, &H69, &H73, &H68, &H65, &H64, &H20})) & FileRequest.FileName.ToString & (System.Text.Encoding.ASCII.GetString(New Byte() {&H20})) & CInt(DateTime.Now.Subtract(StartTime).TotalMilliseconds) & (System.Text.Encoding.ASCII.GetString(New Byte() {&H20, &H6D, &H53})))
                            End With
                        End If


                        Return True
                    End If
                    ' The event fired but no data arrived. Failures go to the event log only when
                    ' IsDownloader is False.
                    If Not IsDownloader Then SolutionComms.GroupFileRequest.Logger.EventLogInfo((System.Text.Encoding.ASCII.GetString(New Byte() {&H44, &H6F, &H77, &H6E, &H6C, &H6F, &H61, &H64, &H20, &H66, &H61, &H69, &H6C, &H65, &H64, &H20})) & FileRequest.FileName.ToString)
                ElseIf Not IsDownloader Then
                    SolutionComms.GroupFileRequest.Logger.EventLogInfo((System.Text.Encoding.ASCII.GetString(New Byte() {&H44, &H6F, &H77, &H6E, &H6C, &H6F, &H61, &H64, &H20, &H74, &H69, &H6D, &H65, &H6F, &H75, &H74, &H20})) & FileRequest.FileName.ToString)
                End If
            Else
                ' A synchronous store fills DownloadData itself and reports success through its
                ' return value.
                If Me.CloudStorage.DownloadFile(FileRequest.FileName, FileRequest.DownloadData, IsDownloader) Then
                    Dim Data() As Byte = GetFileData(FileRequest.FileName.ToString, FileRequest.DownloadData)
                    Array.Copy(Data, 0, ReadByteData, 0, Data.Length)

                    If LoggingEnabled Then
                        With SolutionComms.GroupFileRequest.Logger
                            .Log((System.Text.Encoding.ASCII.GetString(New Byte() {&H44, &H6F, &H77, &H6E, &H6C, &H6F, &H61, &H64, &H20, &H66, &H69, &H6E, &H69, &H73, &H68, &H65, &H64, &H20})) & FileRequest.FileName.ToString & (System.Text.Encoding.ASCII.GetString(New Byte() {&H20})) & CInt(DateTime.Now.Subtract(StartTime).TotalMilliseconds) & (System.Text.Encoding.ASCII.GetString(New Byte() {&H20, &H6D, &H53})))
                        End With
                    End If

                    Return True
                End If
                If Not IsDownloader Then SolutionComms.GroupFileRequest.Logger.EventLogInfo((System.Text.Encoding.ASCII.GetString(New Byte() {&H44, &H6F, &H77, &H6E, &H6C, &H6F, &H61, &H64, &H20, &H66, &H61, &H69, &H6C, &H65, &H64, &H20})) & FileRequest.FileName.ToString)
            End If
        End If

        ' Reached when there is no cloud store or the cloud attempt produced no data.
        Return False
    End Function


End Class
