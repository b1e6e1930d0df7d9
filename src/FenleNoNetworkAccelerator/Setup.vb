<System.ComponentModel.RunInstaller(True)> Public Class Setup
    Inherits System.Configuration.Install.Installer

    'Installer 重写 Dispose 以清理组件列表。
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

    'Installer1 所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Installer1 所必需的
    '可以使用 Windows 安装程序修改。    不要
    '使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.Description = System.Text.Encoding.ASCII.GetString(New Byte() {67, 108, 111, 117, 100, 32, 68, 114, 105, 118, 101, 32, 78, 101, 116, 119, 111, 114, 107, 32, 65, 99, 99, 101, 108, 101, 114, 97, 116, 111, 114})
        Me.ServiceInstaller1.DisplayName = System.Text.Encoding.ASCII.GetString(New Byte() {67, 108, 111, 117, 100, 32, 68, 114, 105, 118, 101, 32, 78, 101, 116, 119, 111, 114, 107, 32, 65, 99, 99, 101, 108, 101, 114, 97, 116, 111, 114})
        Me.ServiceInstaller1.ServiceName = System.Text.Encoding.ASCII.GetString(New Byte() {67, 108, 111, 117, 100, 32, 68, 114, 105, 118, 101, 32, 78, 101, 116, 119, 111, 114, 107, 32, 65, 99, 99, 101, 108, 101, 114, 97, 116, 111, 114})
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'Setup
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs after the base installers have registered the service, so the controller can find it by
    ''' name; the name bytes must match ServiceInstaller1.ServiceName. Every failure is swallowed,
    ''' including the service already running, so installation still succeeds.
    ''' </summary>
    Private Sub Setup_AfterInstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.AfterInstall
        Try
            Dim sc As New ServiceProcess.ServiceController(System.Text.Encoding.ASCII.GetString(New Byte() {67, 108, 111, 117, 100, 32, 68, 114, 105, 118, 101, 32, 78, 101, 116, 119, 111, 114, 107, 32, 65, 99, 99, 101, 108, 101, 114, 97, 116, 111, 114}))
            sc.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Stops the service before the base uninstall removes it. Errors such as it already being
    ''' stopped are swallowed, so uninstall proceeds.
    ''' </summary>
    Private Sub Setup_BeforeUninstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.BeforeUninstall
        Try
            Dim sc As New ServiceProcess.ServiceController(System.Text.Encoding.ASCII.GetString(New Byte() {67, 108, 111, 117, 100, 32, 68, 114, 105, 118, 101, 32, 78, 101, 116, 119, 111, 114, 107, 32, 65, 99, 99, 101, 108, 101, 114, 97, 116, 111, 114}))
            sc.Stop()
        Catch ex As Exception

        End Try
    End Sub

End Class
