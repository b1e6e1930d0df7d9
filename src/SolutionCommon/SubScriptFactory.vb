''' <summary>
''' Made by the service when it starts and finalized when it stops.
''' </summary>
Public Class SubScriptFactory
    Public Sub New(ByVal logger As Common.Logger, ByVal name As String, ByVal configure As Boolean)
    End Sub

    Public Sub ServiceFinalize()
    End Sub
End Class
