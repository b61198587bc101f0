using System.Text.Json;
using KabucomApi;
using Quanolor.ApiNext.Dist.GRPCProto;

namespace kabucomRecv;

/// <summary>
/// The receiver's start. Settings come from the command line as "--name value" pairs:
///   --host, --port, --cert     the quote service and the PEM certificate its TLS is checked against
///   --db                       SQLite file of the MarketData table (default MarketData.db)
///   --token, --api-key         access token and API key (quote stream and REST)
///   --rest-url                 base URL of the REST API (default: the broker's)
///   --stocks                   stock tickers, e.g. 7203,6758 or 7203@T_Price (also what the lock file must hold)
///   --futures                  JSON file of the future symbols (FutureSymbol records) to stream
///   --indexes                  index symbols, e.g. 101,151
///   --locks                    folder of the clients' lock files
/// </summary>
public static class Program
{
    public static int Main(string[] args)
    {
        var o = new Dictionary<string, string>();
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            o[args[i].TrimStart('-')] = args[i + 1];
        }
        string Get(string name, string fallback = "") => o.TryGetValue(name, out var v) ? v : fallback;

        string host = Get("host");
        int port = int.Parse(Get("port", "0"));
        string cert = Get("cert");
        string db = Get("db", "MarketData.db");
        string token = Get("token");
        string apiKey = Get("api-key");
        string stocks = Get("stocks");
        if (o.TryGetValue("rest-url", out var restUrl))
        {
            KabucomRestApi.BaseUrl = restUrl;
        }
        Globals._locksDirectoryPath = Get("locks", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "renvarix", "locks"));
        Globals._recvTickers = stocks;

        // The future symbols give the security type of each future (without it every future is
        // dropped) and are the tickers of the future stream.
        List<FutureSymbol> futures = Get("futures") == ""
            ? []
            : JsonSerializer.Deserialize<List<FutureSymbol>>(File.ReadAllText(Get("futures"))) ?? [];
        string[] indexes = Get("indexes").Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);

        List<MarketPriceStreamClient> clients = [];
        var monitor = new ClientMonitor(() =>
        {
            foreach (var client in clients)
            {
                client.StopStreamingAsync().Wait(TimeSpan.FromSeconds(5));
            }
        });

        MarketPriceStreamClient.GlobalErrorOccurred += (_, message) => MarketPriceStreamClient.is_restart = true;
        while (true)
        {
            MarketPriceStreamClient.init(token, apiKey);
            MarketPriceStreamClient.InitializeFutureSymbols(futures);
            clients.Clear();

            if (stocks != "")
            {
                var stockClient = new MarketPriceStreamClient(host, port, cert, db, ElementSymbolTypeEnum.Stock);
                stockClient.OnPriceReceived += (_, _) => ClientMonitor.NotifyPriceReceived();
                clients.Add(stockClient);
                stockClient.StartStreamingAsync(token, stocks, ExchangeEnum.Tosho);
                stockClient.QueueInitialRestUpdate(stocks);
            }
            if (futures.Count > 0)
            {
                var futureClient = new MarketPriceStreamClient(host, port, cert, db, ElementSymbolTypeEnum.Future);
                futureClient.OnPriceReceived += (_, _) => ClientMonitor.NotifyFuturesReceived();
                clients.Add(futureClient);
                futureClient.StartStreamingWithSymbols(token, futures.Select(f => (f.Symbol, ExchangeEnum.FutureOsaka, new List<ElementIdEnum>())));
            }
            if (indexes.Length > 0)
            {
                var indexClient = new MarketPriceStreamClient(host, port, cert, db, ElementSymbolTypeEnum.Index);
                clients.Add(indexClient);
                indexClient.StartStreamingWithSymbols(token, indexes.Select(s => (s, ExchangeEnum.IndexOsaka, new List<ElementIdEnum>())));
            }

            // A disconnect, a stream error or a global error asks for a restart: the streams are
            // stopped and opened again.
            while (!MarketPriceStreamClient.is_restart)
            {
                Thread.Sleep(1000);
            }
            Logger.Info("再接続します");
            foreach (var client in clients)
            {
                client.StopStreamingAsync().Wait(TimeSpan.FromSeconds(30));
            }
            Thread.Sleep(5000);
        }
    }
}
