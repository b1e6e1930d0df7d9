Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading
Imports System.IO

''' <summary>
''' Extend XClientComms with Solution specific features
''' </summary>
Public Class XClientComms
	''' <summary>Raw socket</summary>
	Public baseSocket As Socket

	''' <summary>max buffer allocated for inbound data transfers</summary>
	Public Const MAX_WORKER_BUFFER As Integer = 65536

	''' <summary>max socket buffer size (1Mb)</summary>
	Public Const SOCKET_BUFFER_SIZE As Integer = 1024 * 1024

	''' <summary>buffer used to receive information</summary>
	Public receiveBuffer As Byte()

	''' <summary>buffer used to send information</summary>
	Public sendBuffer As Byte()

	''' <summary>current byte position in data</summary>
	Public worker As Integer										' current byte position in data

	''' <summary>whether comms has shut down</summary>
	Public zDead As Integer
	''' <summary>time of last ping</summary>
	Public zPingTime As String
	''' <summary>time of last pong</summary>
	Public zPongTime As String
	''' <summary>buffer size for sends</summary>
	Public zInternalSendBufferSize As Integer
	''' <summary>buffer size for receives</summary>
	Public zInternalReceiveBufferSize As Integer

	''' <summary>hashtable for event lookups</summary>
	Public zEventLookup As Hashtable
	''' <summary>hashtable for method lookups</summary>
	Public zMethodLookup As Hashtable
	''' <summary>hashtable for binary data lookups</summary>
	Public zBinaryLookup As Hashtable
	''' <summary>count of binary data</summary>
	Public zBinaryCount As Integer

	''' <summary>control key</summary>
	Public controlkey As Byte()
	''' <summary>control vector</summary>
	Public controlvector As Byte()

	''' <summary>whether discarding incoming data</summary>
	Public zDiscarding As Boolean
	''' <summary>Current looked up event data</summary>
	Public zTempEventData As String
	''' <summary>Current looked up methodname</summary>
	Public zTempMethodData As String
	''' <summary>Current looked up binary data</summary>
	Public zTempBinaryData As String
	''' <summary>binary data</summary>
	Public zBinaryData As Byte()

	''' <summary>signal when all async calls completed</summary>
	Public zAutoResetAsync As System.Threading.AutoResetEvent
	''' <summary>server owning this connection</summary>
	Public zServer As XServerComms

#Region "Routines called by the public API"

    ''' <summary>
    ''' Closes socket safely
    ''' </summary>
    Public Sub CloseSocket()
        ' A Nothing socket also throws here, and the Catch below absorbs that too.
        Try
            baseSocket.Close()

        Catch e As Exception
            ' dont care what error closing  issues, just don't let the program abend
        End Try

		' This always runs, because any error from closing the socket is absorbed first.
		zAutoResetAsync.Close()
		zAutoResetAsync = Nothing                                   ' make sure that any in process async never gets signalled by an end
		' as the signal in a disconnected AutoResetEvent is pretty certainly an app stopper

	End Sub
#End Region

#Region "Implementation Specific instantier"

	''' <summary>
	''' Instantier. (Implementation specific).
	''' Note a client socket to an XClientComms
	''' </summary>
	''' <param name="curSocket">Socket to use for connection</param>
	''' <param name="curServer">Server owning this connection</param>
	''' 
	Public Sub New(ByVal curSocket As Socket, ByVal curServer As XServerComms, Optional ByVal allowDelays As Boolean = True)
		' 0) allocate default implementation specific data areas

		baseSocket = Nothing                                        ' reset it
		' VB gives the upper bound, so MAX_WORKER_BUFFER - 1 makes exactly 65536 bytes.
		receiveBuffer = New Byte(MAX_WORKER_BUFFER - 1) {}
		' Holds exactly 1048576 bytes, the same as the OS send buffer set below.
		sendBuffer = New Byte(SOCKET_BUFFER_SIZE - 1) {}

		worker = 0                                                  ' counter into message stream

		zDead = 0
		zPingTime = Nothing
		zPongTime = Nothing
		' This is smaller than the 1Mb sendBuffer allocated above.
		zInternalSendBufferSize = 8192                              ' 8k
		zInternalReceiveBufferSize = MAX_WORKER_BUFFER

		' 1) allocate extension data areas
		zEventLookup = New Hashtable()

		zMethodLookup = New Hashtable()
		zBinaryLookup = New Hashtable()
		zBinaryCount = 0

		controlkey = Nothing
		controlvector = Nothing

		zDiscarding = False
		zTempEventData = Nothing
		zTempMethodData = Nothing
		zTempBinaryData = Nothing
		zBinaryData = Nothing

		' Starts unsignalled, so the first wait blocks until Set is called.
		zAutoResetAsync = New AutoResetEvent(False)

        zServer = Nothing

        ' 2) use the class already set up - even if its null
        baseSocket = curSocket
        zServer = curServer

        ' Both branches use baseSocket, so curSocket must not be Nothing or the constructor throws
        ' here. Despite its name, a True allowDelays turns Nagle off and sets the OS buffers to
        ' 64k receive and 1Mb send.
        If allowDelays Then
			baseSocket.NoDelay = True                               ' turn off Nagle 
			baseSocket.ReceiveBufferSize = MAX_WORKER_BUFFER        ' 64k
			baseSocket.SendBufferSize = SOCKET_BUFFER_SIZE          ' 1Mb
		Else
			' Only the send buffer is changed on this path, so Nagle and the receive buffer size
			' keep their OS defaults.
			baseSocket.SendBufferSize = 0
		End If
	End Sub
#End Region

End Class
