''' <summary>
''' Controller that owns the comms managers (the type of BaseCommsManager.Owner).
''' </summary>
Public Class CommsController
End Class
