' Stores and lists files on the local disk, treating every directory and file path as relative to
' a configured prefix folder. The constructor makes that prefix end in a backslash, so the other
' methods build full paths by concatenation. Methods that touch the disk return False instead of
' throwing, and report the exception through Settings.Comms. The listing methods return names with
' the prefix removed.
Imports System.IO

Public Class Local
    Inherits CloudProvider

    Public Sub New(ByVal Settings As SolutionComms.CloudConfig)
        MyBase.New(Settings)
        ' Adds a backslash when it is missing, for example "C:\data" becomes "C:\data\". This is
        ' done on the passed config object itself. An empty or null prefix is left unchanged.
        If Not String.IsNullOrEmpty(Settings.PrefixPath) Then
            Dim lastChar As String = CStr(Settings.PrefixPath(Settings.PrefixPath.Length - 1))
            If lastChar <> "\" Then
                Settings.PrefixPath &= "\"
            End If
        End If
    End Sub

    Protected Overrides Function ParsePath() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Always returns False and never assigns size, so callers get no size from this provider.
    ''' </summary>
    Public Overrides Function FileSize(ByVal dirpath As String, ByVal filename As String, ByRef size As Long) As Boolean
        Return False
    End Function

    Public Overrides Function CreateDir(ByVal dirpath As String) As Boolean
        Try
            Directory.CreateDirectory(Settings.PrefixPath & dirpath)
            Return True
        Catch ex As Exception
            Settings.Comms.ReportException(ex)
        End Try
        Return False
    End Function
    Protected Overrides Function PutFile(ByVal dirpath As String, ByVal filename As String, ByVal data As Byte()) As Boolean
        Try
            File.WriteAllBytes(Settings.PrefixPath & dirpath & "\" & filename, data)
            Return True
        Catch ex As Exception
            Settings.Comms.ReportException(ex)
        End Try
        Return False

    End Function
    Public Overrides Function DeleteFile(ByVal dirpath As String, ByVal filename As String) As Boolean
        Try
            File.Delete(Settings.PrefixPath & dirpath & "\" & filename)
            Return True
        Catch ex As Exception
            Settings.Comms.ReportException(ex)
        End Try
        Return False
    End Function
    Public Overrides Function DeleteDir(ByVal dirpath As String) As Boolean
        Try
            ' Passing True deletes the directory's files and subdirectories as well.
            Directory.Delete(Settings.PrefixPath & dirpath, True)
            Return True
        Catch ex As Exception
            Settings.Comms.ReportException(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' On failure, data keeps whatever value the caller passed in.
    ''' </summary>
    Public Overrides Function GetFile(ByVal dirpath As String, ByVal filename As String, ByRef data As Byte(), ByVal SuppressExceptions As Boolean) As Boolean
        Try
            data = File.ReadAllBytes(Settings.PrefixPath & dirpath & "\" & filename)
            Return True
        Catch ex As Exception
            ' Callers that expect the file may be missing can pass True to skip the error report.
            If Not SuppressExceptions Then
                Settings.Comms.ReportError("Download failed " & filename & " " & ex.Message)
            End If
        End Try
        Return False
    End Function
    Public Overrides Function SubDir(ByRef ReturnDirPathList As System.Collections.Generic.List(Of String)) As Boolean
        Try
            ReturnDirPathList = New List(Of String)
            ' GetDirectories returns full paths, such as "C:\data\logs". Removing the prefix turns
            ' this into "logs". Replace removes every occurrence of the prefix, not only the
            ' leading one.
            ReturnDirPathList.AddRange(Directory.GetDirectories(Settings.PrefixPath))
            For x As Integer = 0 To ReturnDirPathList.Count - 1
                'strip out prefix
                ReturnDirPathList(x) = ReturnDirPathList(x).Replace(Settings.PrefixPath, "")
            Next
            Return True
        Catch ex As Exception
            Settings.Comms.ReportException(ex)
        End Try
        Return False
    End Function
    Public Overrides Function Files(ByVal dirpath As String, ByRef ReturnFilePathList As System.Collections.Generic.List(Of String)) As Boolean
        Try
            ReturnFilePathList = New List(Of String)
            ' Only the file name is kept, for example "C:\data\logs\a.txt" with dirpath "logs"
            ' becomes "a.txt".
            ReturnFilePathList.AddRange(Directory.GetFiles(Settings.PrefixPath & dirpath))
            For x As Integer = 0 To ReturnFilePathList.Count - 1
                'strip out prefix
                ReturnFilePathList(x) = ReturnFilePathList(x).Replace(Settings.PrefixPath & dirpath & "\", "")
            Next
            Return True
        Catch ex As Exception
            Settings.Comms.ReportException(ex)
        End Try
        Return False
    End Function
End Class
