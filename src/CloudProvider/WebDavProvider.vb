' Gives the program a small set of file operations against a remote HTTP file server: listing a
' folder, uploading, downloading, creating a folder and deleting an item, each answering True or
' False. Every public method turns a relative path into a full address with BuildRequestUri, then
' hands the verb, optional headers and body to PerformRequest. PerformRequest sends a single
' request and passes back the response body and numeric status by reference. Each caller then
' judges success from that status code. The connection settings and proxy given to the constructor
' are shared by every request; the settings also supply the timeout, the credentials and the event
' log where failures are written.
Imports System.Text
Imports System.Net
Imports System.Xml

Public Class WebDavProvider


#Region "Member Variables"
    ''' <summary>
    ''' Read on every request for ServerUrl, Timeout, UserName, Password, Domain and EventLog; it is
    ''' set once by the constructor and never replaced.
    ''' </summary>
    Private connectionSettings As SolutionComms.ConnectionSettings
    ''' <summary>
    ''' Assigned to the Proxy property of every request exactly as it was given.
    ''' </summary>
    Private proxy As WebProxy
#End Region

#Region "Methods"
    Public Sub New(ByVal connection As SolutionComms.ConnectionSettings, ByVal requestProxy As WebProxy)
        connectionSettings = connection
        proxy = requestProxy
    End Sub

    Private Function BuildRequestUri(ByVal path As String, ByVal isFile As Boolean) As String

        If (isFile = True) Then
            Return String.Concat(connectionSettings.ServerUrl.Trim("/"c), System.Text.Encoding.UTF8.GetString(New Byte() {47}), path.Trim("/"c))
        Else
            If (path = System.Text.Encoding.UTF8.GetString(New Byte() {47})) Then
                Return String.Concat(connectionSettings.ServerUrl.Trim("/"c), System.Text.Encoding.UTF8.GetString(New Byte() {47}))
            Else
                Return String.Concat(connectionSettings.ServerUrl.Trim("/"c), System.Text.Encoding.UTF8.GetString(New Byte() {47}), path.Trim("/"c))
            End If
        End If

    End Function

    ''' <summary>
    ''' Fills items with the names of the entries that the server lists for the folder, each
    ''' relative to the folder's own address.
    ''' </summary>
    Public Function ListFolder(ByVal path As String, ByVal items As List(Of String), ByVal fastRun As Boolean) As Boolean

        Dim documentStr As New StringBuilder
        Dim postParams As IDictionary(Of String, String) = New Dictionary(Of String, String)
        Dim payloadData As Byte() = Nothing
        Dim responseCode As Integer = 0
        Dim folderUri As String

        folderUri = Me.BuildRequestUri(path, False)

        items.Clear()
        ' PerformRequest sets this header on the request and converts the body back into bytes
        ' with UTF-8.
        postParams.Add(System.Text.Encoding.UTF8.GetString(New Byte() {68, 101, 112, 116, 104}), System.Text.Encoding.UTF8.GetString(New Byte() {49}))
        documentStr.Append(System.Text.Encoding.UTF8.GetString(New Byte() {60, 63, 120, 109, 108, 32, 118, 101, 114, 115, 105, 111, 110, 61, 34, 49, 46, 48, 34, 32, 101, 110, 99, 111, 100, 105, 110, 103, 61, 34, 117, 116, 102, 45, 56, 34, 32, 63, 62, 60, 112, 114, 111, 112, 102, 105, 110, 100, 32, 120, 109, 108, 110, 115, 61, 34, 68, 65, 86, 58, 34, 62, 60, 112, 114, 111, 112, 110, 97, 109, 101, 47, 62, 60, 47, 112, 114, 111, 112, 102, 105, 110, 100, 62}))
        ' Only 207 counts as a successful listing; any other status returns False with items left
        ' empty.
        If (Me.PerformRequest(folderUri, System.Text.Encoding.UTF8.GetString(New Byte() {80, 82, 79, 80, 70, 73, 78, 68}), postParams, System.Text.Encoding.UTF8.GetBytes(documentStr.ToString), payloadData, responseCode, False) = True AndAlso responseCode = 207) Then

            Dim xmlDoc As XmlDocument
            Dim mstream As System.IO.MemoryStream
            Dim objectNode As XmlNode
            Dim itemName As String
            Dim itemHref As String
            Dim nsmgr As XmlNamespaceManager

            'replace bad characters
            folderUri = folderUri.Replace(System.Text.Encoding.UTF8.GetString(New Byte() {104, 116, 116, 112, 115, 58, 47, 47}), System.Text.Encoding.UTF8.GetString(New Byte() {104, 116, 116, 112, 58, 47, 47}))

            'load into xml object
            mstream = New System.IO.MemoryStream(payloadData)
            ' The Finally releases the stream even when Load throws on a reply that is not
            ' well-formed XML; that exception is not caught here, so it leaves ListFolder instead
            ' of returning False.
            Try
                xmlDoc = New System.Xml.XmlDocument
                xmlDoc.Load(mstream)
                nsmgr = New System.Xml.XmlNamespaceManager(xmlDoc.NameTable)
                ' SelectSingleNode below resolves its prefix through this manager, so the prefix
                ' registered here and the one in the query must match.
                nsmgr.AddNamespace(System.Text.Encoding.UTF8.GetString(New Byte() {100}), System.Text.Encoding.UTF8.GetString(New Byte() {68, 65, 86, 58}))

                ' Each child of the root element is taken as one entry, and its selected node's
                ' text supplies the entry's address.
                For Each objectNode In xmlDoc.DocumentElement.ChildNodes

                    'get the current item name
                    itemName = objectNode.SelectSingleNode(System.Text.Encoding.UTF8.GetString(New Byte() {100, 58, 104, 114, 101, 102}), nsmgr).InnerXml
                    ' Percent-escapes are decoded before the prefix is stripped, so an entry named
                    ' "a%20b" ends up as "a b".
                    itemName = System.Uri.UnescapeDataString(itemName)

                    'replace unwanted characters
                    itemHref = itemName.Replace(System.Text.Encoding.UTF8.GetString(New Byte() {104, 116, 116, 112, 115, 58, 47, 47}), System.Text.Encoding.UTF8.GetString(New Byte() {104, 116, 116, 112, 58, 47, 47}))
                    ' Both folderUri and each href went through the same Replace
                    ' beforehand, so prefix stripping compares like with like. Order matters:
                    ' the form with the separator goes first. Example: href R + "/b.txt"
                    ' becomes "b.txt", while href R becomes empty and is skipped as the folder
                    ' itself.
                    itemName = itemHref.Replace(folderUri & System.Text.Encoding.UTF8.GetString(New Byte() {47}), System.Text.Encoding.UTF8.GetString(New Byte() {}))
                    itemName = itemName.Replace(folderUri, System.Text.Encoding.UTF8.GetString(New Byte() {}))
                    itemName = itemName.Replace(folderUri.Trim("/"c), System.Text.Encoding.UTF8.GetString(New Byte() {}))

                    'add to the list
                    If (itemName.Length > 0) Then items.Add(itemName.Trim("/"c)) 'because paths must not begin with root slash == '/'
                Next
            Finally
                mstream.Close()
                mstream.Dispose()
            End Try

            ' True is returned even when every entry turned out to be the folder itself, which
            ' leaves items empty.
            Return True

        End If

        Return False

    End Function

    ''' <summary>
    ''' Sends the whole of fileData as the body to the file address with overwrite set, which only
    ''' this caller does.
    ''' </summary>
    Public Function UploadFile(ByVal path As String, ByVal fileData As Byte()) As Boolean

        Dim payloadData As Byte() = Nothing
        Dim responseCode As Integer = 0
        Dim uriString As String

        uriString = Me.BuildRequestUri(path, True)
        ' AndAlso binds tighter than OrElse, so this reads as: the request failed, or the status
        ' is neither 200 nor 201. For example, 201 succeeds and 204 fails.
        If (Me.PerformRequest(uriString, System.Text.Encoding.UTF8.GetString(New Byte() {80, 85, 84}), Nothing, fileData, payloadData, responseCode, True) = False OrElse responseCode <> 200 AndAlso responseCode <> 201) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Only status 200 counts as success. Another success status still fills fileData but returns
    ''' False, and on an exception fileData keeps whatever value the caller passed in.
    ''' </summary>
    Public Function DownloadFile(ByVal path As String, ByRef fileData As Byte()) As Boolean
        Dim uriString As String
        Dim responseCode As Integer = 0
        uriString = Me.BuildRequestUri(path, True)
        ' The whole body is read into fileData, whether or not the response declares its length.
        If (Me.PerformRequest(uriString, System.Text.Encoding.UTF8.GetString(New Byte() {71, 69, 84}), Nothing, Nothing, fileData, responseCode, False) = False OrElse responseCode <> 200) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Sends no body, so PerformRequest sets no content type or length; a status of 200 or 201
    ''' counts as the folder having been created.
    ''' </summary>
    Public Function CreateFolder(ByVal folderPath As String) As Boolean

        Dim payloadData As Byte() = Nothing
        Dim responseCode As Integer = 0
        Dim uriString As String

        uriString = Me.BuildRequestUri(folderPath, False)
        If (Me.PerformRequest(uriString, System.Text.Encoding.UTF8.GetString(New Byte() {77, 75, 67, 79, 76}), Nothing, Nothing, payloadData, responseCode, False) = False OrElse responseCode <> 200 AndAlso responseCode <> 201) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Treats 403 and 404 as success alongside 200 and 204, so an item that is refused or already
    ''' gone counts as deleted. GetResponse raises error statuses as exceptions, and PerformRequest
    ''' maps those two back to codes for this verb.
    ''' </summary>
    Public Function DeleteItem(ByVal path As String, ByVal isFile As Boolean) As Boolean

        Dim payloadData As Byte() = Nothing
        Dim responseCode As Integer = 0
        Dim uriString As String

        uriString = Me.BuildRequestUri(path, isFile)
        If (Me.PerformRequest(uriString, System.Text.Encoding.UTF8.GetString(New Byte() {68, 69, 76, 69, 84, 69}), Nothing, Nothing, payloadData, responseCode, False)) Then
            Select Case responseCode
                Case 200, 204, 403, 404
                    Return True
            End Select
        End If

        Return False

    End Function

    ''' <summary>
    ''' Reports through its ByRef parameters: responseData receives the full body and responseCode
    ''' the numeric status. It returns True when a response was read, or for the two mapped delete
    ''' errors. The method, headers and content length must all be set before GetRequestStream, and
    ''' the body must be written and closed before GetResponse is called.
    ''' </summary>
    Private Function PerformRequest(ByVal uriString As String, ByVal verb As String, ByVal requestHeaders As System.Collections.Generic.IDictionary(Of String, String), ByVal requestData As Byte(), ByRef responseData As Byte(), ByRef responseCode As Integer, ByVal overwrite As Boolean) As Boolean

        Dim request As WebRequest = WebRequest.Create(uriString)
        request.Proxy = proxy
        Dim response As HttpWebResponse

        ' A fresh group name for each request keeps it from reusing a pooled connection that
        ' another request opened.
        request.ConnectionGroupName = Guid.NewGuid().ToString
        ' WebRequest measures this timeout in milliseconds, and it covers both GetRequestStream
        ' and GetResponse.
        request.Timeout = connectionSettings.Timeout

        ' Credentials are attached only when both the user name and the password are non-empty,
        ' and the domain is added only when one is configured; otherwise the request goes out with
        ' no credentials.
        If (String.IsNullOrEmpty(connectionSettings.UserName) = False _
                AndAlso String.IsNullOrEmpty(connectionSettings.Password) = False) Then
            If (String.IsNullOrEmpty(connectionSettings.Domain) = False) Then
                request.Credentials() = New System.Net.NetworkCredential(connectionSettings.UserName, connectionSettings.Password, connectionSettings.Domain)
            Else
                request.Credentials() = New System.Net.NetworkCredential(connectionSettings.UserName, connectionSettings.Password)
            End If
        End If

        request.Method = verb

        ' Set replaces any existing value of the same name instead of adding a second one.
        If (requestHeaders IsNot Nothing) Then
            For Each postHeader As String In requestHeaders.Keys
                request.Headers.Set(postHeader, requestHeaders.Item(postHeader))
            Next
        End If

        Try
            ' This header is added to every request. Because it is added inside the Try, an error
            ' here is handled like a network failure.
            request.Headers.Add(System.Text.Encoding.UTF8.GetString(New Byte() {84, 114, 97, 110, 115, 108, 97, 116, 101}), System.Text.Encoding.UTF8.GetString(New Byte() {70}))

            If (requestData IsNot Nothing) Then

                ' The extra header is sent only when there is a body and overwrite is True.
                If (overwrite = True) Then
                    request.Headers.Add(System.Text.Encoding.UTF8.GetString(New Byte() {79, 118, 101, 114, 119, 114, 105, 116, 101}), System.Text.Encoding.UTF8.GetString(New Byte() {84}))
                End If

                request.ContentType = System.Text.Encoding.UTF8.GetString(New Byte() {97, 112, 112, 108, 105, 99, 97, 116, 105, 111, 110, 47, 111, 99, 116, 101, 116, 45, 115, 116, 114, 101, 97, 109})
                ' The content length is set to the full array, so the single Write below must send
                ' every byte before the stream is closed.
                request.ContentLength = requestData.Length
                Dim requestStream As System.IO.Stream = request.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
                requestStream.Close()
            End If

            response = CType(request.GetResponse(), HttpWebResponse)

            Try

                ' A declared length is read into a buffer of that size; a body of no declared
                ' length (-1, as in a chunked reply) or of length 0 is read to its end.
                If (response.ContentLength > 0) Then
                    responseData = New Byte(CInt(response.ContentLength) - 1) {}
                    Using responseStream As System.IO.Stream = response.GetResponseStream()

                        Try

                            Dim bytesProcessed As Integer
                            Dim bytesRead As Integer = 0

                            ' bytesRead is the offset, so each Read fills what is left of the
                            ' buffer and the loop ends when Read returns 0. For example, with a
                            ' declared length of 10 and reads of 6 and then 4, the third Read asks
                            ' for 0 bytes and returns 0.
                            Do

                                bytesProcessed = responseStream.Read(responseData, bytesRead, (responseData.Length - bytesRead))
                                bytesRead = bytesRead + bytesProcessed
                            Loop Until bytesProcessed = 0

                        Finally
                            responseStream.Close()
                        End Try

                    End Using

                Else
                    Using responseStream As System.IO.Stream = response.GetResponseStream(), bodyStream As New System.IO.MemoryStream()
                        responseStream.CopyTo(bodyStream)
                        responseData = bodyStream.ToArray()
                    End Using
                End If

                ' The status is stored only after the body has been read, so a failure while
                ' reading leaves the code to the Catch below.
                responseCode = CType(response.StatusCode, Integer)

                Return True

            Finally
                ' The response is closed on both the normal path and the failing path, which frees
                ' its connection.
                response.Close()
            End Try

        Catch ex As System.Exception

            ' The error reply that a WebException carries is closed, so its connection is let go.
            If TypeOf ex Is WebException AndAlso CType(ex, WebException).Response IsNot Nothing Then CType(ex, WebException).Response.Close()

            ' For the verb that DeleteItem sends, an exception whose message contains this code
            ' after its first character is turned into that status and reported as a completed
            ' request.
            If (verb = System.Text.Encoding.UTF8.GetString(New Byte() {68, 69, 76, 69, 84, 69})) Then
                If (ex.Message.IndexOf(System.Text.Encoding.UTF8.GetString(New Byte() {52, 48, 51})) > 0) Then
                    'need to convert this exception to an allowed return code, HTTP 403
                    responseCode = 403
                    Return True
                End If
            End If

            If (verb = System.Text.Encoding.UTF8.GetString(New Byte() {68, 69, 76, 69, 84, 69})) Then
                If (ex.Message.IndexOf(System.Text.Encoding.UTF8.GetString(New Byte() {52, 48, 52})) > 0) Then
                    'need to convert this exception to an allowed return code, HTTP 404
                    responseCode = 404
                    Return True
                End If
            End If

            ' Any other failure is written to the settings' event log and reported as code 0, and
            ' no caller accepts 0 as success.
            connectionSettings.EventLog.WriteException(ex)
            responseCode = 0
            Return False

        End Try

    End Function

#End Region

End Class
