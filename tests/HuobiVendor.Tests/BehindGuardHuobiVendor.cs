using HuobiGlobalFullVendor;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiVendor.Tests;

/// <summary>
/// The part's HuobiGlobalVendor behind its integrity guard (its static constructor ends the program on this unsigned
/// build): the composite its advanced-mode Connect builds for the spot market and the coin-margined futures, with the
/// trades and orders histories on, from the same builders, as a vendor the core's connections create.
/// </summary>
internal sealed class BehindGuardHuobiVendor : HuobiTradingConnectors
{
    public const string VENDOR_NAME = "Huobi Global (behind its guard)";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public BehindGuardHuobiVendor() : base(new ConnectionOptions { LoadUserTradesHistory = true, LoadUserOrdersHistory = true },
        new HuobiSpotTradingConnector(new HuobiTradingApiConnection(Settings.SpotURI("HuobiGlobalVendor", "", HuobiFixture.ApiKey, HuobiFixture.Secret)), "VALUE"),
        new HuobiFuturesTradingConnector(new HuobiTradingApifConnection(Settings.FuturesURI("HuobiGlobalVendor", "", HuobiFixture.ApiKey, HuobiFixture.Secret))))
    {
    }

    public static Connection CreateConnection() => Core.Instance.Connections.CreateConnection(
        new ConnectionInfo { Name = $"{VENDOR_NAME} {Guid.NewGuid():N}", VendorName = VENDOR_NAME, Settings = new List<SettingItem>() });
}
