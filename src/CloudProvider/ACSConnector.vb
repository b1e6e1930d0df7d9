' Routes the provider framework's message-based read, write and delete calls to a cache client
' that the constructor builds from looked-up settings. The three message overloads pass their
' arguments straight to that client and return its Boolean, so they depend on the constructor
' having finished. Every overload taking container and object names, plus the container and
' listing methods, returns False without doing any work. One parameterless check returns True and
' the protected factory returns Nothing.
Imports Common
Imports System.Security.Cryptography
Imports SolutionComms

<Assembly: CloudProviderAssemblyAttribute(Common.____E6E9FA4320E8CC1688901FA1597F356136EF81A772D33DE9667C1E028F62F116.____B86F65AA0D57E6ACF856F0F4015BC82026B696656003749089D5B39DA01B4C92, GetType(CloudProvider.ACSConnector))> 

Partial Public Class ACSConnector
    Inherits ____A819B4DCB00BDE479D56569F32739A2A48085C21C628B2299A3485022F7AF9E5

    Dim userName As String = System.Text.Encoding.ASCII.GetString(New Byte() {})
    Dim password As String = System.Text.Encoding.ASCII.GetString(New Byte() {})
    ''' <summary>
    ''' Set once in the constructor; every message-based operation below goes through this instance.
    ''' </summary>
    Dim cacheClient As ____2CC1814644842B65C3580ED72D51A2A5596A2718BE349AE710C0501147865CA2 = Nothing

    ''' <summary>
    ''' The base constructor runs first with the same providerType and settings, then three values
    ''' are looked up by key names built from ASCII byte arrays.
    ''' </summary>
    Public Sub New(ByVal providerType As ____E6E9FA4320E8CC1688901FA1597F356136EF81A772D33DE9667C1E028F62F116, ByVal settings As Hashtable)
        MyBase.New(providerType, settings)
        ' Each credential lookup has its own Try, so if one throws, that field keeps its initial
        ' value and the other lookup and the client construction still run.
        Try
            userName = ____52D6368AFF08AC04D873CFA8DB2DB1A8C10C1424DC7BD060A1F31FA4FB56CA10(System.Text.Encoding.ASCII.GetString(New Byte() {67, 76, 79, 85, 68, 95, 67, 76, 79, 85, 68, 68, 82, 73, 86, 69, 95, 85, 83, 69, 82, 78, 65, 77, 69}))
        Catch ex As Exception

        End Try
        Try
            password = ____52D6368AFF08AC04D873CFA8DB2DB1A8C10C1424DC7BD060A1F31FA4FB56CA10(System.Text.Encoding.ASCII.GetString(New Byte() {67, 76, 79, 85, 68, 95, 67, 76, 79, 85, 68, 68, 82, 73, 86, 69, 95, 80, 65, 83, 83, 87, 79, 82, 68}))
        Catch ex As Exception

        End Try

        ' The port text goes through Int32.Parse with no Try around it, so a value that is not an
        ' integer makes the constructor throw.
        cacheClient = New ____2CC1814644842B65C3580ED72D51A2A5596A2718BE349AE710C0501147865CA2(providerType, Int32.Parse(____52D6368AFF08AC04D873CFA8DB2DB1A8C10C1424DC7BD060A1F31FA4FB56CA10(System.Text.Encoding.ASCII.GetString(New Byte() {67, 65, 67, 72, 69, 95, 80, 79, 82, 84}))), userName, password)
    End Sub

    ''' <summary>
    ''' The ByRef size is never assigned, so the caller's variable keeps whatever it held before the
    ''' call.
    ''' </summary>
    Public Overrides Function ____644F2A1F366F8628AEB499D5790639A120B776F2B73CB53207F82427C9E0368A(ByVal containerName As String, ByVal objectName As String, ByRef size As Long) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns True on every call, whatever state the connector is in.
    ''' </summary>
    Public Overrides Function ____696B7EE35ADF32E34AE7626597E643E70D4A5747F3F1544FF0C9E00B93A4FA06() As Boolean
        Return True
    End Function

    Public Overrides Function ____E2D0A54968EAD24EFC0DFFA6AC78FC606DCEEC34A0F586177A74A54CC2272CF8(ByVal message As ____C137A7F43E23F7FF6251C85163EAA185911424A2FFB443A3875110987A25389D) As Boolean
        ' Any exception or False result here comes from the cache client, not from this class.
        Return cacheClient.____E2D0A54968EAD24EFC0DFFA6AC78FC606DCEEC34A0F586177A74A54CC2272CF8(message)
    End Function

    Public Overrides Function ____D6EAFE82359100423C93C5CE53C352C1B51CA1E699215FCEC3F5C5DD9BF12D24(ByVal message As ____C137A7F43E23F7FF6251C85163EAA185911424A2FFB443A3875110987A25389D, ByRef data() As Byte, ByVal flag As Boolean) As Boolean
        ' Forwards message, data and flag unchanged and returns the client's result.
        Return cacheClient.____D6EAFE82359100423C93C5CE53C352C1B51CA1E699215FCEC3F5C5DD9BF12D24(message, data, flag)
    End Function

    Public Overrides Function ____865E89DE78D94C747184D6A7E6F5244B453D8062343C07E014AE698CFB0260E8(ByVal message As ____C137A7F43E23F7FF6251C85163EAA185911424A2FFB443A3875110987A25389D, ByVal data() As Byte) As Boolean
        Return cacheClient.____865E89DE78D94C747184D6A7E6F5244B453D8062343C07E014AE698CFB0260E8(message, data)
    End Function

    Public Overrides Function ____E2D0A54968EAD24EFC0DFFA6AC78FC606DCEEC34A0F586177A74A54CC2272CF8(ByVal containerName As String, ByVal objectName As String) As Boolean
        Return False
    End Function

    Public Overrides Function ____D6EAFE82359100423C93C5CE53C352C1B51CA1E699215FCEC3F5C5DD9BF12D24(ByVal containerName As String, ByVal objectName As String, ByRef data() As Byte, ByVal flag As Boolean) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Declared Overloads rather than Overrides, so a call made through a base-class reference does
    ''' not reach this body.
    ''' </summary>
    Public Overloads Function ____865E89DE78D94C747184D6A7E6F5244B453D8062343C07E014AE698CFB0260E8(ByVal containerName As String, ByVal objectName As String, ByVal data() As Byte) As Boolean
        Return False
    End Function

    Public Overrides Function ____11E3358D8F3FA9BE3075CF37A86B8EF1D8AA361B6223F1485E3E06DF8A16446D(ByVal containerName As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing, so a caller of this factory gets no object back.
    ''' </summary>
    Protected Overrides Function ____C31FD0BE9B077CC291C11764DCB27DC1E2A7D7DC40628C3B2A58CFC86A7ECC39() As Object
        Return Nothing
    End Function

    Public Overrides Function ____83CBB824F3DEA06D276A9B57789F896CCBBE17B05FA6B4B5A2AA2BCAA0D55876(ByVal containerName As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The ByRef names list is never assigned, so the caller gets back the same reference it passed
    ''' in.
    ''' </summary>
    Public Overrides Function ____8A1E0E3A35613F0AAF713BF9E0473F9B260B7F44EB32391C2A88AF104F8320A1(ByRef names As System.Collections.Generic.List(Of System.String)) As Boolean
        Return False
    End Function

    Public Overrides Function ____C79558ACDCFA118AE811EA865B6F3C58732EFE021EBA0D124FDA924CB6154ACF(ByVal containerName As String, ByRef names As System.Collections.Generic.List(Of System.String)) As Boolean
        Return False
    End Function
   

    ''' <summary>
    ''' Returns False without using containerName, objectName or data.
    ''' </summary>
    Protected Overrides Function ____01D828C3837F978F31C5CAA3E0130539343A950A095907C41EA5FD762A512FBD(ByVal containerName As String, ByVal objectName As String, ByVal data() As Byte) As Boolean
        Return False
    End Function
End Class
