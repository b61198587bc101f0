// Stand-in for the broker's web API, quotes area (REST): business days, the last quotes of stocks,
// and the stand-in's own feed endpoint that hands the server new quotes.
using System.Globalization;

namespace KabuApiServer;

public static class QuotesRest
{
    public static void Map(RestServer rest, Store store, StubOptions options)
    {
        rest.Map("GET", "/v1/date/businessday", r => Authorized(r, options) ?? BusinessDays(r, store));
        rest.Map("GET", "/v1/quotes/stock", r => Authorized(r, options) ?? StockQuotes(r, store));
        rest.Map("POST", "/stub/quotes", r => { foreach (var q in r.BodyAs<List<Quote>>()) store.AddQuote(q); return RestResponse.Ok(new { Result = 0 }); });
    }

    /// <summary>Null when the request carries "Authorization: Bearer token" and "x-api-key"; else the 401 answer.</summary>
    internal static RestResponse Authorized(RestRequest r, StubOptions options)
    {
        if (r.Headers["Authorization"] != $"Bearer {options.Token}")
            return RestResponse.Error(401, 4001009, "トークンが無効です");
        if (r.Headers["x-api-key"] != options.ApiKey)
            return RestResponse.Error(401, 4001013, "APIキーが無効です");
        return null;
    }

    /// <summary>
    /// The business days tminus to tplus, t counting business days: 0 is today (or the next business
    /// day when today is none), -1 the business day before it, 1 the one after.
    /// </summary>
    private static RestResponse BusinessDays(RestRequest r, Store store)
    {
        int tminus = int.Parse(r.Query["tminus"] ?? "0", CultureInfo.InvariantCulture);
        int tplus = int.Parse(r.Query["tplus"] ?? "0", CultureInfo.InvariantCulture);
        var day0 = DateTime.Now.Date;
        while (!store.IsBusinessDay(day0)) day0 = day0.AddDays(1);
        var days = new List<object>();
        var day = day0;
        for (int t = 0; t >= tminus; t--, day = day.AddDays(-1))
        {
            while (!store.IsBusinessDay(day)) day = day.AddDays(-1);
            days.Insert(0, new { t, day = day.ToString("yyyyMMdd", CultureInfo.InvariantCulture) });
        }
        day = day0;
        for (int t = 1; t <= tplus; t++)
        {
            do day = day.AddDays(1); while (!store.IsBusinessDay(day));
            days.Add(new { t, day = day.ToString("yyyyMMdd", CultureInfo.InvariantCulture) });
        }
        return RestResponse.Ok(days);
    }

    /// <summary>ticket=7203@T,6758@T: the last price, open, high, low and day volume held for each stock.</summary>
    private static RestResponse StockQuotes(RestRequest r, Store store)
    {
        var result = new List<object>();
        foreach (var ticket in (r.Query["ticket"] ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries))
        {
            var parts = ticket.Split('@');
            string exchange = parts.Length > 1 ? parts[1] : "T";
            var quotes = store.LastQuotes("Stock", parts[0], exchange);
            if (quotes.Count == 0) continue;
            double Value(string element) => double.TryParse(
                quotes.FirstOrDefault(q => q.Element.Equals(element, StringComparison.OrdinalIgnoreCase))?.Value,
                NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : 0;
            result.Add(new
            {
                symbol = parts[0], exchange,
                price = Value("Price"), open = Value("Open"), high = Value("High"), low = Value("Low"),
                dayVolume = (long)Value("DayVolume"),
            });
        }
        return RestResponse.Ok(result);
    }
}
