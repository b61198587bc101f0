// Stand-in for the broker's web API, gRPC push (QuotesDistributionService) over TLS. This part: the
// quote streams. Other push streams go in other parts of this partial class, each in its own file.
using Grpc.Core;
using Quanolor.ApiNext.Dist.GRPCProto;

namespace KabuApiServer;

public partial class PushService : QuotesDistributionService.QuotesDistributionServiceBase
{
    private readonly Store _store;
    private readonly StubOptions _options;

    public PushService(Store store, StubOptions options)
    {
        _store = store;
        _options = options;
    }

    public override Task StockInfoStream(QuotesRequest request, IServerStreamWriter<QuotesResponse> responseStream, ServerCallContext context)
        => QuoteStream(ElementSymbolTypeEnum.Stock, request, responseStream, context);

    public override Task FutureInfoStream(QuotesRequest request, IServerStreamWriter<QuotesResponse> responseStream, ServerCallContext context)
        => QuoteStream(ElementSymbolTypeEnum.Future, request, responseStream, context);

    public override Task IndexInfoStream(QuotesRequest request, IServerStreamWriter<QuotesResponse> responseStream, ServerCallContext context)
        => QuoteStream(ElementSymbolTypeEnum.Index, request, responseStream, context);

    /// <summary>The broker's exchange code of an exchange ("T" for Tosho ...).</summary>
    public static string ExchangeCode(ExchangeEnum exchange) => exchange switch
    {
        ExchangeEnum.Tosho => "T",
        ExchangeEnum.Saumusho => "S",
        ExchangeEnum.Mothers => "M",
        ExchangeEnum.Jasdaq => "F",
        ExchangeEnum.FutureOsaka => "O",
        ExchangeEnum.IndexOsaka => "OD",
        ExchangeEnum.IndexSapporo => "OE",
        _ => exchange.ToString(),
    };

    /// <summary>The ExchangeEnum of a broker's exchange code ("T" is Tosho ...).</summary>
    public static ExchangeEnum ExchangeOf(string code)
        => Enum.GetValues<ExchangeEnum>().FirstOrDefault(e => ExchangeCode(e).Equals(code, StringComparison.OrdinalIgnoreCase));

    /// <summary>
    /// Checks the authorization metadata and the tickets (a Disconnect answers a bad one), then
    /// sends the last values held for the tickets and every new quote that matches them, as
    /// Execution responses; a KeepAlive when nothing came for HeartbeatSeconds.
    /// </summary>
    private async Task QuoteStream(ElementSymbolTypeEnum type, QuotesRequest request, IServerStreamWriter<QuotesResponse> responseStream, ServerCallContext context)
    {
        if (context.RequestHeaders.GetValue("authorization") != _options.Token)
        {
            await responseStream.WriteAsync(new QuotesResponse { ResponseType = ResponseTypeEnum.DisconnectBefore, DisconnectReason = DisconnectReasonEnum.AuthorizationError });
            return;
        }
        if (request.QuotesTickets.Count == 0 || request.QuotesTickets.Any(t => t.Symbol == ""))
        {
            await responseStream.WriteAsync(new QuotesResponse { ResponseType = ResponseTypeEnum.DisconnectBefore, DisconnectReason = DisconnectReasonEnum.IllegalRequest });
            return;
        }

        var pending = System.Threading.Channels.Channel.CreateUnbounded<QuotesElementData>();
        void OnQuote(Quote quote)
        {
            var data = Match(type, request, quote);
            if (data != null) pending.Writer.TryWrite(data);
        }
        _store.QuoteAdded += OnQuote;
        try
        {
            foreach (var quote in _store.AllQuotes())
                OnQuote(quote);

            var token = context.CancellationToken;
            while (!token.IsCancellationRequested)
            {
                if (!await WaitOrKeepAlive(pending.Reader, () => responseStream.WriteAsync(new QuotesResponse { ResponseType = ResponseTypeEnum.KeepAlive }), token))
                    continue;
                var response = new QuotesResponse { ResponseType = ResponseTypeEnum.Execution };
                while (pending.Reader.TryRead(out var data)) response.ElementDataList.Add(data);
                response.NumberOfQuotes = response.ElementDataList.Count;
                await responseStream.WriteAsync(response);
            }
        }
        catch (OperationCanceledException)
        {
            // the client went away
        }
        finally
        {
            _store.QuoteAdded -= OnQuote;
        }
    }

    /// <summary>
    /// Waits for something to send; true when it came, false when HeartbeatSeconds passed first and
    /// a KeepAlive was sent instead.
    /// </summary>
    private async Task<bool> WaitOrKeepAlive<T>(System.Threading.Channels.ChannelReader<T> pending, Func<Task> keepAlive, CancellationToken token)
    {
        using var wait = CancellationTokenSource.CreateLinkedTokenSource(token);
        wait.CancelAfter(TimeSpan.FromSeconds(_options.HeartbeatSeconds));
        try
        {
            await pending.WaitToReadAsync(wait.Token);
            return true;
        }
        catch (OperationCanceledException) when (!token.IsCancellationRequested)
        {
            await keepAlive();
            return false;
        }
    }

    /// <summary>The quote as element data when a ticket of the request asks for it; else null.</summary>
    private static QuotesElementData Match(ElementSymbolTypeEnum type, QuotesRequest request, Quote quote)
    {
        if (!quote.SymbolType.Equals(type.ToString(), StringComparison.OrdinalIgnoreCase)
            || !Enum.TryParse<ElementIdEnum>(quote.Element, true, out var element))
            return null;
        foreach (var ticket in request.QuotesTickets)
        {
            bool symbol = ticket.Symbol == "*" || ticket.Symbol == quote.Symbol;
            // No exchange (UnknownExchange) leaves the choice to the server: any exchange the symbol has.
            bool exchange = ticket.Exchange == ExchangeEnum.Indices || ticket.Exchange == ExchangeEnum.UnknownExchange
                            || ExchangeCode(ticket.Exchange).Equals(quote.Exchange, StringComparison.OrdinalIgnoreCase);
            bool wanted = ticket.ElementIdList.Count == 0 || ticket.ElementIdList.Contains(element);
            if (symbol && exchange && wanted)
                return new QuotesElementData
                {
                    ElementSymbolType = type, Symbol = quote.Symbol, Exchange = ExchangeOf(quote.Exchange),
                    ElementId = element, Value = quote.Value,
                };
        }
        return null;
    }
}
