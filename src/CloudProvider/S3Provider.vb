' Stores and fetches objects in S3 buckets for the BasicProvider base class, using two client
' libraries side by side. The constructor reads the host, keys and location from custom properties
' and sets m_usefastput, which decides whether Download and Upload use LitS3 clients or AWS SDK
' clients. Every other operation uses an AWS SDK client obtained from GetClient and handed back
' through DisposeClient in a Finally block. LitS3 clients are kept in a lock-guarded list and
' reused. Every public operation reports success as a Boolean and logs the exception instead of
' throwing.
Imports Amazon.S3
Imports System.IO

Public Class S3Provider
    Inherits BasicProvider
    ''' <summary>
    ''' Service host, used as ServiceURL for SDK clients and as Host for LitS3 clients, and compared
    ''' in the constructor to choose m_usefastput.
    ''' </summary>
    Private m_host As String = System.Text.Encoding.ASCII.GetString(New Byte() {})
    ''' <summary>
    ''' The access key and the secret key below go to both client kinds, so both libraries sign
    ''' requests with the same credentials.
    ''' </summary>
    Private m_accesskey As String = System.Text.Encoding.ASCII.GetString(New Byte() {})
    Private m_secretaccesskey As String = System.Text.Encoding.ASCII.GetString(New Byte() {})
    ''' <summary>
    ''' Read only by CreateBucket to pick a bucket region.
    ''' </summary>
    Private m_location As String = System.Text.Encoding.ASCII.GetString(New Byte() {})
    ''' <summary>
    ''' When True, Download and Upload use pooled LitS3 clients; otherwise they use the SDK client.
    ''' </summary>
    Private m_usefastput As Boolean = False
    ''' <summary>
    ''' Idle LitS3 clients, used as a stack; every access locks the list itself, so concurrent calls
    ''' never hand the same client out twice.
    ''' </summary>
    Private litclients As New System.Collections.Generic.List(Of Object)

#Region " Constructors "

    ''' <summary>
    ''' Each property is read in its own Try, so a failed lookup leaves only that field at its
    ''' initial value while the rest are still read.
    ''' </summary>
    Public Sub New(ByVal log As Common.ILog, ByVal customProperties As System.Collections.Hashtable)
        MyBase.New(log, customProperties)
        Try
            m_host = GetCustomProperty(System.Text.Encoding.ASCII.GetString(New Byte() {67, 76, 79, 85, 68, 95, 65, 77, 65, 90, 79, 78, 95, 83, 51, 95, 69, 78, 68, 80, 79, 73, 78, 84}))
        Catch ex As Exception
        End Try

        Try
            m_accesskey = GetCustomProperty(System.Text.Encoding.ASCII.GetString(New Byte() {67, 76, 79, 85, 68, 95, 65, 77, 65, 90, 79, 78, 95, 83, 51, 95, 73, 68}))
        Catch ex As Exception
        End Try

        Try
            m_secretaccesskey = GetCustomProperty(System.Text.Encoding.ASCII.GetString(New Byte() {67, 76, 79, 85, 68, 95, 65, 77, 65, 90, 79, 78, 95, 83, 51, 95, 75, 69, 89}))
        Catch ex As Exception
        End Try

        Try
            m_location = GetCustomProperty(System.Text.Encoding.ASCII.GetString(New Byte() {67, 76, 79, 85, 68, 95, 65, 77, 65, 90, 79, 78, 95, 83, 51, 95, 82, 69, 71, 73, 79, 78}))
        Catch ex As Exception
        End Try

        ' If we are connecting to Amazon, we can use the fast PUT option
        If m_host = System.Text.Encoding.ASCII.GetString(New Byte() {115, 51, 46, 97, 109, 97, 122, 111, 110, 97, 119, 115, 46, 99, 111, 109}) Then
            ' Probes the bucket's location with an SDK client; this needs m_host and the keys read
            ' above.
            Try
                Dim client As AmazonS3 = CType(GetClient(), AmazonS3)
                Try
                    Dim req As New Amazon.S3.Model.GetBucketLocationRequest()
                    req.BucketName = GetBucketName()
                    ' Fast PUT is enabled only when the reported location equals one fixed value;
                    ' any other location leaves it False.
                    m_usefastput = (client.GetBucketLocation(req).Location = System.Text.Encoding.ASCII.GetString(New Byte() {85, 83}))
                    'If the get didn't throw an exception, we have connected successfully and know the bucket region, so we are done
                    Return
                Finally
                    ' The Finally runs on the Return above as well, so the probing client is
                    ' always handed back.
                    DisposeClient(client)
                End Try
            Catch ex As Exception
                ' Any failure to create the client or read the location leaves m_usefastput False,
                ' so the SDK path is used.
                Return
            End Try
        End If
        ' Reached only when the host differs from the fixed string checked above.
        m_usefastput = True
    End Sub

