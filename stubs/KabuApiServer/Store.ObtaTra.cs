// Stand-in for the broker's web API: what the server holds in memory, the part behind ObtaTraRest:
// the prices it is given over time (for chart legs), receipts and deliveries of margin positions,
// and the cash the stock executions moved.
using System.Globalization;

namespace KabuApiServer;

public partial class Store
{
    private readonly List<(DateTime Time, Quote Quote)> _prices = [];

    /// <summary>Keeps every price quote with the time it came.</summary>
    public void KeepPrice(Quote quote)
    {
        if (!quote.Element.Equals("Price", StringComparison.OrdinalIgnoreCase)) return;
        lock (_ordersLock) _prices.Add((DateTime.Now, quote));
    }

    public List<(DateTime Time, double Price)> Prices(string symbolType, string symbol)
    {
        lock (_ordersLock)
            return _prices.Where(p => p.Quote.SymbolType.Equals(symbolType, StringComparison.OrdinalIgnoreCase) && p.Quote.Symbol == symbol)
                .Select(p => (p.Time, double.Parse(p.Quote.Value, CultureInfo.InvariantCulture))).ToList();
    }

    /// <summary>Cash in (sales) less cash out (purchases) of the executed stock orders.</summary>
    public double Cash()
    {
        lock (_ordersLock)
            return _orders.Where(o => o.Kind == "stock")
                .Sum(o => o.Details.Where(d => d.RecType == 8).Sum(d => (o.BuySell == 1 ? 1 : -1) * d.Price * d.Quantity));
    }

    /// <summary>
    /// Receipt (現引) pays for margin buy positions of the symbol and holds the shares; delivery (現渡)
    /// closes margin sell positions with shares held. Kept as an executed margin closing order; null
    /// with the reason when there is not enough to settle.
    /// </summary>
    public StubOrder Settle(bool receipt, string symbol, string exchange, double quantity, int accountType, out string error)
    {
        error = null;
        lock (_ordersLock)
        {
            var margin = _positions.Where(p => p.Kind == "margin" && p.Symbol == symbol && p.BuySell == (receipt ? 2 : 1)).ToList();
            var held = _positions.Where(p => p.Kind == "stock" && p.Symbol == symbol).ToList();
            if (quantity <= 0 || margin.Sum(p => p.LeavesQuantity - p.HoldQuantity) < quantity) { error = "返済する建玉がありません"; return null; }
            if (!receipt && held.Sum(p => p.LeavesQuantity) < quantity) { error = "現物の残高が足りません"; return null; }
            var order = new StubOrder
            {
                Margin = true, Symbol = symbol, Exchange = exchange, BuySell = receipt ? 1 : 2, TradeType = 2, AccountType = accountType,
                Quantity = quantity, CumQuantity = quantity, RecvTime = DateTime.Now, State = 5, FrontState = 8,
            };
            order.OrderId = $"{order.RecvTime:yyyyMMdd}A{++_orderSeq:D8}";
            double rest = quantity;
            foreach (var p in margin.Where(_ => rest > 0))
            {
                double take = Math.Min(rest, p.LeavesQuantity - p.HoldQuantity);
                p.LeavesQuantity -= take;
                rest -= take;
                order.ClosePositions.Add((p.ExecutionId, take));
                if (receipt)
                    _positions.Add(new StubPosition
                    {
                        ExecutionId = p.ExecutionId, OrderId = order.OrderId, Symbol = symbol, Exchange = exchange, BuySell = 2,
                        AccountType = accountType, Price = p.Price, LeavesQuantity = take, ExecutionTime = order.RecvTime,
                    });
            }
            rest = receipt ? 0 : quantity;
            foreach (var p in held.Where(_ => rest > 0))
            {
                double take = Math.Min(rest, p.LeavesQuantity);
                p.LeavesQuantity -= take;
                rest -= take;
            }
            _positions.RemoveAll(p => p.LeavesQuantity <= 0);
            _orders.Add(order);
            return order;
        }
    }
}
