''' <summary>
''' Made by the service when it starts and finalized when it stops.
''' </summary>
Public Class SubScriptFactory
    Private _logger As Common.Logger
    Private _name As String
    Private _configure As Boolean

    Public Sub New(ByVal logger As Common.Logger, ByVal name As String, ByVal configure As Boolean)
        _logger = logger
        _name = name
        _configure = configure
    End Sub

    Public Sub ServiceFinalize()
    End Sub
End Class
