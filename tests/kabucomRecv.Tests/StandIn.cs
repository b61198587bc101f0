using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using KabuApiServer;
using KabucomApi;
using Microsoft.Data.Sqlite;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace kabucomRecv.Tests;

/// <summary>
/// The stand-in server for the whole run, on free loopback ports, and the process's time zone set
/// to one where local time is out of session (MarketPriceStreamClient's health check ends the
/// process when a feed goes silent in session).
/// </summary>
public sealed class StandIn : IDisposable
{
    public const string Token = "test-token";
    public const string ApiKey = "test-api-key";
    public string Dir { get; } = Directory.CreateTempSubdirectory("kabucomRecv.Tests").FullName;
    public StubServer Server { get; }

    public StandIn()
    {
        Environment.SetEnvironmentVariable("TZ", Zone(local => !InSession(local, 30)));
        TimeZoneInfo.ClearCachedData();
        Server = Start();
        KabucomRestApi.BaseUrl = Server.RestBaseUrl;
    }

    public StubServer Start(string holidays = "")
    {
        var server = new StubServer(new StubOptions
        {
            RestPort = FreePort(), GrpcPort = FreePort(), Token = Token, ApiKey = ApiKey,
            CertPath = Path.Combine(Dir, "cert.pem"), KeyPath = Path.Combine(Dir, "key.pem"),
            Holidays = holidays, HeartbeatSeconds = 2,
        });
        server.Start();
        return server;
    }

    public string CertPath => Server.Options.CertPath;

    /// <summary>Trading session, 8:55-11:35 and 12:25-15:35 on weekdays, less a margin in minutes.</summary>
    public static bool InSession(DateTime local, int margin)
    {
        if (local.DayOfWeek is DayOfWeek.Saturday or DayOfWeek.Sunday) return false;
        var t = local.TimeOfDay;
        var m = TimeSpan.FromMinutes(margin);
        return (t >= new TimeSpan(8, 55, 0) - m && t <= new TimeSpan(11, 35, 0) + m)
               || (t >= new TimeSpan(12, 25, 0) - m && t <= new TimeSpan(15, 35, 0) + m);
    }

    /// <summary>A whole-hour zone (Etc/GMT...) whose local time now meets the test; null when none does.</summary>
    public static string Zone(Func<DateTime, bool> test)
    {
        for (int h = -12; h <= 14; h++)
        {
            if (test(DateTime.UtcNow.AddHours(h)))
                return h == 0 ? "Etc/GMT" : $"Etc/GMT{(h > 0 ? "-" : "+")}{Math.Abs(h)}";
        }
        return null;
    }

    public static DateTime LocalNow(string zone) => TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, TimeZoneInfo.FindSystemTimeZoneById(zone));

    private static int FreePort()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }

    /// <summary>The decrypted value of one MarketData column; null while the row or value is missing.</summary>
    public static decimal? Read(string db, string symbol, string exchange, string column)
    {
        if (!File.Exists(db)) return null;
        using var connection = new SqliteConnection($"Data Source={db};Mode=ReadOnly;Cache=Shared");
        connection.Open();
        using var command = connection.CreateCommand();
        command.CommandText = $"SELECT {column} FROM MarketData WHERE Symbol = @s AND Exchange = @e";
        command.Parameters.AddWithValue("@s", symbol);
        command.Parameters.AddWithValue("@e", exchange);
        var value = command.ExecuteScalar();
        return value is null or DBNull ? null : SimpleStockCrypto.DecryptPrice(Convert.ToDecimal(value));
    }

    public static bool WaitFor(Func<bool> condition, int seconds)
    {
        var sw = Stopwatch.StartNew();
        while (sw.Elapsed < TimeSpan.FromSeconds(seconds))
        {
            if (condition()) return true;
            Thread.Sleep(200);
        }
        return condition();
    }

    public void Dispose() => Server.Dispose();
}

[CollectionDefinition("stand-in")]
public class StandInCollection : ICollectionFixture<StandIn>
{
}
