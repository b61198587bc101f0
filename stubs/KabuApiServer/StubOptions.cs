// Stand-in for the broker's web API: the server's settings, from "--name value" pairs.
namespace KabuApiServer;

public class StubOptions
{
    public int RestPort { get; set; } = 18080;
    public int GrpcPort { get; set; } = 18081;
    /// <summary>Token that REST calls (Authorization: Bearer) and gRPC calls (authorization metadata) must carry.</summary>
    public string Token { get; set; } = "stub-token";
    /// <summary>Value of the x-api-key header REST calls must carry.</summary>
    public string ApiKey { get; set; } = "stub-api-key";
    /// <summary>PEM certificate and key of the TLS server; made (self-signed for localhost and 127.0.0.1) when missing.</summary>
    public string CertPath { get; set; } = "kabustub.crt.pem";
    public string KeyPath { get; set; } = "kabustub.key.pem";
    /// <summary>JSON file of quotes (an array of Quote records) played to the server from its start.</summary>
    public string TicksPath { get; set; } = "";
    /// <summary>Holidays (yyyyMMdd, comma separated) left out of the business days.</summary>
    public string Holidays { get; set; } = "";
    public int HeartbeatSeconds { get; set; } = 5;

    public static StubOptions Parse(string[] args)
    {
        var o = new StubOptions();
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            string v = args[i + 1];
            switch (args[i])
            {
                case "--rest-port": o.RestPort = int.Parse(v); break;
                case "--grpc-port": o.GrpcPort = int.Parse(v); break;
                case "--token": o.Token = v; break;
                case "--api-key": o.ApiKey = v; break;
                case "--cert": o.CertPath = v; break;
                case "--key": o.KeyPath = v; break;
                case "--ticks": o.TicksPath = v; break;
                case "--holidays": o.Holidays = v; break;
                case "--heartbeat": o.HeartbeatSeconds = int.Parse(v); break;
                default: throw new ArgumentException($"unknown option {args[i]}");
            }
        }
        return o;
    }
}
