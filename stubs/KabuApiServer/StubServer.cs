// Stand-in for the broker's web API: starts the REST server and the gRPC server (TLS) on loopback.
// Each area of the API registers its REST endpoints with one line in Start; its endpoints live in
// its own file. The gRPC streams are the parts of the partial class PushService.
using Grpc.Core;
using Quanolor.ApiNext.Dist.GRPCProto;

namespace KabuApiServer;

public class StubServer : IDisposable
{
    public StubOptions Options { get; }
    public Store Store { get; } = new();
    public RestServer Rest { get; }
    public string RestBaseUrl => Rest.BaseUrl;
    private Server _grpc;
    private readonly CancellationTokenSource _stop = new();

    public StubServer(StubOptions options)
    {
        Options = options;
        Rest = new RestServer(options.RestPort);
        foreach (var day in options.Holidays.Split(',', StringSplitOptions.RemoveEmptyEntries)) Store.AddHoliday(day.Trim());
    }

    public void Start()
    {
        // REST areas: one line each.
        QuotesRest.Map(Rest, Store, Options);
        AuthRest.Map(Rest, Store, Options);
        SymbolRest.Map(Rest, Store, Options);
        OrdersRest.Map(Rest, Store, Options);
        ObtaTraRest.Map(Rest, Store, Options);
        Rest.Start();

        var (certPem, keyPem) = Certificates.LoadOrCreate(Options.CertPath, Options.KeyPath);
        _grpc = new Server
        {
            Services = { QuotesDistributionService.BindService(new PushService(Store, Options)) },
            Ports = { new ServerPort("127.0.0.1", Options.GrpcPort, new SslServerCredentials([new KeyCertificatePair(certPem, keyPem)])) },
        };
        _grpc.Start();

        if (Options.TicksPath != "") Task.Run(() => PlayTicks(_stop.Token));
    }

    /// <summary>
    /// Hands the server the quotes of the ticks file one by one, a second apart, over and over.
    /// </summary>
    private async Task PlayTicks(CancellationToken token)
    {
        var ticks = System.Text.Json.JsonSerializer.Deserialize<List<Quote>>(File.ReadAllText(Options.TicksPath), RestServer.Json);
        while (!token.IsCancellationRequested)
        {
            foreach (var quote in ticks)
            {
                Store.AddQuote(quote);
                await Task.Delay(1000, token);
            }
        }
    }

    public void Dispose()
    {
        _stop.Cancel();
        _grpc?.KillAsync().Wait();
        Rest.Dispose();
    }
}
