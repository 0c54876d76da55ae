using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>A broker with a trades history (kept locally, reloadable) and an account with an extra balance field.</summary>
public class TradesTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels trades vendor";
    public const string ACCOUNT_ID = "TRD-ACCOUNT";
    public readonly List<MessageTrade> History = new();
    public int Requests;

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token) => new List<MessageAccount>
    {
        new()
        {
            AccountId = ACCOUNT_ID, AccountName = ACCOUNT_ID, Balance = 2500,
            AccountAdditionalInfo = [new AdditionalInfoItem { Id = "Equity", NameKey = "Equity", GroupInfo = "#10.General", DataType = ComparingType.Double, Value = 2550.5 }]
        }
    };

    public override TradesHistoryMetadata GetTradesMetadata() => new() { AllowLocalStorage = true, AllowReloadFromServer = true };

    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
    {
        Interlocked.Increment(ref this.Requests);
        lock (this.History)
            return this.History.Where(t => t.DateTime >= parameters.From && t.DateTime <= parameters.To).ToList();
    }

    public MessageTrade AddTrade(string id, DateTime time, double grossPnl, double fee)
    {
        var trade = new MessageTrade(TradesMarket.SymbolId)
        {
            TradeId = id, AccountId = ACCOUNT_ID, OrderTypeId = OrderType.Market, Side = Side.Sell, Price = 10, Quantity = 2, DateTime = time,
            GrossPnl = new PnLItem { AssetID = "USD", Value = grossPnl }, Fee = new PnLItem { AssetID = "USD", Value = fee }
        };
        lock (this.History)
            this.History.Add(trade);
        return trade;
    }
}

public static class TradesMarket
{
    public const string SymbolId = "TRD-SYM";

    private static readonly Lazy<Connection> connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Trades tests", VendorName = TradesTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        typeof(Vendor).GetMethod("PushMessage", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(result.Vendor,
            [new MessageSymbol(SymbolId) { Name = SymbolId, TickSize = 0.25, LotSize = 50, LotStep = 1, MinLot = 1, MaxLot = 100 }]);
        return result;
    });

    public static Connection Connection => connection.Value;

    public static TradesTestVendor Vendor => (TradesTestVendor)Connection.Vendor;
}

public class TradesPanelTests
{
    [Fact]
    public void The_trades_of_today_are_listed_with_their_net_PnL()
    {
        var vendor = TradesMarket.Vendor;
        string id = "T" + Guid.NewGuid().ToString("N")[..6];
        vendor.AddTrade(id, DateTime.UtcNow.AddSeconds(-1), 50, -2);
        vendor.AddTrade(id + "-OLD", DateTime.UtcNow.AddDays(-3), 10, -1);

        // the panel's first range is "Today": it loads each connected connection's history
        var panel = TablePanelHost.Open<TradesPanel.TradesPanel>("TradesPanel");
        // Snapshots of the rows: the panel goes on adding the other connections' trades while the test reads.
        Assert.True(SpinWait.SpinUntil(() => panel.Table.RowsArray.ToArray().Any(r => ((Trade)r.item.DataObject).Id == id), 60000));

        var row = Assert.Single(panel.Table.RowsArray.ToArray(), r => ((Trade)r.item.DataObject).Id == id).item;
        Assert.Equal(TradesTestVendor.ACCOUNT_ID, ((Account)row.GetCellValue(0).value).Id);
        Assert.Equal(-2.0, row.GetCellValue(9).value);
        Assert.Equal(48.0, row.GetCellValue(13).value);
        Assert.Equal("48.00 USD", row.GetCellValue(13).formatted);
        Assert.DoesNotContain(panel.Table.RowsArray.ToArray(), r => ((Trade)r.item.DataObject).Id == id + "-OLD");
    }

    [Fact]
    public void The_account_overview_shows_the_balance_and_the_accounts_extra_fields()
    {
        var account = TradesMarket.Connection.BusinessObjects.GetAccount(TradesTestVendor.ACCOUNT_ID);
        var panel = TablePanelHost.Open<AccountOverviewPanel.AccountOverviewPanel>("AccountOverviewPanel");
        // the connection group is restored from the panel's settings, as a saved workspace does
        panel.Settings = [new SettingItemString("CurrentVendorName", TradesTestVendor.VENDOR_NAME)];
        panel.Populate();

        var row = Assert.Single(panel.Table.RowsArray).item;
        Assert.Same(account, row.DataObject);
        Assert.Equal(2500d, row.GetCellValue(3).Item1);
        Assert.Equal(2550.5, row.GetCellValue(8).Item1);
        Assert.Equal("2550.5", row.GetCellValue(8).Item2);
    }

    [Fact]
    public void Yesterday_and_the_last_seven_days_resolve_from_now()
    {
        var time = Core.Instance.TimeUtils;
        var today = time.ConvertFromSelectedTimeZoneToUTC(time.ConvertFromUTCToSelectedTimeZone(DateTime.UtcNow).Date);

        var yesterday = new DateTimeRange(Period.DAY1, Period.DAY1, DateTimeRangeType.RelativeStart);
        Assert.Equal(today.AddDays(-1), yesterday.From);
        Assert.Equal(today, yesterday.To);

        var lastWeek = new DateTimeRange(Period.WEEK1, DateTimeRangeType.RelativeEnd);
        var before = DateTime.UtcNow;
        Assert.InRange(lastWeek.To, before, DateTime.UtcNow.AddSeconds(1));
        Assert.InRange(lastWeek.To - lastWeek.From, TimeSpan.FromDays(7) - TimeSpan.FromSeconds(1), TimeSpan.FromDays(7) + TimeSpan.FromSeconds(1));
    }

    [Fact]
    public void A_period_inside_the_loaded_one_comes_from_the_cache_and_a_forced_reload_asks_the_vendor()
    {
        var connection = TradesMarket.Connection;
        var vendor = TradesMarket.Vendor;
        var to = DateTime.UtcNow.AddYears(-1);
        vendor.AddTrade("C1", to.AddHours(-2), 5, 0);

        Assert.Contains(connection.GetTradesHistory(new() { From = to.AddDays(-1), To = to }), t => t.Id == "C1");
        int requests = vendor.Requests;

        // inside the cached period: no request; the trade added since is not seen until a forced reload
        vendor.AddTrade("C2", to.AddHours(-1), 5, 0);
        Assert.DoesNotContain(connection.GetTradesHistory(new() { From = to.AddHours(-12), To = to }), t => t.Id == "C2");
        Assert.Equal(requests, vendor.Requests);

        Assert.Contains(connection.GetTradesHistory(new() { From = to.AddHours(-12), To = to, ForceReload = true }), t => t.Id == "C2");
        Assert.Equal(requests + 1, vendor.Requests);
    }
}
