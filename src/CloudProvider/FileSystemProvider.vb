' Stores objects as files directly under one configured folder, using the local file system to
' fill the cloud storage provider contract. Container arguments are ignored, and each object name
' is turned into a path by ResolveObjectPath, which refuses names that leave the folder. Container
' creation and deletion succeed without doing anything, and listing reports one fixed container.
' File errors are logged and returned as False.
Imports System.IO
Imports System.Text


Public Class FileSystemProvider
    Inherits CloudStorageProvider


    ''' <summary>
    ''' Empty means the current directory; otherwise the constructor ensures a trailing backslash so
    ''' object names can be appended directly.
    ''' </summary>
    Private _strFileSystemRoot As String = ""

    Public Sub New(ByVal logger As Common.Logger, ByVal cloudSettings As Hashtable)
        MyBase.New(logger, cloudSettings)

        ' Any failure reading the setting is swallowed, leaving the root empty so the provider
        ' works from the current directory.
        Try
            _strFileSystemRoot = Me.GetSetting(Encoding.ASCII.GetString(New Byte() {67, 76, 79, 85, 68, 95, 87, 73, 78, 68, 79, 87, 83, 95, 83, 72, 65, 82, 69}))
            If Not Common.Utility.IsEmpty(_strFileSystemRoot) AndAlso ( _
                    _strFileSystemRoot(_strFileSystemRoot.Length - 1) <> "\") Then
                _strFileSystemRoot += "\"
            End If
        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Function GetClient() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Both paths are normalized with GetFullPath, so ".." segments are resolved before a
    ''' case-insensitive prefix check. Example: root "C:\data\" and name "..\x" give "C:\x", which
    ''' lacks the prefix "C:\data\" and throws.
    ''' </summary>
    Private Function ResolveObjectPath(ByVal objName As String) As String
        Dim basePath As String = Path.GetFullPath(If(Common.Utility.IsEmpty(_strFileSystemRoot), ".", _strFileSystemRoot))
        ' The trailing separator stops a sibling such as "C:\data2\f" from passing the prefix
        ' check for "C:\data".
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            basePath += Path.DirectorySeparatorChar
        End If
        ' With an empty root the name resolves against the current directory, matching the "."
        ' base above.
        Dim fullPath As String = Path.GetFullPath(_strFileSystemRoot + objName)
        If Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("Object name resolves outside the storage folder: " + objName)
        End If
        Return fullPath
    End Function

    Public Overrides Function GetObjectSize(ByVal contPath As String, ByVal objName As String, ByRef size As Long) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Containers are not modeled as directories, so nothing is removed.
    ''' </summary>
    Public Overrides Function DeleteContainer(ByVal contPath As String) As Boolean
        Return True
    End Function

    Protected Overrides Function UploadObjectData(ByVal contPath As String, ByVal objName As String, ByVal data As Byte()) As Boolean
        Try
            ' Missing directories are not created; an escaping name throws in ResolveObjectPath
            ' and ends here as a logged False.
            File.WriteAllBytes(ResolveObjectPath(objName), data)
            Return True
        Catch ex As Exception
            _logger.WriteError(ex)
        End Try
        Return False
    End Function

    Public Overrides Function DeleteObject(ByVal contPath As String, ByVal objName As String) As Boolean
        Try
            ' File.Delete does not throw for a missing file, so deleting an absent object returns
            ' True.
            File.Delete(ResolveObjectPath(objName))
            Return True
        Catch ex As Exception
            _logger.WriteError(ex)
        End Try
        Return False
    End Function

    Public Overrides Function CreateContainer(ByVal contPath As String) As Boolean
        Return True
    End Function

    Public Overrides Function DownloadObject(ByVal contPath As String, ByVal objName As String, ByRef data As Byte(), ByVal silent As Boolean) As Boolean
        Try
            ' On failure data keeps its previous value; silent only suppresses the log line.
            data = File.ReadAllBytes(ResolveObjectPath(objName))
            Return True
        Catch ex As Exception
            If Not silent Then _logger.WriteLog(Encoding.ASCII.GetString(New Byte() {68, 111, 119, 110, 108, 111, 97, 100, 32, 102, 97, 105, 108, 101, 100, 32}) + objName + Encoding.ASCII.GetString(New Byte() {32}) + ex.Message)
        End Try
        Return False
    End Function

    Public Overrides Function ListContainers(ByRef contList As List(Of String)) As Boolean
        contList = New List(Of String)
        contList.Add(Encoding.ASCII.GetString(New Byte() {82, 79, 79, 84}))
        Return True
    End Function

    Public Overrides Function ListObjects(ByVal contPath As String, ByRef objList As List(Of String)) As Boolean
        Try
            objList = New List(Of String)
            ' Only top-level files are listed, as full paths; the loop strips the root so entries
            ' match the names the other methods take. An empty root lists the current directory.
            Dim listRoot As String = If(Common.Utility.IsEmpty(_strFileSystemRoot), "." + Path.DirectorySeparatorChar, _strFileSystemRoot)
            ' GetFiles builds each path from listRoot as passed, which is what lets the loop below
            ' strip it.
            objList.AddRange(Directory.GetFiles(listRoot))

            For i As Integer = 0 To objList.Count - 1
                objList(i) = objList(i).Replace(listRoot, Encoding.ASCII.GetString(New Byte() {}))
            Next

            Return True
        Catch ex As Exception
            _logger.WriteError(ex)
        End Try

        Return False
    End Function
End Class
