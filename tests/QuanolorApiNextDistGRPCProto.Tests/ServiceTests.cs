/*
 * Runs a gRPC server in the test process on loopback without TLS, using EchoServer as the service.
 * A generated client then reads both server streams to their end. The checks cover response order,
 * the element ids sent back and the authorization metadata that reached the server. The finally
 * block shuts down the channel and the server even when an assertion fails.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Grpc.Core;
using Quanolor.ApiNext.Dist.GRPCProto;
using Xunit;

namespace QuanolorApiNextDistGRPCProto.Tests {

  public class ServiceTests {

    // Answers each ticket with one element per requested id, valued with the caller's authorization
    // header, and the order stream with a keep-alive and then the order.
    class EchoServer : QuotesDistributionService.QuotesDistributionServiceBase {
      public override async Task StockInfoStream(QuotesRequest request, IServerStreamWriter<QuotesResponse> responseStream, ServerCallContext context) {
        // First throws when no authorization header arrives, which ends the call with an error
        // instead of sending empty values.
        string auth = context.RequestHeaders.First(e => e.Key == "authorization").Value;
        foreach (var ticket in request.QuotesTickets) {
          var response = new QuotesResponse { ResponseType = ResponseTypeEnum.Execution };
          foreach (var id in ticket.ElementIdList) {
            response.ElementDataList.Add(new QuotesElementData { ElementSymbolType = ElementSymbolTypeEnum.Stock, Symbol = ticket.Symbol, Exchange = ticket.Exchange, ElementId = id, Value = auth });
          }
          // Equals the number of ids on the ticket; the test sends two per ticket.
          response.NumberOfQuotes = response.ElementDataList.Count;
          await responseStream.WriteAsync(response);
        }
      }

      public override async Task OrderNotifyStream(OrderNotifyRequest request, IServerStreamWriter<OrderNotifyResponse> responseStream, ServerCallContext context) {
        // The keep-alive always goes first, so a client that asks for order changes sees it before
        // the order.
        await responseStream.WriteAsync(new OrderNotifyResponse { ResponseType = ResponseTypeEnum.KeepAlive });
        if (request.NotifyOrderStatusChanged) {
          await responseStream.WriteAsync(new OrderNotifyResponse { ResponseType = ResponseTypeEnum.Execution, Order = new OrderInfo { OrderId = "O1" } });
        }
      }
    }

    [Fact]
    public async Task ClientStreamsFromServerOnLoopback() {
      // Port 0 lets the system pick a free port; BoundPort is read only after Start has bound it.
      var server = new Server {
        Services = { QuotesDistributionService.BindService(new EchoServer()) },
        Ports = { new ServerPort("127.0.0.1", 0, ServerCredentials.Insecure) },
      };
      server.Start();
      var channel = new Channel("127.0.0.1", server.Ports.Single().BoundPort, ChannelCredentials.Insecure);
      try {
        var client = new QuotesDistributionService.QuotesDistributionServiceClient(channel);
        // Cancels after 20 seconds, so a stream that never ends fails the test instead of hanging
        // it.
        using var cts = new CancellationTokenSource(20000);
        // Sent as call metadata; the server echoes it into each element's value.
        var metadata = new Metadata { { "authorization", "token-1" } };

        var request = new QuotesRequest { Command = QuotesRequestCommandEnum.Streaming };
        foreach (var symbol in new[] { "7203", "9433" }) {
          var ticket = new QuotesTicket { Symbol = symbol, Exchange = ExchangeEnum.Tosho };
          ticket.ElementIdList.Add(new[] { ElementIdEnum.Price, ElementIdEnum.Ask1 });
          request.QuotesTickets.Add(ticket);
        }
        var quotes = new List<QuotesResponse>();
        // MoveNext returns false once the server method returns, and that ends the loop.
        using (var call = client.StockInfoStream(request, metadata, null, cts.Token)) {
          while (await call.ResponseStream.MoveNext(cts.Token)) quotes.Add(call.ResponseStream.Current);
        }
        // One response per ticket, in the order the tickets were sent.
        Assert.Equal(new[] { "7203", "9433" }, quotes.Select(q => q.ElementDataList[0].Symbol));
        Assert.All(quotes, q => Assert.Equal(new List<ElementIdEnum> { ElementIdEnum.Price, ElementIdEnum.Ask1 }, q.ElementDataList.Select(e => e.ElementId).ToList()));
        // Every value equal to "token-1" shows the header reached the server for each element.
        Assert.All(quotes.SelectMany(q => q.ElementDataList), e => Assert.Equal("token-1", e.Value));

        var orders = new List<OrderNotifyResponse>();
        using (var call = client.OrderNotifyStream(new OrderNotifyRequest { NotifyOrderStatusChanged = true }, metadata, null, cts.Token)) {
          while (await call.ResponseStream.MoveNext(cts.Token)) orders.Add(call.ResponseStream.Current);
        }
        // The keep-alive comes first and the order second, because NotifyOrderStatusChanged was
        // set.
        Assert.Equal(new List<ResponseTypeEnum> { ResponseTypeEnum.KeepAlive, ResponseTypeEnum.Execution }, orders.Select(o => o.ResponseType).ToList());
        Assert.Equal("O1", orders[1].Order.OrderId);
      } finally {
        // The channel is closed before the server it talks to.
        await channel.ShutdownAsync();
        await server.ShutdownAsync();
      }
    }
  }
}
