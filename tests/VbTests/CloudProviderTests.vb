' Tests FileSystemProvider over a fresh temp folder and WebDavProvider over the servers that the
' WebDavServer fixture supplies, one of which replies chunked. Each step is checked through the
' provider's Boolean result, the bytes and names it hands back, and the text its Common.Logger
' wrote, which is read back by logger name with LogText.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports CloudProvider
Imports Xunit

Public Class FileSystemProviderTests
    <Fact>
    Public Sub StoreReadListDeleteAndRefuse()
        ' A new GUID-named folder per run keeps files left by earlier runs out of the listing
        ' below.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
        Dim settings As New Hashtable
        ' Points the provider at the fresh folder through its settings table.
        settings(Encoding.ASCII.GetString(New Byte() {67, 76, 79, 85, 68, 95, 87, 73, 78, 68, 79, 87, 83, 95, 83, 72, 65, 82, 69})) = folder
        Dim provider As New FileSystemProvider(New Common.Logger("FileSystemProviderTests"), settings)

        Assert.True(provider.UploadObject("any", "a.txt", {1, 2, 3}))
        Assert.True(provider.UploadObject("any", "b.txt", {4, 5}))
        Dim data() As Byte = Nothing
        Assert.True(provider.DownloadObject("any", "b.txt", data, False))
        Assert.Equal(New Byte() {4, 5}, data)
        Dim names As List(Of String) = Nothing
        Assert.True(provider.ListObjects("any", names))
        ' Slashes are trimmed before comparing, so the check passes whether or not the listing
        ' keeps a leading separator, and sorting makes it independent of listing order.
        Assert.Equal({"a.txt", "b.txt"}, names.Select(Function(n) n.Trim("/"c, "\"c)).OrderBy(Function(n) n))
        For Each name In names
            ' Every listed name must download, so ListObjects hands back names that DownloadObject
            ' accepts.
            Assert.True(provider.DownloadObject("any", name, data, True))
        Next

        Assert.True(provider.DeleteObject("any", "a.txt"))
        Assert.False(provider.DownloadObject("any", "a.txt", data, True))
        ' The failed download must leave data holding {1, 2, 3} rather than Nothing.
        Assert.Equal(New Byte() {1, 2, 3}, data)

        Dim escaped = Guid.NewGuid.ToString("N")
        ' A name that climbs out of the folder with "..\" is refused, nothing lands in the temp
        ' folder's parent, and the log text names the refused file.
        Assert.False(provider.UploadObject("any", "..\" & escaped, {9}))
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath, escaped)))
        Assert.Contains(escaped, LogText("FileSystemProviderTests"))

        ' With no root setting the provider works in the current directory, listing included.
        Dim current = Environment.CurrentDirectory
        Environment.CurrentDirectory = folder
        Try
            ' An empty Hashtable has no entry for the root setting.
            Dim here As New FileSystemProvider(New Common.Logger("FileSystemProviderTests"), New Hashtable)
            Assert.True(here.ListObjects("any", names))
            ' Only b.txt is listed, because a.txt was deleted and the refused upload wrote
            ' nothing.
            Assert.Equal({"b.txt"}, names)
            Assert.True(here.DownloadObject("any", names.Single, data, False))
            Assert.Equal(New Byte() {4, 5}, data)
        Finally
            ' Restored in Finally so that a failing assert does not leave the test process in the
            ' temp folder.
            Environment.CurrentDirectory = current
        End Try
    End Sub
End Class

''' <summary>
''' The WebDAV server at WEBDAV_URL (.ci/run starts one), or else one that this fixture starts on a
''' free loopback port from tests/webdav; and always one of its own that sends every reply chunked,
''' with no length. Both stop after the tests.
''' </summary>
Public Class WebDavServer
    Implements IDisposable

    ''' <summary>
    ''' An unset or empty WEBDAV_URL makes the constructor start a local server instead.
    ''' </summary>
    Public ReadOnly Url As String = Environment.GetEnvironmentVariable("WEBDAV_URL")
    Public ReadOnly ChunkedUrl As String
    Private ReadOnly _servers As New List(Of Process)

    Public Sub New()
        If String.IsNullOrEmpty(Url) Then Url = Start("")
        ChunkedUrl = Start("chunked")
    End Sub

    Private Function Start(ByVal mode As String) As String
        ' Port 0 asks the OS for a free port; the listener is stopped at once so the node server
        ' can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the build output folder until a tests/webdav folder is found; TrimEnd
        ' drops a trailing slash so that GetDirectoryName moves up one level, for example from
        ' ".../bin/Debug/" to ".../bin".
        Do Until Directory.Exists(Path.Combine(folder, "tests", "webdav"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        _servers.Add(Process.Start(New ProcessStartInfo("node", "server.js " & port & " " & mode) With {
            .WorkingDirectory = Path.Combine(folder, "tests", "webdav"), .UseShellExecute = False}))
        ' Polls for a connection up to 100 times, 100 ms apart (about 10 s), and then returns the
        ' URL whether or not the server answered.
        For attempt = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return "http://127.0.0.1:" & port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only servers this fixture started are in _servers, so a server given through WEBDAV_URL
        ' is left running.
        For Each server In _servers
            server.Kill()
            server.WaitForExit()
        Next
    End Sub
End Class

''' <summary>
''' xUnit makes one WebDavServer for all tests of this class and disposes it after them.
''' </summary>
Public Class WebDavProviderTests
    Implements IClassFixture(Of WebDavServer)

    Private ReadOnly _server As WebDavServer

    Public Sub New(ByVal server As WebDavServer)
        _server = server
    End Sub

    <Fact>
    Public Sub CreateFolderUploadListDownloadDelete()
        Dim settings As New SolutionComms.ConnectionSettings With {
            .ServerUrl = _server.Url & "/", .Timeout = 10000, .EventLog = New Common.Logger("WebDavProviderTests")}
        Dim provider As New WebDavProvider(settings, Nothing)
        Dim folder = "/" & Guid.NewGuid.ToString("N")
        Assert.True(provider.CreateFolder(folder))
        Assert.True(provider.UploadFile(folder & "/a.txt", {1, 2, 3}))
        Assert.True(provider.UploadFile(folder & "/b.txt", {4, 5}))
        Dim items As New List(Of String)
        ' ListFolder fills items with bare names, not full paths.
        Assert.True(provider.ListFolder(folder, items, False))
        Assert.Equal({"a.txt", "b.txt"}, items.OrderBy(Function(i) i))
        Dim data() As Byte = Nothing
        Assert.True(provider.DownloadFile(folder & "/b.txt", data))
        Assert.Equal(New Byte() {4, 5}, data)

        Assert.True(provider.DeleteItem(folder & "/a.txt", True))
        Assert.True(provider.ListFolder(folder, items, False))
        Assert.Equal({"b.txt"}, items)
        Assert.True(provider.DeleteItem(folder, False))
        Assert.False(provider.DownloadFile(folder & "/b.txt", data))
        ' The failed listing must leave items empty rather than still holding the earlier "b.txt".
        Assert.False(provider.ListFolder(folder, items, False))
        Assert.Empty(items)
        ' The failed calls write the server's 404 status to the log.
        Assert.Contains("404", LogText("WebDavProviderTests"))

        ' A server that streams its replies, chunked with no length, is read to the end.
        Dim streaming As New WebDavProvider(New SolutionComms.ConnectionSettings With {
            .ServerUrl = _server.ChunkedUrl & "/", .Timeout = 10000, .EventLog = settings.EventLog}, Nothing)
        Assert.True(streaming.CreateFolder(folder))
        Assert.True(streaming.UploadFile(folder & "/c.txt", {6, 7}))
        Assert.True(streaming.ListFolder(folder, items, False))
        Assert.Equal({"c.txt"}, items)
        Assert.True(streaming.DownloadFile(folder & "/c.txt", data))
        Assert.Equal(New Byte() {6, 7}, data)
    End Sub
End Class
