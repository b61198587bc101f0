// Stand-in for the broker's web API: what the server holds in memory. Each area keeps its own state
// in its own part of this partial class (this part: quotes and holidays).
using System.Collections.Concurrent;
using System.Globalization;

namespace KabuApiServer;

/// <summary>
/// One quote value: SymbolType is Stock, Future or Index; Exchange is the broker's code (T, O, OD ...);
/// Element is the name of the quote element (an ElementIdEnum name, such as Price or DayVolume).
/// </summary>
public record Quote(string SymbolType, string Symbol, string Exchange, string Element, string Value);

public partial class Store
{
    private readonly ConcurrentDictionary<(string SymbolType, string Symbol, string Exchange, string Element), Quote> _quotes = new();
    private readonly ConcurrentDictionary<string, bool> _holidays = new();

    /// <summary>Raised for every quote the server is given, after it is held.</summary>
    public event Action<Quote> QuoteAdded;

    public void AddQuote(Quote quote)
    {
        _quotes[(quote.SymbolType.ToLowerInvariant(), quote.Symbol, quote.Exchange.ToUpperInvariant(), quote.Element.ToLowerInvariant())] = quote;
        QuoteAdded?.Invoke(quote);
    }

    /// <summary>The last value of every element held for one symbol of one type on one exchange.</summary>
    public List<Quote> LastQuotes(string symbolType, string symbol, string exchange)
        => _quotes.Values
            .Where(q => q.SymbolType.Equals(symbolType, StringComparison.OrdinalIgnoreCase) && q.Symbol == symbol
                        && q.Exchange.Equals(exchange, StringComparison.OrdinalIgnoreCase))
            .ToList();

    /// <summary>The last value of every element held.</summary>
    public List<Quote> AllQuotes() => _quotes.Values.ToList();

    public void AddHoliday(string yyyyMMdd) => _holidays[yyyyMMdd] = true;

    /// <summary>Weekdays that are not holidays.</summary>
    public bool IsBusinessDay(DateTime day)
        => day.DayOfWeek != DayOfWeek.Saturday && day.DayOfWeek != DayOfWeek.Sunday
           && !_holidays.ContainsKey(day.ToString("yyyyMMdd", CultureInfo.InvariantCulture));
}
