// Stand-in for the broker's sign-in service, token area (REST): the client-credentials token, the
// authorization-code exchange, refresh and revoke. The sign-in page itself is not rebuilt. Every
// token it hands out is the server's --token; refresh tokens are made here and kept until revoked.
using System.Collections.Concurrent;
using System.Web;

namespace KabuApiServer;

public static class AuthRest
{
    private static readonly ConcurrentDictionary<string, bool> RefreshTokens = new();

    public static void Map(RestServer rest, Store store, StubOptions options)
    {
        rest.Map("POST", "/oauth2/token", r => Token(r, options));
        rest.Map("POST", "/oauth2/refresh", r => Refresh(r, options));
        rest.Map("POST", "/oauth2/revoke", r => { RefreshTokens.TryRemove(HttpUtility.ParseQueryString(r.Body)["token"] ?? "", out _); return new RestResponse(204, ""); });
        rest.Map("POST", "/stub/refresh-token", r => RestResponse.Ok(new { refresh_token = NewRefreshToken() }));
    }

    private static string NewRefreshToken()
    {
        string token = Guid.NewGuid().ToString("N");
        RefreshTokens[token] = true;
        return token;
    }

    private static RestResponse Issued(StubOptions options, bool withRefresh)
        => withRefresh
            ? RestResponse.Ok(new { access_token = options.Token, refresh_token = NewRefreshToken(), token_type = "Bearer", expires_in = 3600 })
            : RestResponse.Ok(new { access_token = options.Token, token_type = "Bearer", expires_in = 3600 });

    private static RestResponse OAuthError(string error, string description)
        => new(400, System.Text.Json.JsonSerializer.Serialize(new { error, error_description = description }));

    private static RestResponse Token(RestRequest r, StubOptions options)
    {
        var form = HttpUtility.ParseQueryString(r.Body);
        // Only the Basic scheme is checked, not the client id and secret in it; a real token
        // endpoint refuses wrong credentials.
        if (!(r.Headers["Authorization"] ?? "").StartsWith("Basic "))
            return OAuthError("invalid_client", "client authentication missing");
        switch (form["grant_type"])
        {
            case "client_credentials":
                return Issued(options, false);
            case "authorization_code":
                // Any non-empty code and verifier pass here; a real server checks the code it
                // issued and that the verifier matches the PKCE challenge.
                if (string.IsNullOrEmpty(form["code"]) || string.IsNullOrEmpty(form["code_verifier"]))
                    return OAuthError("invalid_request", "code and code_verifier are required");
                return Issued(options, true);
            default:
                return OAuthError("unsupported_grant_type", form["grant_type"] ?? "");
        }
    }

    private static RestResponse Refresh(RestRequest r, StubOptions options)
    {
        var form = HttpUtility.ParseQueryString(r.Body);
        if (form["grant_type"] != "refresh_token" || !RefreshTokens.TryRemove(form["refresh_token"] ?? "", out _))
            return OAuthError("invalid_grant", "unknown refresh token");
        return Issued(options, true);
    }
}
