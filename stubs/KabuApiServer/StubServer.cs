// Stand-in for the broker's web API: starts the REST server (and the gRPC server) on loopback. Each
// area of the API registers its endpoints with one line in Start; its endpoints live in its own file.
namespace KabuApiServer;

public class StubServer : IDisposable
{
    public StubOptions Options { get; }
    public Store Store { get; } = new();
    public RestServer Rest { get; }
    public string RestBaseUrl => Rest.BaseUrl;

    public StubServer(StubOptions options)
    {
        Options = options;
        Rest = new RestServer(options.RestPort);
        foreach (var day in options.Holidays.Split(',', StringSplitOptions.RemoveEmptyEntries)) Store.AddHoliday(day.Trim());
        if (options.TicksPath != "")
            foreach (var q in System.Text.Json.JsonSerializer.Deserialize<List<Quote>>(File.ReadAllText(options.TicksPath), RestServer.Json))
                Store.AddQuote(q);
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
    }

    public void Dispose()
    {
        Rest.Dispose();
    }
}
