using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using kabucomRTD;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json.Linq;
using Xunit;

namespace kabucomRTD.Tests
{
    /// <summary>
    /// Starts stubs/KabuApiServer on free loopback ports, points 004's settings at it, gives it a
    /// stock and an index master, and signs in (a refresh token the stand-in hands out, exchanged
    /// through ACGAccessToken.Refresh, which keeps the tokens in the registry).
    /// </summary>
    public class StandIn : IDisposable
    {
        private readonly Process process;
        private readonly HttpClient http = new HttpClient();
        public string RestUrl { get; }

        public StandIn()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            // The folder above BaseDirectory is the build configuration, e.g. bin/Debug/net48
            // gives "Debug", so the server build of the same configuration is started.
            string config = new DirectoryInfo(dir).Parent.Name;
            string root = dir;
            while (!File.Exists(Path.Combine(root, "TradingTools.slnx")))
            {
                // TrimEnd matters for a path ending in a separator: GetDirectoryName("/a/b/") is
                // "/a/b", so without it the first step would not move up.
                root = Path.GetDirectoryName(root.TrimEnd('/'));
            }
            // A fresh folder per instance is the server's working directory and holds the
            // certificate and key it makes when they are missing.
            string work = Path.Combine(Path.GetTempPath(), "kabucomRTD.Tests." + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(work);
            // Binding port 0 lets the system pick an unused port; the listener stops so the server
            // can bind it.
            int restPort = FreePort(), grpcPort = FreePort();
            string dll = Path.Combine(root, "stubs", "KabuApiServer", "bin", config, "net10.0", "KabuApiServer.dll");
            // --heartbeat 1 sets one second instead of the default five; with no --token the
            // server keeps its default token.
            process = Process.Start(new ProcessStartInfo("dotnet",
                $"\"{dll}\" --rest-port {restPort} --grpc-port {grpcPort} --api-key YOUR_API_KEY --heartbeat 1 --cert {work}/cert.pem --key {work}/key.pem")
            { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = work });
            // Reading one line of output waits for the server to write something before the posts
            // below are sent.
            process.StandardOutput.ReadLine();

            RestUrl = $"http://127.0.0.1:{restPort}";
            Environment.SetEnvironmentVariable("KABUCOM_RESTAPI_URL", RestUrl + "/v1/");
            Environment.SetEnvironmentVariable("KABUCOM_AUTH_URL", RestUrl);
            Environment.SetEnvironmentVariable("KABUCOM_PUSH_HOST", "127.0.0.1");
            Environment.SetEnvironmentVariable("KABUCOM_PUSHORDER_HOST", "127.0.0.1");
            Environment.SetEnvironmentVariable("KABUCOM_PUSH_PORT", grpcPort.ToString());
            // The client is pointed at the self-signed certificate the server writes into the work
            // folder.
            Environment.SetEnvironmentVariable("KABUCOM_CACERT", Path.Combine(work, "cert.pem"));

            Post("/stub/symbols/stock", "[{\"symbol\":\"7203\",\"exchange\":\"T\",\"symbolName\":\"トヨタ自動車\",\"primaryExchange\":\"T\",\"tradeUnit\":100,\"limitUp\":3500,\"limitDown\":2500},"
                + "{\"symbol\":\"9984\",\"exchange\":\"M\",\"symbolName\":\"ソフトバンクグループ\",\"primaryExchange\":\"M\",\"tradeUnit\":100}]");
            Post("/stub/symbols/index", "[{\"symbol\":\"101\",\"symbolName\":\"日経平均\"}]");
            // With this price held, a market order for 7203 on T executes at once at 3000, as does
            // a limit buy at 3000 or more.
            Quote("Stock", "7203", "T", "Price", "3000");
            SignIn();
        }

        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public string Post(string path, string json)
        {
            // Blocks on .Result and returns the body whatever the status code.
            var response = http.PostAsync(RestUrl + path, new StringContent(json, Encoding.UTF8, "application/json")).Result;
            return response.Content.ReadAsStringAsync().Result;
        }

        /// <summary>Hands the stand-in one quote value.</summary>
        public void Quote(string symbolType, string symbol, string exchange, string element, string value)
        {
            Post("/stub/quotes", new JArray(new JObject { ["symbolType"] = symbolType, ["symbol"] = symbol, ["exchange"] = exchange, ["element"] = element, ["value"] = value }).ToString());
        }

        /// <summary>Stores a fresh ACG token pair, as a finished sign-in would.</summary>
        public void SignIn()
        {
            string refresh = (string)JObject.Parse(Post("/stub/refresh-token", "{}"))["refresh_token"];
            // An empty string from Refresh counts as a failed sign-in.
            Assert.NotEqual("", ACGAccessToken.Refresh(refresh));
        }

        public void Dispose()
        {
            process.Kill();
            process.WaitForExit();
        }
    }

    [CollectionDefinition("stand-in")]
    public class StandInCollection : ICollectionFixture<StandIn>
    {
    }

    /// <summary>Excel's side of one RTD session: the callback it hands ServerStart, and its calls.</summary>
    public class Excel : IRTDUpdateEvent, IDisposable
    {
        public kabucomRTDServer Server { get; } = new kabucomRTDServer();
        public int Notified;
        /// <summary>
        /// Several UpdateNotify calls between waits leave one signal, so WaitFor reads every
        /// topic's values on each pass.
        /// </summary>
        private readonly AutoResetEvent notify = new AutoResetEvent(false);
        private int nextTopic;

        public Excel()
        {
            // ServerStart must return 1 for the session to count as started.
            Assert.Equal(1, Server.ServerStart(this));
        }

        public void UpdateNotify()
        {
            Interlocked.Increment(ref Notified);
            notify.Set();
        }

        /// <summary>ConnectData for a new topic id; returns the id and the first value.</summary>
        public (int Topic, object Value) Connect(params string[] strings)
        {
            // Topic ids start at 0 and rise by one per Connect on this instance.
            int topic = nextTopic++;
            Array array = strings;
            bool newValues = false;
            object value = Server.ConnectData(topic, ref array, ref newValues);
            return (topic, value);
        }

        /// <summary>
        /// Waits for UpdateNotify and pulls the values until the topic has one the test accepts;
        /// feed, when given, runs before each wait (a stream may not be subscribed yet).
        /// </summary>
        public object WaitFor(int topic, Func<object, bool> accept, Action feed = null, int seconds = 15)
        {
            DateTime end = DateTime.Now.AddSeconds(seconds);
            object last = null;
            while (DateTime.Now < end)
            {
                feed?.Invoke();
                // The 500 ms cap makes RefreshData run about twice a second even with no notify.
                notify.WaitOne(TimeSpan.FromMilliseconds(500));
                int count = 0;
                Array values = Server.RefreshData(ref count);
                // Row 0 of the array holds topic ids and row 1 their values, one column per
                // changed topic.
                Assert.Equal(2, values.Rank);
                Assert.Equal(count, values.GetLength(1));
                for (int i = 0; i < count; i++)
                {
                    if ((int)values.GetValue(0, i) == topic)
                    {
                        last = values.GetValue(1, i);
                        if (accept(last))
                        {
                            return last;
                        }
                    }
                }
            }
            // On timeout the last value seen for the topic is returned, or null if none came.
            return last;
        }

        public void Dispose()
        {
            Server.ServerTerminate();
        }
    }
}
