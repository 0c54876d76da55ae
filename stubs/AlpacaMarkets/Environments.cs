// Stands in for: the keys, environments and client factories of the broker's C# SDK (Alpaca.Markets) that
// 039_AlpacaVendor uses. An environment names the REST and stream addresses; Environments.ServerUrl (by default the
// ALPACA_SERVER_URL variable) points every client of both environments at one server instead of the broker's hosts.
namespace Alpaca.Markets;

public abstract class SecurityKey
{
    protected SecurityKey(string value) => Value = value;

    internal string Value { get; }

    internal abstract IEnumerable<KeyValuePair<string, string>> Headers { get; }

    internal abstract object AuthMessage { get; }
}

public sealed class SecretKey : SecurityKey
{
    public SecretKey(string keyId, string value) : base(value) => KeyId = keyId;

    internal string KeyId { get; }

    internal override IEnumerable<KeyValuePair<string, string>> Headers => new[]
    {
        new KeyValuePair<string, string>("APCA-API-KEY-ID", KeyId),
        new KeyValuePair<string, string>("APCA-API-SECRET-KEY", Value)
    };

    internal override object AuthMessage => new { action = "auth", key = KeyId, secret = Value };
}

public interface IEnvironment
{
    Uri AlpacaTradingApi { get; }
    Uri AlpacaDataApi { get; }
    Uri AlpacaStreamingApi { get; }
    Uri AlpacaDataStreamingApi { get; }
    Uri AlpacaCryptoStreamingApi { get; }
}

public static class Environments
{
    /// <summary>One server for every REST route and stream of both environments; empty: the broker's own hosts.</summary>
    public static string ServerUrl { get; set; } = System.Environment.GetEnvironmentVariable("ALPACA_SERVER_URL");

    public static IEnvironment Paper { get; } = new ServerEnvironment("https://paper-api.alpaca.markets");

    public static IEnvironment Live { get; } = new ServerEnvironment("https://api.alpaca.markets");

    private sealed class ServerEnvironment(string tradingHost) : IEnvironment
    {
        private static string Server => string.IsNullOrEmpty(ServerUrl) ? null : ServerUrl.TrimEnd('/');

        private static string Stream(string http) => "ws" + http["http".Length..];

        public Uri AlpacaTradingApi => new((Server ?? tradingHost) + "/");
        public Uri AlpacaDataApi => new((Server ?? "https://data.alpaca.markets") + "/");
        public Uri AlpacaStreamingApi => new(Stream(Server ?? tradingHost) + "/stream");
        public Uri AlpacaDataStreamingApi => new(Stream(Server ?? "https://stream.data.alpaca.markets") + "/v2/iex");
        public Uri AlpacaCryptoStreamingApi => new(Stream(Server ?? "https://stream.data.alpaca.markets") + "/v1beta3/crypto/us");
    }
}

public static class EnvironmentExtensions
{
    public static IAlpacaTradingClient GetAlpacaTradingClient(this IEnvironment environment, SecurityKey key) => new AlpacaTradingClient(environment.AlpacaTradingApi, key);

    public static IAlpacaDataClient GetAlpacaDataClient(this IEnvironment environment, SecurityKey key) => new AlpacaDataClient(environment.AlpacaDataApi, key);

    public static IAlpacaCryptoDataClient GetAlpacaCryptoDataClient(this IEnvironment environment, SecurityKey key) => new AlpacaCryptoDataClient(environment.AlpacaDataApi, key);

    public static IAlpacaOptionsDataClient GetAlpacaOptionsDataClient(this IEnvironment environment, SecurityKey key) => new AlpacaOptionsDataClient(environment.AlpacaDataApi, key);

    public static IAlpacaStreamingClient GetAlpacaStreamingClient(this IEnvironment environment, SecurityKey key) => new AlpacaStreamingClient(environment.AlpacaStreamingApi, key);

    public static IAlpacaDataStreamingClient GetAlpacaDataStreamingClient(this IEnvironment environment, SecurityKey key) => new AlpacaDataStreamingClient(environment.AlpacaDataStreamingApi, key);

    public static IAlpacaCryptoStreamingClient GetAlpacaCryptoStreamingClient(this IEnvironment environment, SecurityKey key) => new AlpacaDataStreamingClient(environment.AlpacaCryptoStreamingApi, key);
}

/// <summary>The server answered a REST request with an error (its HTTP status and the message it gave).</summary>
public sealed class RestClientErrorException : Exception
{
    public RestClientErrorException(int errorCode, string message) : base(message) => ErrorCode = errorCode;

    public int ErrorCode { get; }
}
