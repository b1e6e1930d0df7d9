Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports CloudProvider
Imports Xunit

Public Class FileSystemProviderTests
    <Fact>
    Public Sub StoreReadListDeleteAndRefuse()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
        Dim settings As New Hashtable
        settings(Encoding.ASCII.GetString(New Byte() {67, 76, 79, 85, 68, 95, 87, 73, 78, 68, 79, 87, 83, 95, 83, 72, 65, 82, 69})) = folder
        Dim provider As New FileSystemProvider(New Common.Logger("FileSystemProviderTests"), settings)

        Assert.True(provider.UploadObject("any", "a.txt", {1, 2, 3}))
        Assert.True(provider.UploadObject("any", "b.txt", {4, 5}))
        Dim data() As Byte = Nothing
        Assert.True(provider.DownloadObject("any", "b.txt", data, False))
        Assert.Equal(New Byte() {4, 5}, data)
        Dim names As List(Of String) = Nothing
        Assert.True(provider.ListObjects("any", names))
        Assert.Equal({"a.txt", "b.txt"}, names.Select(Function(n) n.Trim("/"c, "\"c)).OrderBy(Function(n) n))
        For Each name In names
            Assert.True(provider.DownloadObject("any", name, data, True))
        Next

        Assert.True(provider.DeleteObject("any", "a.txt"))
        Assert.False(provider.DownloadObject("any", "a.txt", data, True))
        Assert.Equal(New Byte() {1, 2, 3}, data)

        Dim escaped = Guid.NewGuid.ToString("N")
        Assert.False(provider.UploadObject("any", "..\" & escaped, {9}))
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath, escaped)))
        Assert.Contains(escaped, LogText("FileSystemProviderTests"))
    End Sub
End Class

''' <summary>
''' The WebDAV server at WEBDAV_URL (.ci/run starts one), or else one that this fixture starts on a
''' free loopback port from tests/webdav and stops after the tests.
''' </summary>
Public Class WebDavServer
    Implements IDisposable

    Public ReadOnly Url As String = Environment.GetEnvironmentVariable("WEBDAV_URL")
    Private ReadOnly _server As Process

    Public Sub New()
        If Not String.IsNullOrEmpty(Url) Then Return
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(folder, "tests", "webdav"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        _server = Process.Start(New ProcessStartInfo("node", "server.js " & port) With {
            .WorkingDirectory = Path.Combine(folder, "tests", "webdav"), .UseShellExecute = False})
        Url = "http://127.0.0.1:" & port
        For attempt = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", port)
                End Using
                Return
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _server IsNot Nothing Then
            _server.Kill()
            _server.WaitForExit()
        End If
    End Sub
End Class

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
        Assert.False(provider.ListFolder(folder, items, False))
        Assert.Empty(items)
        Assert.Contains("404", LogText("WebDavProviderTests"))
    End Sub
End Class
