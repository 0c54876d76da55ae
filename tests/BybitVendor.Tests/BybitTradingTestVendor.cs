using BybitV5API.Trading;
using BybitV5API.Utils;
using BybitV5Vendor;
using BybitResources = BybitV5Vendor.Resources;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.DataLayer.ExternalMarketDataVendor;

namespace BybitVendor.Tests;

/// <summary>
/// The vendor's trading implementation (BybitTradingVendor, to which BybitVendor hands a "local" connection) as the vendor of the
/// tests' connections; BybitVendor itself ends the process at its guard. Made as BybitVendor.Connect makes it for a
/// local connection in the real environment with the default choices (auto interval, classic product), spot and
/// linear only; the key, the secret and the server's addresses come from the connection's settings.
/// </summary>
internal sealed class BybitTradingTestVendor : BybitV5Trading.BybitTradingVendor
{
    public const string Name = "Bybit V5 (trading implementation)";

    private readonly BybitClientSettings settings;

    public BybitTradingTestVendor()
        : this(new BybitClientSettings(BybitResources.auto, BybitResources.classic, BybitResources.classic, BybitResources.auto, false, false, string.Empty)
        {
            UseSpot = true,
            UseLinear = true
        })
    {
    }

    private BybitTradingTestVendor(BybitClientSettings settings)
        : base(new BybitTradingClient(settings), new ExternalMarketDataVendor
        {
            MaxNativeTicksLoadingPeriod = TimeSpan.FromHours(1),
            AllowCalculateQuoteAssetVolumePredicate = symbol => symbol.EndsWith("USDT")
        }, BybitResources.VendorName)
    {
        this.settings = settings;
    }

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = Name };

    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        var values = connectRequestParameters.ConnectionSettings;
        settings.ApiKey = values.GetValueOrDefault(string.Empty, new[] { BybitResources.connection, BybitResources.apiKey });
        settings.SecretKey = values.GetValueOrDefault(string.Empty, new[] { BybitResources.connection, BybitResources.secretKey });
        settings.Rest = settings.ServerTimeRest = values.GetValueOrDefault(string.Empty, new[] { BybitResources.connection, BybitV5Consts.RestUrlName });
        var ws = values.GetValueOrDefault(string.Empty, new[] { BybitResources.connection, BybitV5Consts.WsUrlName }).TrimEnd('/');
        settings.SpotWss = ws + "/v5/public/spot";
        settings.PerpetualWss = ws + "/v5/public/linear";
        settings.PrivateWss = ws + "/v5/private";
        settings.TradingWss = ws + "/v5/trade";
        return base.Connect(connectRequestParameters);
    }
}
