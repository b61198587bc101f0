// Stand-in for the broker's web API, symbols area (REST): the stock and index master, the symbol
// lookup by keyword, and the stand-in's own feed endpoints that hand the server master entries.
using System.Text.Json.Nodes;

namespace KabuApiServer;

public static class SymbolRest
{
    public static void Map(RestServer rest, Store store, StubOptions options)
    {
        rest.Map("GET", "/v1/symbol/stock", r => QuotesRest.Authorized(r, options) ?? Json(Select(store.StockSymbols(), r.Query["symbol"])));
        rest.Map("GET", "/v1/symbol/index", r => QuotesRest.Authorized(r, options) ?? Json(Select(store.IndexSymbols(), r.Query["symbol"])));
        rest.Map("GET", "/v1/lookup-symbol/stock", r => QuotesRest.Authorized(r, options) ?? Lookup(store, r.Query["keyword"] ?? ""));
        rest.Map("POST", "/stub/symbols/stock", r => { foreach (var e in JsonNode.Parse(r.Body).AsArray()) store.AddStockSymbol(e.AsObject().DeepClone().AsObject()); return RestResponse.Ok(new { Result = 0 }); });
        rest.Map("POST", "/stub/symbols/index", r => { foreach (var e in JsonNode.Parse(r.Body).AsArray()) store.AddIndexSymbol(e.AsObject().DeepClone().AsObject()); return RestResponse.Ok(new { Result = 0 }); });
    }

    private static RestResponse Json(IEnumerable<JsonObject> entries) => new(200, new JsonArray(entries.Select(e => e.DeepClone()).ToArray()).ToJsonString());

    /// <summary>All entries, or those of one symbol ("7203", or "7203@T" for one exchange).</summary>
    private static IEnumerable<JsonObject> Select(List<JsonObject> entries, string symbol)
    {
        if (string.IsNullOrEmpty(symbol)) return entries;
        var parts = symbol.Split('@');
        return entries.Where(e => (string)e["symbol"] == parts[0] && (parts.Length == 1 || (string)e["exchange"] == parts[1]));
    }

    /// <summary>Stocks whose code or name holds the keyword: symbol, exchange and name of each.</summary>
    private static RestResponse Lookup(Store store, string keyword)
    {
        if (keyword == "") return RestResponse.Error(400, 4002001, "keyword が空です");
        return RestResponse.Ok(store.StockSymbols()
            .Where(e => ((string)e["symbol"]).Contains(keyword) || ((string)e["symbolName"] ?? "").Contains(keyword, StringComparison.OrdinalIgnoreCase))
            .Select(e => new { symbol = (string)e["symbol"], exchange = (string)e["exchange"], symbolName = (string)e["symbolName"] }));
    }
}
