' Wraps Azure blob storage behind the base provider's file and container operations, using an
' account built once in the constructor from the project settings. Each operation gets a client
' from the base class, builds an absolute URI from the account's blob endpoint, the container name
' and the file path, then lowercases it and strips underscores. It runs a single storage call and
' gives the client back in a Finally block. Exceptions are logged, or in downloads optionally
' reported, and the method returns False instead of throwing.
Imports Microsoft.WindowsAzure
Imports Microsoft.WindowsAzure.StorageClient

Public Class AzureProvider : Inherits BaseAzureProvider

    Private _account As CloudStorageAccount = Nothing

    Public Sub New(ByVal _projSettings As SolutionComms.vxProjectTypeProvider)
        MyBase.New(_projSettings)

        ' The True argument makes the account use HTTPS endpoints, so every URI built below starts
        ' with the HTTPS blob endpoint.
        _account = New CloudStorageAccount( _
                New StorageCredentialsAccountAndKey(_projSettings.accountName, _projSettings.sharedKey), True)
    End Sub

    Protected Overrides Function _GetClient() As Object
        Dim xClient As CloudBlobClient = _account.CreateCloudBlobClient()

        'Time out in milliseconds
        xClient.Timeout = New TimeSpan(0, 0, 0, 0, _projSettings.timeOut)
        Return xClient
    End Function

    ''' <summary>
    ''' Always reports failure and leaves fileSize unchanged, so callers cannot get a size through
    ''' this provider.
    ''' </summary>
    Public Overrides Function _GetFileSize(ByVal cntnerName As String, ByVal filePath As String, ByRef fileSize As Long) As Boolean
        Return False
    End Function

    Public Overrides Function _DeleteFile(ByVal cntnerName As String, ByVal filePath As String) As Boolean
        Try
            ' If acquiring the client throws, the inner Finally is never entered, so nothing is
            ' released and the outer Catch only logs.
            Dim _azureClient As CloudBlobClient = CType(_AcquireClient(), CloudBlobClient)
            Try
                ' The whole URI is lowercased and stripped of underscores, file name included. For
                ' example, container "My_Docs" and path "Read_Me.txt" become
                ' ".../mydocs/readme.txt".
                Dim blobPath As String = (_account.BlobEndpoint.ToString & cntnerName & "/" & filePath).ToLower.Replace("_", "")
                Dim file As CloudBlob = _azureClient.GetBlobReference(blobPath)
                file.Delete()
                Return True
            Finally
                ' Runs before the outer Catch, so the client is returned on both success and
                ' failure.
                _ReleaseClient(_azureClient)
            End Try
        Catch ex As Exception
            _projSettings._log._ProviderLogException(ex)
        End Try
        Return False
    End Function

    Public Overrides Function _DownloadFile(ByVal cntnerName As String, ByVal filePath As String, ByRef byteFile As Byte(), ByVal output_errors As Boolean) As Boolean
        Try
            Dim _azureClient As CloudBlobClient = CType(_AcquireClient(), CloudBlobClient)
            Try
                Dim blobPath As String = (_account.BlobEndpoint.ToString & cntnerName & "/" & filePath).ToLower.Replace("_", "")
                Dim file As CloudBlob = _azureClient.GetBlobReference(blobPath)
                ' On failure byteFile keeps whatever the caller passed in.
                byteFile = file.DownloadByteArray()
                Return True
            Finally
                _ReleaseClient(_azureClient)
            End Try
        Catch ex As Exception
            ' The message is logged only when output_errors is False; with True the failure is
            ' silent apart from the return value.
            If Not output_errors = True Then
                _projSettings._log._ProviderLogMessage("Download failed " & cntnerName & " " & filePath & " " & ex.Message)
            End If
        End Try
        Return False
    End Function

    Protected Overrides Function _UploadFile(ByVal cntnerName As String, ByVal filePath As String, ByVal byteFile As Byte()) As Boolean
        Try
            Dim _azureClient As CloudBlobClient = CType(_AcquireClient(), CloudBlobClient)
            Try
                Dim blobPath As String = (_account.BlobEndpoint.ToString & cntnerName & "/" & filePath).ToLower.Replace("_", "")
                ' The blob is built straight from the URI and the account credentials, not from
                ' the acquired client, although the client is still acquired and released.
                Dim file As New CloudBlob(blobPath, _account.Credentials)
                file.UploadByteArray(byteFile)
                Return True
            Finally
                _ReleaseClient(_azureClient)
            End Try
        Catch ex As Exception
            _projSettings._log._ProviderLogException(ex)
        End Try
        Return False
    End Function

    Public Overrides Function _GetContainerList(ByRef containerPathList As List(Of String)) As Boolean
        Try
            Dim _azureClient As CloudBlobClient = CType(_AcquireClient(), CloudBlobClient)
            Try
                ' The caller's list is replaced before enumeration, so a failure partway through
                ' leaves it holding the names gathered so far.
                containerPathList = New List(Of String)
                For Each container As CloudBlobContainer In _azureClient.ListContainers()
                    containerPathList.Add(container.Name)
                Next

                Return True
            Finally
                _ReleaseClient(_azureClient)
            End Try
        Catch ex As Exception
            _projSettings._log._ProviderLogException(ex)
        End Try
        Return False
    End Function


    Public Overrides Function _CreateContainer(ByVal cntnerName As String) As Boolean
        Try
            Dim _azureClient As CloudBlobClient = CType(_AcquireClient(), CloudBlobClient)
            Try
                ' Container URIs follow the same lowercase and no-underscore rule as blob paths,
                ' so "My_Docs" maps to the same container as "mydocs".
                Dim containerName As String = (_account.BlobEndpoint.ToString & cntnerName).ToLower.Replace("_", "")
                Dim container As New CloudBlobContainer(containerName, _account.Credentials)
                ' Returns True whether the container was just created or already existed.
                container.CreateIfNotExist()
                Return True
            Finally
                _ReleaseClient(_azureClient)
            End Try
        Catch ex As Exception
            _projSettings._log._ProviderLogException(ex)
        End Try
        Return False
    End Function

    Public Overrides Function _DeleteContainer(ByVal cntnerName As String) As Boolean
        Try
            Dim _azureClient As CloudBlobClient = CType(_AcquireClient(), CloudBlobClient)
            Try
                Dim containerName As String = (_account.BlobEndpoint.ToString & cntnerName).ToLower.Replace("_", "")
                Dim container As CloudBlobContainer = _azureClient.GetContainerReference(containerName)
                container.Delete()
                Return True
            Finally
                _ReleaseClient(_azureClient)
            End Try
        Catch ex As Exception
            _projSettings._log._ProviderLogException(ex)
        End Try
        Return False
    End Function

    Public Overrides Function _GetFileList(ByVal cntnerName As String, ByRef filePathList As List(Of String)) As Boolean
        Try
            Dim _azureClient As CloudBlobClient = CType(_AcquireClient(), CloudBlobClient)
            Try
                filePathList = New List(Of String)
                Dim containerName As String = (_account.BlobEndpoint.ToString & cntnerName).ToLower.Replace("_", "")
                Dim container As CloudBlobContainer = _azureClient.GetContainerReference(containerName)
                For Each file As IListBlobItem In container.ListBlobs()
                    ' Removing the container URI plus "/" leaves just the blob name. For example,
                    ' ".../mydocs/a.txt" becomes "a.txt".
                    filePathList.Add(file.Uri.ToString.Replace(containerName & "/", ""))
                Next

                Return True
            Finally
                _ReleaseClient(_azureClient)
            End Try
        Catch ex As Exception
            _projSettings._log._ProviderLogException(ex)
        End Try
        Return False
    End Function

End Class
