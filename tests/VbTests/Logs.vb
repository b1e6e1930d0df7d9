Imports System.IO

''' <summary>Reads what a Common.Logger of the given name wrote, found by its name in the application's folder.</summary>
Module Logs
    Public Function LogText(ByVal name As String) As String
        Dim files = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, name & ".*")
        Return If(files.Length = 0, "", File.ReadAllText(files(0)))
    End Function
End Module
