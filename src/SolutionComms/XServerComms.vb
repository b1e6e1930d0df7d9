''' <summary>
''' Server side that owns XClientComms connections (the type of XClientComms.zServer).
''' </summary>
Public Class XServerComms
End Class
