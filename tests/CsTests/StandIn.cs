/*
 * Runs the service dll under dotnet as a child process on two ports chosen at runtime, waits until
 * both ports accept TCP connections, and kills the process on Dispose. As an xUnit collection
 * fixture, one instance serves every test class in that collection, so they all share its ports,
 * proxy and credentials.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using GartaZo;
using Xunit;

/// <summary>
/// Starts the stand-in service from stubs/ on free loopback ports for the GartaZo tests, and stops
/// it after them. The SDK reaches it through the WebProxy handed to Session.
/// </summary>
public sealed class StandIn : IDisposable
{
    public const string AppKey = "test-key", AppName = "testapp", UserName = "owner", Password = "pa55word";
    /// <summary>
    /// FreePort binds port 0 to get each number, then releases it before the service binds it.
    /// </summary>
    public readonly int Port = FreePort(), UploadPort = FreePort();
    public readonly WebProxy Proxy;
    readonly Process process;

    public StandIn()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!Directory.GetFiles(root, "*.sln").Any()) root = Path.GetDirectoryName(root.TrimEnd('/'));
        string service = Directory.GetFiles(Path.Combine(root, "stubs", "GartaZoService", "bin"), "GartaZoService.dll", SearchOption.AllDirectories).First();
        process = Process.Start(new ProcessStartInfo("dotnet", string.Format(
            "\"{0}\" --Port={1} --UploadPort={2} --AppKey={3} --AppName={4} --UserName={5} --Password={6}",
            service, Port, UploadPort, AppKey, AppName, UserName, Password)) { UseShellExecute = false });
        // Polls every 100 ms and gives up after 300 tries, about 30 seconds.
        for (int i = 0; !Listening(); i++)
        {
            if (i == 300) throw new TimeoutException("The stand-in service did not start.");
            Thread.Sleep(100);
        }
        Proxy = new WebProxy("http://127.0.0.1:" + Port);
        // The upload node's certificate is self-signed: trusted here by the tests' own call.
        ServicePointManager.ServerCertificateValidationCallback = (sender, certificate, chain, errors) => true;
    }

    public Session Login()
    {
        return new Session(AppKey, UserName, Password, AppName, Proxy);
    }

    public void ExpireSessions()
    {
        // With Proxy set to null, the request goes directly to the service's control endpoint on
        // Port.
        using (var client = new WebClient { Proxy = null })
        {
            client.UploadString("http://127.0.0.1:" + Port + "/stub/ExpireSessions", "");
        }
    }

    public void Dispose()
    {
        process.Kill();
        process.WaitForExit();
    }

    bool Listening()
    {
        try
        {
            // Both ports must accept a connection; if either refuses, SocketException is thrown
            // and the service counts as not yet listening.
            using (new TcpClient("127.0.0.1", Port)) using (new TcpClient("127.0.0.1", UploadPort)) return true;
        }
        catch (SocketException)
        {
            return false;
        }
    }

    public static int FreePort()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }
}

[CollectionDefinition("StandIn")]
public class StandInCollection : ICollectionFixture<StandIn>
{
}
