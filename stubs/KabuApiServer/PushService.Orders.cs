// Stand-in for the broker's web API, gRPC push over TLS. This part: the order-notify stream, which
// sends each order the server takes, executes or cancels (see Store.Orders.cs) with the positions
// it touched.
using System.Globalization;
using Grpc.Core;
using Quanolor.ApiNext.Dist.GRPCProto;

namespace KabuApiServer;

public partial class PushService
{
    public override async Task OrderNotifyStream(OrderNotifyRequest request, IServerStreamWriter<OrderNotifyResponse> responseStream, ServerCallContext context)
    {
        if (context.RequestHeaders.GetValue("authorization") != _options.Token)
        {
            await responseStream.WriteAsync(new OrderNotifyResponse { ResponseType = ResponseTypeEnum.DisconnectBefore, DisconnectReason = DisconnectReasonEnum.AuthorizationError });
            return;
        }

        var pending = System.Threading.Channels.Channel.CreateUnbounded<OrderNotifyResponse>();
        void OnOrder(StubOrder order, List<StubPosition> positions)
        {
            var response = new OrderNotifyResponse { ResponseType = ResponseTypeEnum.Execution };
            if (request.NotifyOrderStatusChanged) response.Order = ToOrderInfo(order);
            if (request.NotifyPositionStatusChanged) response.PositionInfoList.AddRange(positions.Select(ToPositionInfo));
            pending.Writer.TryWrite(response);
        }
        _store.OrderChanged += OnOrder;
        try
        {
            var token = context.CancellationToken;
            while (!token.IsCancellationRequested)
            {
                if (!await WaitOrKeepAlive(pending.Reader, () => responseStream.WriteAsync(new OrderNotifyResponse { ResponseType = ResponseTypeEnum.KeepAlive }), token))
                    continue;
                while (pending.Reader.TryRead(out var response)) await responseStream.WriteAsync(response);
            }
        }
        catch (OperationCanceledException)
        {
            // the client went away
        }
        finally
        {
            _store.OrderChanged -= OnOrder;
        }
    }

    private static long Stamp(DateTime t) => long.Parse(t.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);

    private static OrderInfo ToOrderInfo(StubOrder o)
    {
        var info = new OrderInfo
        {
            OrderId = o.OrderId, State = o.State, RecvTime = Stamp(o.RecvTime), Symbol = o.Symbol, Exchange = (int)ExchangeOf(o.Exchange),
            FrontOrdType = o.FrontOrderType, Price = (float)o.Price, RecvQty = (int)o.Quantity, OrderQty = (int)o.Quantity,
            CumQty = (int)o.CumQuantity, CxlQty = (int)o.CancelQuantity, LeavesQty = (int)(o.Quantity - o.CumQuantity - o.CancelQuantity),
            Side = o.BuySell, CashMargin = o.Margin ? 2 : 1, MarginTradeType = o.MarginTradeType,
        };
        foreach (var d in o.Details)
            info.OrderDetails.Add(new OrderDetailInfo { OrderDetailId = d.DetailId, RecType = d.RecType, State = 3, Price = (float)d.Price, Qty = (int)d.Quantity, SeqNum = d.SeqNum });
        return info;
    }

    private static PositionInfo ToPositionInfo(StubPosition p) => new()
    {
        PositionId = p.ExecutionId, ExecutionId = p.ExecutionId, AccountType = p.AccountType, Symbol = p.Symbol, Exchange = (int)ExchangeOf(p.Exchange),
        Price = (float)p.Price, LeavesQty = (int)p.LeavesQuantity, HoldQty = (int)p.HoldQuantity, BuySell = p.BuySell,
        CashMargin = p.Margin ? 2 : 1, MarginTradeType = p.MarginTradeType,
    };
}
