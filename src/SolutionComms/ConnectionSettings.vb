''' <summary>
''' Where and how to reach a server: its address, the request timeout in milliseconds, the
''' credentials, and the log that failures go to.
''' </summary>
Public Class ConnectionSettings
    Public ServerUrl As String
    Public Timeout As Integer
    Public UserName As String
    Public Password As String
    Public Domain As String
    Public EventLog As Common.Logger
End Class
