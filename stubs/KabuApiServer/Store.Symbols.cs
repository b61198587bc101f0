// Stand-in for the broker's web API: what the server holds in memory, symbols part: the stock master
// (by symbol and exchange) and the index master (by symbol), as the JSON objects it was given.
using System.Collections.Concurrent;
using System.Text.Json.Nodes;

namespace KabuApiServer;

public partial class Store
{
    private readonly ConcurrentDictionary<string, JsonObject> _stockSymbols = new();
    private readonly ConcurrentDictionary<string, JsonObject> _indexSymbols = new();

    /// <summary>A stock master entry: needs "symbol" and "exchange"; any other fields are kept as given.</summary>
    public void AddStockSymbol(JsonObject entry) => _stockSymbols[(string)entry["symbol"] + "@" + (string)entry["exchange"]] = entry;

    /// <summary>An index master entry: needs "symbol".</summary>
    public void AddIndexSymbol(JsonObject entry) => _indexSymbols[(string)entry["symbol"]] = entry;

    public List<JsonObject> StockSymbols() => _stockSymbols.Values.OrderBy(e => (string)e["symbol"]).ToList();

    public List<JsonObject> IndexSymbols() => _indexSymbols.Values.OrderBy(e => (string)e["symbol"]).ToList();
}
