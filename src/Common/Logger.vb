' Every public write method funnels into WriteLine, so each entry gets the same timestamp prefix,
' and all appends from one instance go through one lock.
Imports System.IO
Imports System.Text

''' <summary>
''' Appends time-stamped lines to a text file named after the logger in the application's folder.
''' </summary>
Public Class Logger
    Private _path As String

    Public Sub New(ByVal name As String)
        _path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name & Encoding.ASCII.GetString(New Byte() {&H2E, &H6C, &H6F, &H67}))
    End Sub

    Public Sub WriteLine(ByVal text As String)
        ' Locking the instance keeps concurrent appends from interleaving; two Logger instances
        ' with the same name do not share this lock.
        SyncLock Me
            File.AppendAllText(_path, Utility.FormatUniversalDate(DateTime.Now) & Encoding.ASCII.GetString(New Byte() {&H20}) & text & Environment.NewLine)
        End SyncLock
    End Sub

    Public Sub WriteLog(ByVal text As String)
        WriteLine(text)
    End Sub

    Public Sub WriteError(ByVal ex As Exception)
        WriteLine(ex.ToString)
    End Sub

    Public Sub WriteException(ByVal ex As Exception)
        WriteError(ex)
    End Sub

    Public Sub LogError(ByVal ex As Exception)
        WriteError(ex)
    End Sub
End Class
