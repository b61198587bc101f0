// Stand-in for the broker's web API: what the server holds in memory, orders part: the orders it is
// sent, their executions and the positions they open. A market order, or a limit order the last
// price held has reached, executes at once in full at that price; any other order waits until it is
// cancelled. A margin order with tradeType 2 closes the positions it names.
using System.Globalization;

namespace KabuApiServer;

public class StubOrder
{
    public string OrderId { get; set; }
    public bool Margin { get; set; }
    public bool Future { get; set; }            // a futures order, Margin too: it opens and closes positions
    public string Kind => Future ? "future" : Margin ? "margin" : "stock";
    public string Symbol { get; set; }
    public string Exchange { get; set; }
    public int BuySell { get; set; }            // 1 sell, 2 buy
    public int AccountType { get; set; }
    public int DeliveryType { get; set; }
    public int TradeType { get; set; }          // margin: 1 new, 2 close
    public int MarginTradeType { get; set; }
    public int FrontOrderType { get; set; }     // 10 market, 20 limit ...
    public double Price { get; set; }
    public double Quantity { get; set; }
    public string ExpireDate { get; set; }
    public string Comment { get; set; }
    public List<(string PositionId, double Quantity)> ClosePositions { get; set; } = [];
    public DateTime RecvTime { get; set; }
    public int State { get; set; }              // orderState: 3 処理済 (waiting), 5 終了
    public int FrontState { get; set; }         // frontOrderState: 2 注文依頼中, 8 全約定, 10 取消済
    public double CumQuantity { get; set; }
    public double CancelQuantity { get; set; }
    public List<StubOrderDetail> Details { get; } = [];
}

/// <summary>One step of an order: recType 1 受付, 6 取消, 8 約定.</summary>
public record StubOrderDetail(int SeqNum, string DetailId, int RecType, DateTime Time, double Price, double Quantity, string ExecutionId);

public class StubPosition
{
    public string ExecutionId { get; set; }
    public string OrderId { get; set; }
    public bool Margin { get; set; }
    public bool Future { get; set; }
    public string Kind => Future ? "future" : Margin ? "margin" : "stock";
    public string Symbol { get; set; }
    public string Exchange { get; set; }
    public int BuySell { get; set; }
    public int AccountType { get; set; }
    public int MarginTradeType { get; set; }
    public double Price { get; set; }
    public double LeavesQuantity { get; set; }
    public double HoldQuantity { get; set; }
    public DateTime ExecutionTime { get; set; }
}

public partial class Store
{
    private readonly object _ordersLock = new();
    private readonly List<StubOrder> _orders = [];
    private readonly List<StubPosition> _positions = [];
    private int _orderSeq;

    /// <summary>Raised after an order is taken, executed or cancelled, with the positions it touched.</summary>
    public event Action<StubOrder, List<StubPosition>> OrderChanged;

    /// <summary>The orders of one kind: stock, margin or future.</summary>
    public List<StubOrder> Orders(string kind) { lock (_ordersLock) return _orders.Where(o => o.Kind == kind).ToList(); }

    public List<StubPosition> Positions(string kind) { lock (_ordersLock) return _positions.Where(p => p.Kind == kind).ToList(); }

