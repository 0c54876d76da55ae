using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Xunit;
namespace SelmeRenVendor.Tests;
public class DebugTmp : IClassFixture<SelmeRenServiceFixture>
{
    public DebugTmp(SelmeRenServiceFixture f) { }
    [Fact]
    public void Dump()
    {
        Core.Instance.Initialize();
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorAssembly == typeof(global::SelmeRenVendor.SelmeRenVendor).Assembly);
        var connection = Core.Instance.Connections.CreateConnection(info, null);
        var login = (IList<SettingItem>)connection.Settings.OfType<SettingItemGroup>().Single().Value;
        login.Single(s => s.Name == Vendor.LOGIN_PARAMETER_USER).Value = SelmeRenServiceFixture.User;
        login.Single(s => s.Name == Vendor.LOGIN_PARAMETER_PASSWORD).Value = new PasswordHolder("x");
        login.OfType<SettingItemPassword>().Single(s => s.Name != Vendor.LOGIN_PARAMETER_PASSWORD).Value = new PasswordHolder(SelmeRenServiceFixture.Wmid);
        var v = new global::SelmeRenVendor.SelmeRenVendor();
        try { var r = v.Connect(new ConnectRequestParameters { ConnectionSettings = connection.Settings }); Assert.Fail(r.Message); }
        catch (Exception e) { Assert.Fail(e.ToString()); }
    }
}
