Imports System.ServiceProcess
Imports System.Text
Imports SolutionCommon
Imports Common

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Uses the same name bytes as ServiceName, so log output is keyed to the service name.
    ''' </summary>
    Private _Logger As New Logger(Encoding.ASCII.GetString(New Byte() {67, 108, 111, 117, 100, 32, 68, 114, 105, 118, 101, 32, 78, 101, 116, 119, 111, 114, 107, 32, 65, 99, 99, 101, 108, 101, 114, 97, 116, 111, 114}))
    Private _SubScriptFactory As SubScriptFactory

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    'Service 重写 Dispose 以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()

        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Blocks until the service stops. This process hosts only this one service.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    ' Windows 服务设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 服务设计器所必需的
    '可以使用 Windows 服务设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service1
        '
        Me.AutoLog = False
        Me.ServiceName = Encoding.ASCII.GetString(New Byte() {67, 108, 111, 117, 100, 32, 68, 114, 105, 118, 101, 32, 78, 101, 116, 119, 111, 114, 107, 32, 65, 99, 99, 101, 108, 101, 114, 97, 116, 111, 114})

    End Sub

    ''' <summary>
    ''' Two log lines bracket the factory creation. If only the first one appears, the factory
    ''' constructor threw and the service failed to start.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        _Logger.WriteLine(Encoding.ASCII.GetString(New Byte() {86, 101, 114, 115, 105, 111, 110, 32}) & Utility.GetVersion() & Encoding.ASCII.GetString(New Byte() {32, 83, 116, 97, 114, 116, 105, 110, 103, 46, 46, 46}))

        _SubScriptFactory = New SubScriptFactory(_Logger, Encoding.ASCII.GetString(New Byte() {67, 108, 111, 117, 100, 32, 68, 114, 105, 118, 101, 32, 78, 101, 116, 119, 111, 114, 107, 32, 65, 99, 99, 101, 108, 101, 114, 97, 116, 111, 114}), False)

        _Logger.WriteLine(Encoding.ASCII.GetString(New Byte() {86, 101, 114, 115, 105, 111, 110, 32}) & Utility.GetVersion() & Encoding.ASCII.GetString(New Byte() {32, 83, 116, 97, 114, 116, 101, 100, 46}))
    End Sub

    Protected Overrides Sub OnStop()
        _Logger.WriteLine(Encoding.ASCII.GetString(New Byte() {86, 101, 114, 115, 105, 111, 110, 32}) & Utility.GetVersion() & Encoding.ASCII.GetString(New Byte() {32, 83, 116, 111, 112, 112, 105, 110, 103, 46, 46, 46}))

        ' Relies on OnStart having assigned the factory. It stays Nothing until OnStart has run.
        _SubScriptFactory.ServiceFinalize()

        ' Written only after finalization returns, so a missing final line means ServiceFinalize
        ' threw.
        _Logger.WriteLine(Encoding.ASCII.GetString(New Byte() {86, 101, 114, 115, 105, 111, 110, 32}) & Utility.GetVersion() & Encoding.ASCII.GetString(New Byte() {32, 83, 116, 111, 112, 112, 101, 100, 46}))

    End Sub

End Class
