using BinanceAPI.Clients;
using BinanceAPI.Converters;
using BinanceAPI.QueryParams;
using Newtonsoft.Json;
using Xunit;

// The limiter's clock and the query timestamp source are process-wide statics.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BinanceAPI.Tests;

internal static class TestSetup
{
    public const string ApiKey = "test-api-key";
    public const string SecretKey = "test-secret-key";

    static TestSetup()
    {
        // What the vendor sets in its static constructor: signed calls carry the current time.
        BinanceQueryParams.GetTimestampFunc = () => DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
    }

    public static void Init() { }

    /// <summary>
    /// The reading settings a caller hands to the clients and adapters: the part's converters, the
    /// aggregated-trade one before the trade one (it is a subclass).
    /// </summary>
    public static JsonSerializerSettings SerializerSettings { get; } = new()
    {
        Converters =
        {
            new BinanceAggregatedTradeJsonConverter(),
            new BinanceTradeJsonConverter(),
            new BinanceAccountBalanceJsonConverter(),
            new BinanceBarJsonConverter(),
            new BinanceCancelAllOrdersResultConverter(),
            new BinanceExecutionJsonConverter(),
            new BinanceOrderJsonConverter(),
            new BinanceOrderBookJsonConverter(),
            new BinanceOrderBookTickerJsonConverter(),
            new BinancePositionJsonConverter(),
            new BinancePremiumIndexJsonConverter(),
            new BinanceTickerJsonConverter(),
        }
    };

    public static BinanceClientConfig Config(string baseAddress, string secretKey = SecretKey) => new()
    {
        BaseRestEndpoint = baseAddress,
        ApiKey = ApiKey,
        SecretKey = secretKey,
        UtcDateTimeFunc = () => DateTime.UtcNow,
        SerializerSettings = SerializerSettings,
    };
}
