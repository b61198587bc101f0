using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Xunit;

namespace ObtaTra.Tests
{
    /// <summary>
    /// Starts the broker API stand-in (stubs/KabuApiServer, built beside this project by the solution) on
    /// free loopback ports and points ClassKabucomN at it through its setting KABUCOM_RESTAPI_URL.
    /// </summary>
    public sealed class StandInServer : IDisposable
    {
        public const string Token = "stub-token";
        // ObtaTra sends its built-in key where the caller hands in none (the stock and margin order lists).
        public const string ApiKey = "YOUR_API_KEY";

        private readonly Process m_process;
        private readonly string m_dir = Path.Combine(Path.GetTempPath(), "obtatra-tests-" + Guid.NewGuid().ToString("N"));
        public string BaseUrl { get; }

        public StandInServer()
        {
            // tests/ObtaTra.Tests/bin/<configuration>/net48 (CodeBase: the runner may run a shadow copy)
            string bin = Path.GetDirectoryName(new Uri(typeof(StandInServer).Assembly.CodeBase).LocalPath);
            string configuration = Path.GetFileName(Path.GetDirectoryName(bin));
            string root = Path.GetFullPath(Path.Combine(bin, "..", "..", "..", "..", ".."));
            string server = Path.Combine(root, "stubs", "KabuApiServer", "bin", configuration, "net10.0", "KabuApiServer.dll");
            Directory.CreateDirectory(m_dir);
            int port = FreePort();
            var start = new ProcessStartInfo("dotnet", "\"" + server + "\" --rest-port " + port + " --grpc-port " + FreePort()
                + " --token " + Token + " --api-key " + ApiKey
                + " --cert \"" + Path.Combine(m_dir, "stub.crt.pem") + "\" --key \"" + Path.Combine(m_dir, "stub.key.pem") + "\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                WorkingDirectory = m_dir,
            };
            m_process = Process.Start(start);
            string line = m_process.StandardOutput.ReadLine();   // "KabuApiServer: REST http://127.0.0.1:port ..." once it listens
            Assert.True(line != null && line.StartsWith("KabuApiServer: REST"), "the stand-in server did not start: " + line);
            BaseUrl = "http://127.0.0.1:" + port + "/";
            Environment.SetEnvironmentVariable("KABUCOM_RESTAPI_URL", BaseUrl + "v1/");
        }

        /// <summary>Hands the server a quote, as its feed endpoint takes them.</summary>
        public void Quote(string symbolType, string symbol, string exchange, double price)
        {
            using (var web = new WebClient())
            {
                web.Encoding = Encoding.UTF8;
                web.UploadString(BaseUrl + "stub/quotes", "[{\"SymbolType\":\"" + symbolType + "\",\"Symbol\":\"" + symbol + "\",\"Exchange\":\"" + exchange
                    + "\",\"Element\":\"Price\",\"Value\":\"" + price.ToString(System.Globalization.CultureInfo.InvariantCulture) + "\"}]");
            }
        }

        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public void Dispose()
        {
            try { m_process.Kill(); } catch (InvalidOperationException) { }
            m_process.WaitForExit(5000);
            try { Directory.Delete(m_dir, true); } catch (IOException) { }
        }
    }

    [CollectionDefinition("stand-in server")]
    public class StandInServerCollection : ICollectionFixture<StandInServer> { }
}
