''' <summary>
''' Settings shared by a TCPBaseParent and its clients.
''' </summary>
Public Class TCPSettings
    ''' <summary>Receivers that may run at once.</summary>
    Public MaxReceivers As Integer
    ''' <summary>Milliseconds a client with nothing pending may stay idle before Cleanup drops it.</summary>
    Public ClientTimeout As Long
    ''' <summary>Map bytes for a block not yet received; at least as long as any map.</summary>
    Public EmptyMap As Byte()
    ''' <summary>Map bytes for received data; at least as long as any block.</summary>
    Public FilledMap As Byte()
    Public ErrorLog As Common.Logger
End Class
