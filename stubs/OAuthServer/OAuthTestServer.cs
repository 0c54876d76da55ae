// Stands in for: the sign-in service of OAuth connections (035's miriNex names its authorize and token endpoints), for
// the core's OAuthSignIn. The authorize endpoint takes the client's request (client id, redirect address, state, PKCE
// challenge), issues a one-time code for it and redirects to the redirect address with the code and the state (the
// user's sign-in page is not shown: the request signs in at once). The token endpoint redeems a code for the same
// client and redirect address whose PKCE verifier hashes to the challenge, and issues an access and a refresh token;
// anything else answers invalid_grant. It listens on localhost on a free port.
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;

namespace OAuthServer;

public sealed class OAuthTestServer : IDisposable
{
    private sealed record Grant(string ClientId, string RedirectUri, string Challenge);

    private readonly HttpListener listener = new();
    private readonly ConcurrentDictionary<string, Grant> codes = new();

    public OAuthTestServer()
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        Port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        listener.Prefixes.Add($"http://localhost:{Port}/");
        listener.Start();
        _ = Task.Run(Serve);
    }

    public int Port { get; }
    public string AuthorizeEndpoint => $"http://localhost:{Port}/authorize";
    public string TokenEndpoint => $"http://localhost:{Port}/token";

    /// <summary>The access tokens issued, in order.</summary>
    public ConcurrentQueue<string> IssuedAccessTokens { get; } = new();

    private async Task Serve()
    {
        while (listener.IsListening)
        {
            HttpListenerContext context;
            try { context = await listener.GetContextAsync(); }
            catch (Exception) { return; }
            try { Answer(context); }
            catch (Exception) { context.Response.StatusCode = 500; }
            finally { context.Response.Close(); }
        }
    }

    private void Answer(HttpListenerContext context)
    {
        var request = context.Request;
        var response = context.Response;
        if (request.Url!.AbsolutePath == "/authorize")
        {
            var query = request.QueryString;
            if (query["response_type"] != "code" || query["code_challenge_method"] != "S256" || string.IsNullOrEmpty(query["redirect_uri"]))
            {
                response.StatusCode = 400;
                return;
            }
            var code = Random();
            codes[code] = new Grant(query["client_id"], query["redirect_uri"], query["code_challenge"]);
            var redirect = query["redirect_uri"];
            response.Redirect($"{redirect}{(redirect.Contains('?') ? '&' : '?')}code={code}&state={Uri.EscapeDataString(query["state"] ?? string.Empty)}");
            return;
        }
        if (request.Url.AbsolutePath == "/token" && request.HttpMethod == "POST")
        {
            using var reader = new StreamReader(request.InputStream, Encoding.UTF8);
            var form = reader.ReadToEnd().Split('&', StringSplitOptions.RemoveEmptyEntries).Select(p => p.Split('=', 2))
                .ToDictionary(p => WebUtility.UrlDecode(p[0]), p => p.Length > 1 ? WebUtility.UrlDecode(p[1]) : string.Empty);
            string Field(string name) => form.TryGetValue(name, out var value) ? value : null;
            var clientId = Field("client_id") ?? BasicClientId(request.Headers["Authorization"]);
            var verifier = Field("code_verifier") ?? string.Empty;
            if (Field("grant_type") != "authorization_code" || !codes.TryRemove(Field("code") ?? string.Empty, out var grant)
                || grant.ClientId != clientId || grant.RedirectUri != Field("redirect_uri")
                || Base64Url(SHA256.HashData(Encoding.ASCII.GetBytes(verifier))) != grant.Challenge)
            {
                Write(response, 400, new { error = "invalid_grant" });
                return;
            }
            var accessToken = Random();
            IssuedAccessTokens.Enqueue(accessToken);
            Write(response, 200, new { access_token = accessToken, token_type = "Bearer", expires_in = 3600, refresh_token = Random() });
            return;
        }
        response.StatusCode = 404;
    }

    private static string BasicClientId(string authorization)
    {
        if (authorization == null || !authorization.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase))
            return null;
        var pair = Encoding.UTF8.GetString(Convert.FromBase64String(authorization[6..].Trim()));
        return Uri.UnescapeDataString(pair.Split(':', 2)[0]);
    }

    private static void Write(HttpListenerResponse response, int status, object body)
    {
        var bytes = JsonSerializer.SerializeToUtf8Bytes(body);
        response.StatusCode = status;
        response.ContentType = "application/json";
        response.OutputStream.Write(bytes);
    }

    private static string Random() => Base64Url(RandomNumberGenerator.GetBytes(24));

    private static string Base64Url(byte[] bytes) => Convert.ToBase64String(bytes).TrimEnd('=').Replace('+', '-').Replace('/', '_');

    public void Dispose() => listener.Close();
}
