using KabuApiServer;
using Quanolor.ApiNext.Dist.GRPCProto;
using Xunit;

namespace kabucomRecv.Tests;

/// <summary>
/// MarketPriceStreamClient as the start joins it (init, the client, StartStreamingAsync,
/// QueueInitialRestUpdate) against the stand-in server.
/// </summary>
[Collection("stand-in")]
public class StreamTests
{
    private readonly StandIn _standIn;
    private readonly string _db;

    public StreamTests(StandIn standIn)
    {
        _standIn = standIn;
        _db = Path.Combine(standIn.Dir, Guid.NewGuid().ToString("N") + ".db");
        MarketPriceStreamClient.init(StandIn.Token, StandIn.ApiKey);
    }

    private MarketPriceStreamClient Client(ElementSymbolTypeEnum type)
        => new MarketPriceStreamClient("localhost", _standIn.Server.Options.GrpcPort, _standIn.CertPath, _db, type);

    [Fact]
    public void StreamedQuotesLandInMarketDataEncrypted()
    {
        var client = Client(ElementSymbolTypeEnum.Stock);
        client.StartStreamingAsync(StandIn.Token, "7203", ExchangeEnum.Tosho);
        _standIn.Server.Store.AddQuote(new Quote("Stock", "7203", "T", "Price", "2500"));
        _standIn.Server.Store.AddQuote(new Quote("Stock", "7203", "T", "Ask1", "2501.5"));

        Assert.True(StandIn.WaitFor(() => StandIn.Read(_db, "7203", "Tosho", "Ask1") != null, 10));
        Assert.Equal(2500m, StandIn.Read(_db, "7203", "Tosho", "Price"));
        Assert.Equal(2501.5m, StandIn.Read(_db, "7203", "Tosho", "Ask1"));
        // with no Open element yet, the open is the first price
        Assert.Equal(2500m, StandIn.Read(_db, "7203", "Tosho", "Open"));
    }

    [Fact]
    public void TheDefaultWildcardStreamsEverySymbol()
    {
        var client = Client(ElementSymbolTypeEnum.Stock);
        client.StartStreamingAsync(StandIn.Token);
        _standIn.Server.Store.AddQuote(new Quote("Stock", "9432", "T", "Price", "150"));

        Assert.True(StandIn.WaitFor(() => StandIn.Read(_db, "9432", "Tosho", "Price") != null, 10));
        Assert.Equal(150m, StandIn.Read(_db, "9432", "Tosho", "Price"));
    }

    [Fact]
    public void AQuoteWithoutASymbolIsSkippedAndTheRestAreSaved()
    {
        var client = Client(ElementSymbolTypeEnum.Stock);
        client.StartStreamingAsync(StandIn.Token);
        _standIn.Server.Store.AddQuote(new Quote("Stock", "", "T", "Price", "1"));
        _standIn.Server.Store.AddQuote(new Quote("Stock", "9433", "T", "Price", "4000"));

        Assert.True(StandIn.WaitFor(() => StandIn.Read(_db, "9433", "Tosho", "Price") != null, 15));
    }

    [Fact]
    public void FuturesAndIndexesAreStoredUnderTheirIds()
    {
        MarketPriceStreamClient.InitializeFutureSymbols([new FutureSymbol { Symbol = "NK225F2603", SecurityType = "901" }]);
        var future = Client(ElementSymbolTypeEnum.Future);
        future.StartStreamingWithSymbols(StandIn.Token, [("NK225F2603", ExchangeEnum.FutureOsaka, new List<ElementIdEnum>())]);
        var index = Client(ElementSymbolTypeEnum.Index);
        index.StartStreamingWithSymbols(StandIn.Token, [("151", ExchangeEnum.IndexOsaka, new List<ElementIdEnum>())]);
        _standIn.Server.Store.AddQuote(new Quote("Future", "NK225F2603", "O", "Price", "50100"));
        _standIn.Server.Store.AddQuote(new Quote("Index", "151", "OD", "Price", "3300.25"));

        Assert.True(StandIn.WaitFor(() => StandIn.Read(_db, "1004", "FutureOsaka", "Price") != null
                                         && StandIn.Read(_db, "1001", "IndexOsaka", "Price") != null, 10));
        Assert.Equal(50100m, StandIn.Read(_db, "1004", "FutureOsaka", "Price"));
        Assert.Equal(3300.25m, StandIn.Read(_db, "1001", "IndexOsaka", "Price"));
    }

    [Fact]
    public void StockTickerGetsItsFirstSnapshotOverRest()
    {
        _standIn.Server.Store.AddQuote(new Quote("Stock", "6758", "T", "Price", "1800"));
        _standIn.Server.Store.AddQuote(new Quote("Stock", "6758", "T", "DayVolume", "5000"));
        var client = Client(ElementSymbolTypeEnum.Stock);
        // the stream asks for the price alone: the day volume can only come from the REST snapshot
        client.StartStreamingAsync(StandIn.Token, "6758@T_Price", ExchangeEnum.Tosho);
        client.QueueInitialRestUpdate("6758@T_Price");

        Assert.True(StandIn.WaitFor(() => StandIn.Read(_db, "6758", "Tosho", "DayVolume") != null, 10));
        Assert.Equal(5000m, StandIn.Read(_db, "6758", "Tosho", "DayVolume"));
        Assert.Equal(1800m, StandIn.Read(_db, "6758", "Tosho", "Price"));
    }

    [Fact]
    public void DisconnectAsksForARestart()
    {
        var client = Client(ElementSymbolTypeEnum.Stock);
        string reason = null;
        client.OnDisconnected += (_, message) => reason = message;
        client.StartStreamingAsync("wrong-token", "8306", ExchangeEnum.Tosho);

        Assert.True(StandIn.WaitFor(() => MarketPriceStreamClient.is_restart, 10));
        Assert.Equal("認証エラー", reason);
    }
}
