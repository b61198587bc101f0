// Stand-in for the broker's web API (REST on HttpListener, gRPC push over TLS): starts StubServer
// on loopback with the settings of the command line and runs until Ctrl+C.
namespace KabuApiServer;

public static class Program
{
    public static int Main(string[] args)
    {
        var options = StubOptions.Parse(args);
        using var server = new StubServer(options);
        server.Start();
        Console.WriteLine($"KabuApiServer: REST {server.RestBaseUrl}  gRPC 127.0.0.1:{options.GrpcPort}  cert {options.CertPath}");
        var stop = new ManualResetEventSlim();
        Console.CancelKeyPress += (_, e) => { e.Cancel = true; stop.Set(); };
        AppDomain.CurrentDomain.ProcessExit += (_, _) => stop.Set();
        stop.Wait();
        return 0;
    }
}
