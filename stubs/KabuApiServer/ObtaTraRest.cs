// Stand-in for the broker's web API, the endpoints ObtaTra's ClassKabucomN calls that the other areas
// don't map: odd-lot orders, receipt and delivery of margin positions, the cash balance and chart
// legs, answered from what Store holds (Store.Orders.cs, Store.ObtaTra.cs).
using System.Globalization;
using System.Text.Json.Nodes;
using static KabuApiServer.OrdersRest;

namespace KabuApiServer;

public static class ObtaTraRest
{
    public static void Map(RestServer rest, Store store, StubOptions options)
    {
        store.QuoteAdded += store.KeepPrice;
        rest.Map("POST", "/v1/order/petit", r => QuotesRest.Authorized(r, options) ?? PlacePetit(store, r));
        rest.Map("POST", "/v1/order/receipt", r => QuotesRest.Authorized(r, options) ?? Settle(store, r, true));
        rest.Map("POST", "/v1/order/delivery", r => QuotesRest.Authorized(r, options) ?? Settle(store, r, false));
        rest.Map("GET", "/v1/wallet/cash", r => QuotesRest.Authorized(r, options) ?? RestResponse.Ok(new { stockAccountWallet = store.Cash() }));
        rest.Map("GET", "/v1/chart-leg/{kind}", r => QuotesRest.Authorized(r, options) ?? ChartLeg(store, r));
    }

    /// <summary>An odd-lot order is a stock order at the market.</summary>
    private static RestResponse PlacePetit(Store store, RestRequest r)
    {
        var body = JsonNode.Parse(r.Body).AsObject();
        var order = new StubOrder
        {
            Symbol = Text(body, "symbol"), Exchange = "T", BuySell = (int)Number(body, "buySell"), AccountType = (int)Number(body, "accountType"),
            DeliveryType = (int)Number(body, "deliveryType"), FrontOrderType = 10, Quantity = Number(body, "quantity"), ExpireDate = "",
            Comment = Text(body, "comment"),
        };
        if (store.PlaceOrder(order, out string error) == null) return RestResponse.Error(400, 100001, error);
        return RestResponse.Ok(new { Result = 0, OrderId = order.OrderId });
    }

    private static RestResponse Settle(Store store, RestRequest r, bool receipt)
    {
        var body = JsonNode.Parse(r.Body).AsObject();
        var order = store.Settle(receipt, Text(body, "symbol"), Text(body, "exchange"), Number(body, "quantity"), (int)Number(body, "marginAccountType"), out string error);
        if (order == null) return RestResponse.Error(400, 100001, error);
        return RestResponse.Ok(new { Result = 0, OrderId = order.OrderId });
    }

    /// <summary>ticket=symbol[@exchange]&amp;legType=min1|min5|min10|min15|min30|day|week|month[&amp;from=time][&amp;count=n]: bars of the prices given.</summary>
    private static RestResponse ChartLeg(Store store, RestRequest r)
    {
        string legType = r.Query["legType"] ?? "";
        Func<DateTime, DateTime> start = legType switch
        {
            "min1" or "min5" or "min10" or "min15" or "min30" => t => t.Date.AddMinutes(Math.Floor(t.TimeOfDay.TotalMinutes / int.Parse(legType[3..])) * int.Parse(legType[3..])),
            "day" => t => t.Date,
            "week" => t => t.Date.AddDays(-(((int)t.DayOfWeek + 6) % 7)),
            "month" => t => new DateTime(t.Year, t.Month, 1),
            _ => null,
        };
        if (start == null) return RestResponse.Error(400, 100003, "legTypeが不正です: " + legType);
        DateTime from = DateTime.TryParse(r.Query["from"], CultureInfo.InvariantCulture, DateTimeStyles.None, out var f) ? f : DateTime.MinValue;
        int count = int.Parse(r.Query["count"] ?? "0", CultureInfo.InvariantCulture);
        var legs = store.Prices(r.RouteValues["kind"], (r.Query["ticket"] ?? "").Split('@')[0])
            .GroupBy(p => start(p.Time))
            .Where(g => g.Key >= from)
            .Select(g => new
            {
                time = g.Key.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                open = g.First().Price, high = g.Max(p => p.Price), low = g.Min(p => p.Price), close = g.Last().Price,
            }).ToList();
        return RestResponse.Ok(count > 0 ? legs.TakeLast(count) : legs);
    }
}
