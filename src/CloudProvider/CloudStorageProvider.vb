''' <summary>
''' Base of the storage providers: the log, the settings table, and the calls each provider
''' implements for containers and the objects in them.
''' </summary>
Public MustInherit Class CloudStorageProvider
    Protected _logger As Common.Logger
    Private _settings As Hashtable

    Public Sub New(ByVal logger As Common.Logger, ByVal cloudSettings As Hashtable)
        _logger = logger
        _settings = cloudSettings
    End Sub

    Protected Function GetSetting(ByVal name As String) As String
        Return CStr(_settings(name))
    End Function

    ''' <summary>
    ''' Stores data as the object objName in the container contPath.
    ''' </summary>
    Public Function UploadObject(ByVal contPath As String, ByVal objName As String, ByVal data As Byte()) As Boolean
        Return UploadObjectData(contPath, objName, data)
    End Function

    Protected MustOverride Function GetClient() As Object
    Protected MustOverride Function UploadObjectData(ByVal contPath As String, ByVal objName As String, ByVal data As Byte()) As Boolean
    Public MustOverride Function GetObjectSize(ByVal contPath As String, ByVal objName As String, ByRef size As Long) As Boolean
    Public MustOverride Function DeleteContainer(ByVal contPath As String) As Boolean
    Public MustOverride Function DeleteObject(ByVal contPath As String, ByVal objName As String) As Boolean
    Public MustOverride Function CreateContainer(ByVal contPath As String) As Boolean
    Public MustOverride Function DownloadObject(ByVal contPath As String, ByVal objName As String, ByRef data As Byte(), ByVal silent As Boolean) As Boolean
    Public MustOverride Function ListContainers(ByRef contList As List(Of String)) As Boolean
    Public MustOverride Function ListObjects(ByVal contPath As String, ByRef objList As List(Of String)) As Boolean
End Class
