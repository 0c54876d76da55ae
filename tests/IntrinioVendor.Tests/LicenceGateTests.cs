using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace IntrinioVendor.Tests;

/// <summary>
/// The multi-asset licence gate that vendors call at the start of Connect (003, 035's Quandl/Oanda, 040, 060 do; none
/// of them is in this build, so this vendor calls it the same way). The licence server is not here: its stand-in
/// refuses, so the connection is refused.
/// </summary>
[Collection(IntrinioCollection.Name)]
public sealed class LicenceGateTests
{
    public sealed class MultiAssetGatedVendor : Vendor
    {
        private const string VENDOR_NAME = "Multi-asset gated";

        public static VendorMetaData GetVendorMetaData() => new()
        {
            VendorName = VENDOR_NAME,
            GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(MultiAssetGatedVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
            GetConnectionParameters = () => new List<SettingItem>()
        };

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            CheckLicenceMultiAssetVendor();
            return ConnectionResult.CreateSuccess();
        }
    }

    public LicenceGateTests(IntrinioFixture fixture)
    { }

    [Fact]
    public void ConnectionBehindMultiAssetLicenceIsRefused()
    {
        Assert.False(Core.Instance.Licences.ConnectToAuthServer().Success);
        Assert.Null(Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE"));

        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "Multi-asset gated");
        var connection = Core.Instance.Connections.CreateConnection(info, null);
        var result = connection.Connect();

        Assert.False(result.Success);
        Assert.Contains("multi-asset package", result.Message);
        Assert.Equal(ConnectionState.Disconnected, connection.State);
    }
}
