Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' The service run as a user runs it: under mono-service from the build output, and installed
''' with Mono's installutil. Its log is found by the service's own name.
''' </summary>
Public Class ServiceTests
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly ServiceName As String = New FenleNoNetworkAccelerator.Service1().ServiceName
    Private Const Exe As String = "FenleNoNetworkAccelerator.exe"

    Private Shared Function LogLines() As String()
        Return LogText(ServiceName).Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Function Run(ByVal command As String, ByVal arguments As String, ByRef output As String) As Integer
        Dim info As New ProcessStartInfo(command, arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using process = Diagnostics.Process.Start(info)
            output = process.StandardOutput.ReadToEnd
            process.WaitForExit()
            Return process.ExitCode
        End Using
    End Function

    ''' <summary>Starts the service and waits for its two start lines; returns its process id.</summary>
    Private Shared Function StartService() As Integer
        For Each file In Directory.GetFiles(Folder, ServiceName & ".*")
            IO.File.Delete(file)
        Next
        Dim lockFile = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))
        Assert.Equal(0, Run("mono-service", "-l:" & lockFile & " -d:" & Folder & " " & Exe, Nothing))
        Assert.True(SpinWait.SpinUntil(Function() LogLines.Length = 2, 20000))
        Return CInt(IO.File.ReadAllText(lockFile).Trim)
    End Function

    ''' <summary>
    ''' Whether the process catches SIGTERM (bit 15 of SigCgt): mono-service installs its handler just
    ''' after the service has started, and a signal sent before that ends it without OnStop.
    ''' </summary>
    Private Shared Function CatchesTerm(ByVal processId As Integer) As Boolean
        Dim mask = IO.File.ReadAllLines("/proc/" & processId & "/status").First(Function(line) line.StartsWith("SigCgt:")).Substring(7).Trim
        Return (Convert.ToUInt64(mask, 16) And &H4000UL) <> 0
    End Function

    ''' <summary>Stops the service with SIGTERM, as mono-service's docs say.</summary>
    Private Shared Sub StopService(ByVal processId As Integer)
        Assert.True(SpinWait.SpinUntil(Function() CatchesTerm(processId), 20000))
        Run("kill", "-TERM " & processId, Nothing)
        Assert.True(SpinWait.SpinUntil(Function() Not Directory.Exists("/proc/" & processId), 20000))
    End Sub

    <Fact>
    Public Sub StartUnderMonoService()
        Dim processId = StartService()
        Try
            Assert.All(LogLines, Sub(line) Assert.Contains(" " & Common.Utility.GetVersion & " ", line))
        Finally
            StopService(processId)
        End Try
    End Sub

    <Fact>
    Public Sub StopThroughMonoService()
        StopService(StartService())
        Dim lines = LogLines()
        Assert.Equal(4, lines.Length)
        Assert.All(lines, Sub(line) Assert.Contains(" " & Common.Utility.GetVersion & " ", line))
    End Sub

    <Fact>
    Public Sub InstallAndUninstallWithInstallUtil()
        Dim output As String = Nothing
        Assert.Equal(0, Run("mono", "/usr/lib/mono/4.5/installutil.exe " & Exe, output))
        Assert.Contains("OnAfterInstall", output)
        Assert.Equal(0, Run("mono", "/usr/lib/mono/4.5/installutil.exe /u " & Exe, output))
        Assert.Contains("OnBeforeUninstall", output)
    End Sub
End Class
