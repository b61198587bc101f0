// Stand-in for the broker's web API, orders area (REST): cash and margin orders, cancels, and the
// order, execution and position lists, answered from what Store holds (see Store.Orders.cs).
using System.Globalization;
using System.Text.Json.Nodes;

namespace KabuApiServer;

public static class OrdersRest
{
    public static void Map(RestServer rest, Store store, StubOptions options)
    {
        rest.Map("POST", "/v1/order/stock", r => QuotesRest.Authorized(r, options) ?? Place(store, r, false));
        rest.Map("POST", "/v1/order/margin", r => QuotesRest.Authorized(r, options) ?? Place(store, r, true));
        rest.Map("POST", "/v1/order/future", r => QuotesRest.Authorized(r, options) ?? Place(store, r, true, true));
        rest.Map("POST", "/v1/cancel-order/{kind}", r => QuotesRest.Authorized(r, options) ?? Cancel(store, r));
        rest.Map("GET", "/v1/order-list/{kind}", r => QuotesRest.Authorized(r, options) ?? RestResponse.Ok(OrderList(store, r)));
        rest.Map("GET", "/v1/execution-list/{kind}", r => QuotesRest.Authorized(r, options) ?? RestResponse.Ok(ExecutionList(store, r)));
        rest.Map("GET", "/v1/position-list/{kind}", r => QuotesRest.Authorized(r, options) ?? RestResponse.Ok(PositionList(store, r)));
    }

    internal static string Text(JsonObject body, string key) => body[key]?.ToString() ?? "";

    internal static double Number(JsonObject body, string key)
        => double.TryParse(Text(body, key), NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : 0;

    private static RestResponse Place(Store store, RestRequest r, bool margin, bool future = false)
    {
        var body = JsonNode.Parse(r.Body).AsObject();
        var order = new StubOrder
        {
            Margin = margin, Future = future, Symbol = Text(body, "symbol"), Exchange = Text(body, "exchange"),
            BuySell = (int)Number(body, "buySell"), AccountType = (int)Number(body, "accountType"),
            DeliveryType = (int)Number(body, "deliveryType"), TradeType = margin ? (int)Number(body, "tradeType") : 0,
            MarginTradeType = (int)Number(body, "marginTradeType"), FrontOrderType = (int)Number(body, "frontOrderType"),
            Price = Number(body, "price"), Quantity = Number(body, "quantity"), ExpireDate = Text(body, "expireDate"),
            Comment = Text(body, "comment"),
        };
        foreach (var c in body["closePositions"]?.AsArray() ?? [])
            order.ClosePositions.Add((Text(c.AsObject(), "positionID"), Number(c.AsObject(), "quantity")));
        if (store.PlaceOrder(order, out string error) == null) return RestResponse.Error(400, 100001, error);
        return RestResponse.Ok(new { Result = 0, OrderId = order.OrderId });
    }

    private static RestResponse Cancel(Store store, RestRequest r)
    {
        string orderId = Text(JsonNode.Parse(r.Body).AsObject(), "orderId");
        if (!store.CancelOrder(orderId, r.RouteValues["kind"].ToLowerInvariant(), out string error)) return RestResponse.Error(400, 100002, error);
        return RestResponse.Ok(new { Result = 0, OrderId = orderId });
    }

    private static string Stamp(DateTime t) => t.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture);

    private static string Day(DateTime t) => t.ToString("yyyyMMdd", CultureInfo.InvariantCulture);

    /// <summary>Orders of the kind (stock, margin or future) taken between systemDayFrom and systemDayTo (yyyyMMdd, either may be left out).</summary>
    private static List<StubOrder> Orders(Store store, RestRequest r)
    {
        string kind = r.RouteValues["kind"].ToLowerInvariant();
        string from = r.Query["systemDayFrom"] ?? "0", to = r.Query["systemDayTo"] ?? "99999999";
        return store.Orders(kind)
            .Where(o => string.CompareOrdinal(Day(o.RecvTime), from) >= 0 && string.CompareOrdinal(Day(o.RecvTime), to) <= 0).ToList();
    }

    private static List<Dictionary<string, object>> OrderList(Store store, RestRequest r)
        => Orders(store, r).Select(o =>
        {
            var e = new Dictionary<string, object>
            {
                ["orderID"] = o.OrderId, ["branch"] = "", ["account"] = "", ["orderState"] = o.State, ["frontOrderState"] = o.FrontState,
                ["orderCondition"] = "", ["recvDateTime"] = Stamp(o.RecvTime), ["symbol"] = o.Symbol, ["exchange"] = o.Exchange,
                ["frontOrderType"] = o.FrontOrderType, ["price"] = o.Price, ["recvQuantity"] = o.Quantity, ["orderQuantity"] = o.Quantity,
                ["cumQuantity"] = o.CumQuantity, ["cancelQuantity"] = o.CancelQuantity,
                ["leavesQuantity"] = o.Quantity - o.CumQuantity - o.CancelQuantity, ["buySell"] = o.BuySell, ["accountType"] = o.AccountType,
                ["deliveryType"] = o.DeliveryType, ["expireDate"] = o.ExpireDate, ["comment"] = o.Comment,
                ["tradeDetails"] = o.Details.Select(d => new
                {
                    seqNum = d.SeqNum, detailID = d.DetailId, recType = d.RecType, exchange = o.Exchange, tradeDetailState = 3,
                    transactTime = Stamp(d.Time), rejReason = 0, ordType = 1, price = d.Price, quantity = d.Quantity,
                    executionID = d.ExecutionId, tradeDateTime = d.RecType == 8 ? Stamp(d.Time) : "", settleDate = "",
                    commission = 0.0, commissionTax = 0.0,
                }).ToList(),
            };
            e[o.Margin ? "triggerInfo" : "triggerInfos"] = new List<object>();
            if (o.Margin) { e["tradeType"] = o.TradeType; e["marginTradeType"] = o.MarginTradeType; }
            return e;
        }).ToList();

    private static List<object> ExecutionList(Store store, RestRequest r)
        => Orders(store, r).SelectMany(o => o.Details.Where(d => d.RecType == 8).Select(d => (object)new
        {
            executionID = d.ExecutionId, orderID = o.OrderId, account = "", accountType = o.AccountType, symbol = o.Symbol,
            exchange = o.Exchange, tradeDate = Day(d.Time), settleDate = "", price = d.Price, quantity = d.Quantity,
            buySell = o.BuySell, tradeType = o.TradeType, marginTradeType = o.MarginTradeType,
            transactTime = long.Parse(Stamp(d.Time), CultureInfo.InvariantCulture), comment = o.Comment,
            commission = 0.0, commissionTax = 0.0,
        })).ToList();

    private static List<object> PositionList(Store store, RestRequest r)
    {
        string kind = r.RouteValues["kind"].ToLowerInvariant();
        string symbol = r.Query["symbol"] ?? "";
        int accountType = int.Parse(r.Query["accountType"] ?? "0", CultureInfo.InvariantCulture);
        return store.Positions(kind)
            .Where(p => (symbol == "" || p.Symbol == symbol) && (accountType == 0 || p.AccountType == accountType))
            .Select(p => (object)new
            {
                executionID = p.ExecutionId, orderID = p.OrderId, accountType = p.AccountType, symbol = p.Symbol, exchange = p.Exchange,
                executionDate = int.Parse(Day(p.ExecutionTime), CultureInfo.InvariantCulture), buySell = p.BuySell,
                marginTradeType = p.MarginTradeType, price = p.Price, leavesQuantity = p.LeavesQuantity, holdQuantity = p.HoldQuantity,
            }).ToList();
    }
}