#End Region

#Region " Createing client instances "

    ''' <summary>
    ''' Builds an SDK client from the fields read in the constructor; MaxErrorRetry = 1 caps
    ''' automatic retries at one per request.
    ''' </summary>
    Protected Overrides Function CreateClient() As Object
        Dim config As AmazonS3Config = New Amazon.S3.AmazonS3Config()
        config.ServiceURL = m_host
        config.MaxErrorRetry = 1
        ' Proxy settings are applied only when m_proxyhost is non-empty, and then host and port
        ' come from m_proxy.Address.
        If Not Common.Utility.IsNullOrEmpty(m_proxyhost) Then
            config.ProxyHost = m_proxy.Address.Host
            config.ProxyPort = m_proxy.Address.Port
            config.ProxyUsername = m_proxyuser
            config.ProxyPassword = m_proxypass
        End If
        Return Amazon.AWSClientFactory.CreateAmazonS3Client(m_accesskey, m_secretaccesskey, config)
    End Function

#End Region

#Region " IStreamingProvider (IBasicProvider) Methods "

    ''' <summary>
    ''' Reuses the most recently returned client, or creates a new one when none is idle; the pool
    ''' has no upper bound.
    ''' </summary>
    Private Function GetLitS3Client() As Object
        SyncLock litclients
            If litclients.Count = 0 Then
                Return CreateLitS3Client()
            Else
                ' Taking the last element makes the removal cheap, with no shifting of the list.
                Dim c As Object = litclients(litclients.Count - 1)
                litclients.RemoveAt(litclients.Count - 1)
                Return c
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a client to the pool instead of disposing it, so the pool grows to the peak number
    ''' of concurrent calls.
    ''' </summary>
    Private Sub DisposeLitS3Client(ByVal c As Object)
        SyncLock litclients
            litclients.Add(c)
        End SyncLock
    End Sub

    Private Function CreateLitS3Client() As Object
        ' Unlike CreateClient, the proxy is handed to LitS3 whether or not a proxy host is
        ' configured.
        Dim c As New LitS3.S3Service(m_proxy)
        c.AccessKeyID = m_accesskey
        c.Host = m_host
        c.SecretAccessKey = m_secretaccesskey
        Return c
    End Function

    ''' <summary>
    ''' Uses a metadata request, so no object body is transferred; size is written only when the
    ''' request succeeds.
    ''' </summary>
    Public Overrides Function GetFileSize(ByVal bucketname As String, ByVal resource As String, ByRef size As Long) As Boolean
        Try
            Dim client As AmazonS3 = CType(GetClient(), AmazonS3)
            Try
                Dim req As New Amazon.S3.Model.GetObjectMetadataRequest()
                req.WithBucketName(bucketname).WithKey(resource)
                Dim resp As Amazon.S3.Model.GetObjectMetadataResponse = client.GetObjectMetadata(req)
                size = resp.ContentLength
                Return True
            Finally
                DisposeClient(client)
            End Try
        Catch ex As Exception
            Logging.LogException(ex)
        End Try

        Return False
    End Function

    Public Overloads Overrides Function Download(ByVal bucketname As String, ByVal resource As String, ByRef data() As Byte, ByVal suppresslogging As Boolean) As Boolean
        Try
            If m_usefastput Then
                Dim client As LitS3.S3Service = CType(GetLitS3Client(), LitS3.S3Service)
                Try
                    ' LitS3 fills the ByRef data array itself.
                    client.GetObject(bucketname, resource, data)
                    Return True
                Finally
                    DisposeLitS3Client(client)
                End Try
            Else
                Dim client As AmazonS3 = CType(GetClient(), AmazonS3)
                Try
                    Dim req As New Amazon.S3.Model.GetObjectRequest()
                    req.WithBucketName(bucketname).WithKey(resource)
                    ' Disposing the response closes its stream, so the connection is let go.
                    Using resp As Amazon.S3.Model.GetObjectResponse = client.GetObject(req)
                        ' The buffer is sized from ContentLength; for 10 bytes, ReDim data(9)
                        ' gives 10 slots. A length beyond Integer range makes CInt throw, and the
                        ' Catch then returns False.
                        ReDim data(CInt(resp.ContentLength) - 1)
                        Dim offset As Integer = 0
                        Dim read As Integer = 0

                        ' Read may return fewer bytes than asked, so the loop keeps reading until
                        ' the buffer is full or the stream returns 0.
                        Do
                            read = resp.ResponseStream.Read(data, offset, data.Length - offset)
                            offset += read
                        Loop While read > 0 AndAlso offset < data.Length
                        ' For a 10-byte object arriving as 6 then 4 bytes, offset reaches 10 and
                        ' True is returned; if the stream ends after 6 bytes, False is returned.
                        Return (offset = data.Length)
                    End Using
                Finally
                    DisposeClient(client)
                End Try
            End If
        Catch ex As Exception
            ' Callers probing for optional objects can pass suppresslogging to keep expected
            ' failures out of the log; the message holds a fixed prefix, the bucket, the resource
            ' and the exception text.
            If Not suppresslogging Then
                Logging.LogError(System.Text.Encoding.ASCII.GetString(New Byte() {68, 111, 119, 110, 108, 111, 97, 100, 32, 102, 97, 105, 108, 101, 100, 32}) & bucketname & System.Text.Encoding.ASCII.GetString(New Byte() {32}) & resource & System.Text.Encoding.ASCII.GetString(New Byte() {32}) & ex.Message)
            End If
        End Try

        Return False
    End Function

    Protected Overrides Function Upload(ByVal bucketname As String, ByVal resource As String, ByVal data() As Byte) As Boolean
        Try
            If m_usefastput Then
                Dim client As LitS3.S3Service = CType(GetLitS3Client(), LitS3.S3Service)
                ' The data array is wrapped as a stream, since both libraries upload from a
                ' stream.
                Dim m As New IO.MemoryStream(data)
                Try
                    ' LitS3 is given the length explicitly as a Long.
                    client.AddObject(m, CLng(data.Length), bucketname, resource)
                    Return True
                Finally
                    ' The stream is disposed before the client goes back to the pool, whether or
                    ' not the upload succeeded.
                    m.Dispose()
                    DisposeLitS3Client(client)
                End Try
            Else
                Dim client As AmazonS3 = CType(GetClient(), AmazonS3)
                Dim m As New IO.MemoryStream(data)
                Try
                    Dim req As New Amazon.S3.Model.PutObjectRequest()
                    req.WithBucketName(bucketname).WithKey(resource)
                    req.WithInputStream(m)
                    ' The SDK reads the request body from the MemoryStream, which is closed only
                    ' after PutObject returns or throws.
                    client.PutObject(req)
                    Return True
                Finally
                    m.Close()
                    m.Dispose()
                    DisposeClient(client)
                End Try
            End If
        Catch ex As Exception
            Logging.LogException(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns True once DeleteObject returns without throwing.
    ''' </summary>
    Public Overloads Overrides Function Delete(ByVal bucketname As String, ByVal resource As String) As Boolean
        Try
            Dim client As AmazonS3 = CType(GetClient(), AmazonS3)
            Try
                Dim req As New Amazon.S3.Model.DeleteObjectRequest()
                req.WithBucketName(bucketname).WithKey(resource)
                client.DeleteObject(req)
                Return True
            Finally
                DisposeClient(client)
            End Try
        Catch ex As Exception
            Logging.LogException(ex)
        End Try

        Return False
    End Function

#End Region

#Region " IStreamingProvider Methods "

    ''' <summary>
    ''' Sets one of three regions when m_location matches a fixed name; any other value leaves the
    ''' request region unset.
    ''' </summary>
    Public Overrides Function CreateBucket(ByVal bucketname As String) As Boolean
        Try
            Dim client As AmazonS3 = CType(GetClient(), AmazonS3)
            Try
                Dim req As New Amazon.S3.Model.PutBucketRequest()
                req.WithBucketName(bucketname)
                Select Case m_location
                    Case System.Text.Encoding.ASCII.GetString(New Byte() {85, 83, 95, 87, 69, 83, 84})
                        req.WithBucketRegion(Amazon.S3.Model.S3Region.SFO)
                    Case System.Text.Encoding.ASCII.GetString(New Byte() {65, 83, 73, 65, 95, 80, 65, 67, 73, 70, 73, 67})
                        req.WithBucketRegion(Amazon.S3.Model.S3Region.APS)
                    Case System.Text.Encoding.ASCII.GetString(New Byte() {69, 85})
                        req.WithBucketRegion(Amazon.S3.Model.S3Region.EU)
                End Select
                client.PutBucket(req)
                Return True
            Finally
                DisposeClient(client)
            End Try
        Catch ex As Exception
            Logging.LogException(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' containers is replaced before the request, so if ListBuckets throws the caller gets an empty
    ''' list and False.
    ''' </summary>
    Public Overrides Function ListBuckets(ByRef containers As System.Collections.Generic.List(Of String)) As Boolean
        Try
            Dim client As AmazonS3 = CType(GetClient(), AmazonS3)
            Try
                containers = New System.Collections.Generic.List(Of String)
                Dim req As New Amazon.S3.Model.ListBucketsRequest()
                For Each bucket As Amazon.S3.Model.S3Bucket In client.ListBuckets(req).Buckets
                    containers.Add(bucket.BucketName)
                Next
                Return True
            Finally
                DisposeClient(client)
            End Try
        Catch ex As Exception
            Logging.LogException(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Pages through the bucket by sending the last key received as the marker for the next
    ''' request.
    ''' </summary>
    Public Overrides Function ListFiles(ByVal bucketname As String, ByRef resources As System.Collections.Generic.List(Of String)) As Boolean
        Try
            Dim client As AmazonS3 = CType(GetClient(), AmazonS3)
            Try
                resources = New System.Collections.Generic.List(Of String)
                'Since S3 only return 1000 resources per request, we need to check if there are more resources
                Dim req As New Amazon.S3.Model.ListObjectsRequest()
                req.WithBucketName(bucketname)
                Dim objects As System.Collections.Generic.List(Of Amazon.S3.Model.S3Object) = client.ListObjects(req).S3Objects
                Do While objects.Count > 0
                    Dim gotanyonthispage As Boolean = False
                    For Each obj As Amazon.S3.Model.S3Object In objects
                        ' Skips a key equal to the last one added, so a key returned again at a
                        ' page boundary is not listed twice.
                        If resources.Count = 0 OrElse resources(resources.Count - 1) <> obj.Key Then
                            resources.Add(obj.Key)
                            gotanyonthispage = True
                        End If
                    Next

                    ' Stops when a page adds no new keys, so a repeated page cannot loop forever.
                    If Not gotanyonthispage Then Exit Do
                    ' With keys a to c on one page, the next request uses marker c and asks for
                    ' keys after it; an empty page ends the loop.
                    req.WithMarker(resources(resources.Count - 1))
                    objects = client.ListObjects(req).S3Objects
                Loop
                Return True
            Finally
                DisposeClient(client)
            End Try
        Catch ex As Exception
            Logging.LogException(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns True once DeleteBucket returns without throwing; any exception is logged and gives
    ''' False.
    ''' </summary>
    Public Overrides Function DeleteBucket(ByVal bucketname As String) As Boolean
        Try
            Dim client As AmazonS3 = CType(GetClient(), AmazonS3)
            Try
                Dim req As New Amazon.S3.Model.DeleteBucketRequest()
                req.WithBucketName(bucketname)
                client.DeleteBucket(req)
                Return True
            Finally
                DisposeClient(client)
            End Try
        Catch ex As Exception
            Logging.LogException(ex)
        End Try

        Return False
    End Function

#End Region

End Class
