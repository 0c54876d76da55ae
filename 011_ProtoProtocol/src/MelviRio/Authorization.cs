/*
 * Logs in over HTTP and returns the parsed auth result together with a value read from a response
 * header. Get builds the login request and passes a posting delegate to Request. Request runs the
 * delegate and parses a successful body. It turns a failed status or an exception into a result
 * that carries only a message.
 */
using System.Net.Http.Json;
using System.Text.Json;
using TradingPlatform.BusinessLayer;
using static MelviRio.SettingsNames;

namespace MelviRio;

internal class Authorization
{
    private readonly JsonSerializerOptions jsonSerializerOptions;

    public Authorization()
    {
        // Lets numeric JSON fields that arrive as quoted strings still deserialize into number
        // properties.
        jsonSerializerOptions = new JsonSerializerOptions
        {
            IncludeFields = false,
            NumberHandling = System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString
        };
    }

    internal AuthInfo? Get(string login, string password, Environments environment, CancellationToken token)
    {
        var request = new AuthRequestInfo
        {
            Environment = environment,
            Version = Version.ParameterWithDetailsVersion,
            WithDetails = true,
            Login = login,
            Password = password
        };
        // Set inside the delegate below, and stays empty when the response lacks the header.
        var wss = string.Empty;

        var resAuth = Request<AuthInfo?>(() =>
        {
            using var httpClient = new HttpClient();
            httpClient.DefaultRequestHeaders.Add(XClientIdHeader, XClientIdHeaderValue);

            var response = httpClient.PostAsJsonAsync(AuthUrl, request, token).Result;

            if (response.Headers.TryGetValues(XWsHeader, out IEnumerable<string>? headerValues))
            {
                wss = headerValues.FirstOrDefault();
            }

            return response;
        }, token)!;

        // Assigned after Request returns, so an error result still carries any header value that
        // was captured.
        resAuth.Wss = wss;
        return resAuth;
    }

    protected T Request<T>(Func<HttpResponseMessage>? act, CancellationToken token) 
        where T: ResultBase, new()
    {
        try
        {
            using var response = act?.Invoke();

            // Only status 200 is parsed as T. Any other status, including other 2xx codes, gives a
            // new T whose Message is the raw response body.
            return response.StatusCode == System.Net.HttpStatusCode.OK 
                ? response.Content.ReadFromJsonAsync<T>(jsonSerializerOptions, token).Result! 
                : new T { Message = response.Content.ReadAsStringAsync().Result };
        }
        catch (Exception e)
        {
            // A cancelled call returns a blank T without logging, so cancellation is not reported
            // as an error.
            if (token.IsCancellationRequested) return new T();

            Core.Instance.Loggers.Log(e, null, LoggingLevel.Error, VendorName);

            return new T { Message = e.GetFullMessageRecursive() };
        }
    }
}