    private double? LastPrice(StubOrder order)
    {
        var q = LastQuotes(order.Future ? "Future" : "Stock", order.Symbol, order.Exchange).FirstOrDefault(q => q.Element.Equals("Price", StringComparison.OrdinalIgnoreCase));
        return q != null && double.TryParse(q.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : null;
    }

    /// <summary>Takes an order; null with the reason when it is refused.</summary>
    public StubOrder PlaceOrder(StubOrder order, out string error)
    {
        error = null;
        var touched = new List<StubPosition>();
        lock (_ordersLock)
        {
            if (order.Quantity <= 0) { error = "数量が不正です"; return null; }
            if (order.Margin && order.TradeType == 2)
            {
                foreach (var (id, qty) in order.ClosePositions)
                {
                    var p = _positions.FirstOrDefault(p => p.Margin && p.ExecutionId == id);
                    if (p == null || p.LeavesQuantity - p.HoldQuantity < qty) { error = $"返済する建玉がありません({id})"; return null; }
                }
                if (order.ClosePositions.Sum(c => c.Quantity) != order.Quantity) { error = "返済数量が注文数量と一致しません"; return null; }
                foreach (var (id, qty) in order.ClosePositions)
                {
                    var p = _positions.First(p => p.Margin && p.ExecutionId == id);
                    p.HoldQuantity += qty;
                    touched.Add(p);
                }
            }
            order.OrderId = $"{DateTime.Now:yyyyMMdd}A{++_orderSeq:D8}";
            order.RecvTime = DateTime.Now;
            order.State = 3;
            order.FrontState = 2;
            order.Details.Add(new StubOrderDetail(1, order.OrderId + "-1", 1, order.RecvTime, order.Price, order.Quantity, ""));
            _orders.Add(order);

            double? last = LastPrice(order);
            bool marketable = last != null && (order.FrontOrderType == 10
                || (order.FrontOrderType == 20 && (order.BuySell == 2 ? order.Price >= last : order.Price <= last)));
            if (marketable) Execute(order, last.Value, touched);
        }
        OrderChanged?.Invoke(order, touched);
        return order;
    }

    private void Execute(StubOrder order, double price, List<StubPosition> touched)
    {
        string executionId = $"E{order.OrderId}";
        var now = DateTime.Now;
        order.CumQuantity = order.Quantity;
        order.State = 5;
        order.FrontState = 8;
        order.Details.Add(new StubOrderDetail(order.Details.Count + 1, $"{order.OrderId}-{order.Details.Count + 1}", 8, now, price, order.Quantity, executionId));
        if (order.Margin && order.TradeType == 2)
        {
            foreach (var (id, qty) in order.ClosePositions)
            {
                var p = _positions.First(p => p.Margin && p.ExecutionId == id);
                p.HoldQuantity -= qty;
                p.LeavesQuantity -= qty;
            }
            _positions.RemoveAll(p => p.LeavesQuantity <= 0);
            return;
        }
        if (!order.Margin && order.BuySell == 1)
        {
            // A cash sale takes the shares from the oldest holdings.
            double rest = order.Quantity;
            foreach (var p in _positions.Where(p => !p.Margin && p.Symbol == order.Symbol).ToList())
            {
                double take = Math.Min(rest, p.LeavesQuantity);
                p.LeavesQuantity -= take;
                rest -= take;
                touched.Add(p);
            }
            _positions.RemoveAll(p => p.LeavesQuantity <= 0);
            return;
        }
        var position = new StubPosition
        {
            ExecutionId = executionId, OrderId = order.OrderId, Margin = order.Margin, Future = order.Future, Symbol = order.Symbol, Exchange = order.Exchange,
            BuySell = order.BuySell, AccountType = order.AccountType, MarginTradeType = order.MarginTradeType, Price = price,
            LeavesQuantity = order.Quantity, ExecutionTime = now,
        };
        _positions.Add(position);
        touched.Add(position);
    }

    /// <summary>Cancels a waiting order of the kind (stock, margin or future); false with the reason when there is none to cancel.</summary>
    public bool CancelOrder(string orderId, string kind, out string error)
    {
        error = null;
        StubOrder order;
        var touched = new List<StubPosition>();
        lock (_ordersLock)
        {
            order = _orders.FirstOrDefault(o => o.OrderId == orderId && o.Kind == kind);
            if (order == null) { error = "注文がありません"; return false; }
            if (order.State == 5) { error = "終了した注文です"; return false; }
            order.State = 5;
            order.FrontState = 10;
            order.CancelQuantity = order.Quantity - order.CumQuantity;
            order.Details.Add(new StubOrderDetail(order.Details.Count + 1, $"{order.OrderId}-{order.Details.Count + 1}", 6, DateTime.Now, 0, order.CancelQuantity, ""));
            foreach (var (id, qty) in order.ClosePositions)
            {
                var p = _positions.FirstOrDefault(p => p.Margin && p.ExecutionId == id);
                if (p != null) { p.HoldQuantity -= qty; touched.Add(p); }
            }
        }
        OrderChanged?.Invoke(order, touched);
        return true;
    }
}
