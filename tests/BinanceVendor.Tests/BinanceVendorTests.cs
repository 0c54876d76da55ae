using TradingPlatform.BusinessLayer;

namespace BinanceVendor.Tests;

/// <summary>
/// The vendor's names are hidden strings (not decoded here): its vendor name and connection ids are the markers the
/// missing string table gives, e.g. "{냇}".
/// </summary>
public class BinanceVendorTests
{
    private const string VendorName = "{냇}";

    private static List<ConnectionInfo> BinanceConnections()
    {
        Core.Instance.Initialize();
        return Core.Instance.Connections.ConnectionsInfo.Where(i => i.VendorName == VendorName).ToList();
    }

    [Fact]
    public void Core_lists_the_five_connection_profiles_with_their_settings()
    {
        var infos = BinanceConnections();

        Assert.Equal(new[] { "{넁}", "{냠}", "{냩}", "{낫}", "{낛}" }, infos.Select(i => i.Name).ToArray());

        // The minimal profile has no connection selector group; the others start with it.
        var minimal = infos.Single(i => i.Name == "{냠}");
        Assert.Equal(new[] { "{넑}" }, minimal.Settings.Select(s => s.Name).ToArray());

        // The trading profile: SL/TP trigger price defaults to its first item (value 2) and the open interest period
        // is shown only for the two modes that use it.
        var trading = infos.Single(i => i.Name == "{낫}");
        var general = (SettingItemGroup)trading.Settings.Single(s => s.Name == "{넑}");
        var items = (IList<SettingItem>)general.Value;
        var trigger = (SettingItemSelectorLocalized)items.Single(s => s.Name == "{넇}");
        Assert.Equal(2, ((SelectItem)trigger.Value).Value);
        var period = items.Single(s => s.Name == "{냔}");
        Assert.IsType<SettingItemRelationVisibility>(period.Relation);
    }
}
