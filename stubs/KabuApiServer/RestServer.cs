// Stand-in for the broker's web API: a plain HTTP server on 127.0.0.1 (HttpListener) with a route
// table. Each area of the API maps its endpoints from its own file (see StubServer.Start).
using System.Net;
using System.Text;
using System.Text.Json;

namespace KabuApiServer;

public class RestRequest
{
    /// <summary>Path segments matched by "{name}" in the route pattern.</summary>
    public Dictionary<string, string> RouteValues { get; init; } = new();
    public System.Collections.Specialized.NameValueCollection Query { get; init; }
    public System.Collections.Specialized.NameValueCollection Headers { get; init; }
    public string Body { get; init; } = "";

    public T BodyAs<T>() => JsonSerializer.Deserialize<T>(Body, RestServer.Json);
}

public record RestResponse(int Status, string Body)
{
    public static RestResponse Ok(object value) => new(200, JsonSerializer.Serialize(value, RestServer.Json));
    /// <summary>The broker's error body: {"Code": ..., "Message": ...}.</summary>
    public static RestResponse Error(int status, int code, string message)
        => new(status, JsonSerializer.Serialize(new { Code = code, Message = message }));
}

public class RestServer : IDisposable
{
    public static readonly JsonSerializerOptions Json = new() { PropertyNameCaseInsensitive = true };

    private readonly HttpListener _listener = new();
    private readonly List<(string Method, string[] Pattern, Func<RestRequest, RestResponse> Handler)> _routes = [];

    public string BaseUrl { get; }

    public RestServer(int port)
    {
        BaseUrl = $"http://127.0.0.1:{port}";
        _listener.Prefixes.Add(BaseUrl + "/");
    }

    /// <summary>Adds a route: method and path pattern such as "/v1/orders/{id}".</summary>
    public void Map(string method, string pattern, Func<RestRequest, RestResponse> handler)
        => _routes.Add((method, pattern.Trim('/').Split('/'), handler));

    public void Start()
    {
        _listener.Start();
        Task.Run(Loop);
    }

    private async Task Loop()
    {
        while (_listener.IsListening)
        {
            HttpListenerContext context;
            try { context = await _listener.GetContextAsync(); }
            catch (Exception) { return; }
            _ = Task.Run(() => Handle(context));
        }
    }

    private void Handle(HttpListenerContext context)
    {
        RestResponse response;
        try
        {
            var req = context.Request;
            string body = new StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd();
            string[] path = req.Url.AbsolutePath.Split('/', StringSplitOptions.RemoveEmptyEntries);
            response = RestResponse.Error(404, 404, $"no route {req.HttpMethod} {req.Url.AbsolutePath}");
            foreach (var (method, pattern, handler) in _routes)
            {
                if (method != req.HttpMethod || !Match(pattern, path, out var values)) continue;
                response = handler(new RestRequest
                {
                    RouteValues = values, Query = req.QueryString, Headers = req.Headers, Body = body,
                });
                break;
            }
        }
        catch (Exception ex)
        {
            response = RestResponse.Error(500, 500, ex.Message);
        }
        byte[] bytes = Encoding.UTF8.GetBytes(response.Body);
        context.Response.StatusCode = response.Status;
        context.Response.ContentType = "application/json; charset=utf-8";
        context.Response.ContentLength64 = bytes.Length;
        context.Response.OutputStream.Write(bytes);
        context.Response.Close();
    }

    private static bool Match(string[] pattern, string[] path, out Dictionary<string, string> values)
    {
        values = new Dictionary<string, string>();
        if (pattern.Length != path.Length) return false;
        for (int i = 0; i < pattern.Length; i++)
        {
            if (pattern[i].StartsWith('{')) values[pattern[i].Trim('{', '}')] = Uri.UnescapeDataString(path[i]);
            else if (!string.Equals(pattern[i], path[i], StringComparison.OrdinalIgnoreCase)) return false;
        }
        return true;
    }

    public void Dispose()
    {
        if (_listener.IsListening) _listener.Stop();
        _listener.Close();
    }
}
