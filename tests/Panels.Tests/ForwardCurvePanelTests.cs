using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using ForwardCurvePanel.BusinessObjects;

namespace Panels.Tests;

/// <summary>A futures market for the forward curve: root "CL" with three contracts by expiry and their last prices.</summary>
public class ForwardCurveTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels forward curve test vendor";
    public static readonly DateTime Now = DateTime.UtcNow.Date;
    public static readonly (string Id, DateTime Expiry, double Last)[] Contracts =
        [("CLZ", Now.AddMonths(1), 71.5), ("CLF", Now.AddMonths(2), 72.25), ("CLG", Now.AddMonths(3), 70.75)];

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters request)
        => Contracts.Where(_ => request.Root == "CL").Select(c => (MessageSymbolInfo)Message(c.Id, c.Expiry)).ToList();

    internal static MessageSymbol Message(string id, DateTime expiry) => new(id)
    {
        Name = id, TickSize = 0.01, SymbolType = SymbolType.Futures, Root = "CL", ExpirationDate = expiry,
        FutureContractType = FutureContractType.Active, HistoryType = HistoryType.Last,
    };

    public static Connection Connect()
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "forward curve", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        var vendor = (ForwardCurveTestVendor)connection.Vendor;
        foreach (var c in Contracts)
        {
            vendor.PushMessage(Message(c.Id, c.Expiry));
            vendor.PushMessage(new Last(c.Id, c.Last, 1, DateTime.UtcNow));
        }
        return connection;
    }
}

public class ForwardCurvePanelTests
{
    // The panel on a root (as a workspace restores it) loads the root's contracts from the connection, on its timer, and
    // holds their last prices in expiry order (the points of its curve). The panel's set-up of its chart, tab bar and table
    // rows is in no file (see the report), so the test reads the curve's data behind them.
    [Fact]
    public void The_roots_contracts_are_loaded_by_expiry_at_their_last_prices()
    {
        var connection = ForwardCurveTestVendor.Connect();
        try
        {
            var panel = TablePanelHost.Open<ForwardCurvePanel.ForwardCurvePanel>("ForwardCurvePanel");
            panel.Settings = new List<SettingItem>
            {
                new SettingItemGroup("roots", new List<SettingItem>
                {
                    new SettingItemGroup("rootsProps", new List<SettingItem>
                    {
                        new SettingItemString("Root", "CL"), new SettingItemString("ExchangeID", null),
                        new SettingItemString("ConnectionID", connection.Id), new SettingItemBoolean("ShowFairPrice", false),
                        new SettingItemSymbol("CustomSpotSymbol", null),
                    }),
                }),
            };
            var data = (ForwardCurveData)typeof(ForwardCurvePanel.ForwardCurvePanel)
                .GetField("forwardCurveData", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;
            var root = Assert.Single(data.Roots);

            for (int i = 0; i < 100 && (root.ExpDates.Count < 3 || root.IsReloading); i++)
            {
                panel.OnAsyncTimer();
                Thread.Sleep(50);
            }

            Assert.Equal(ForwardCurveTestVendor.Contracts.OrderBy(c => c.Expiry).Select(c => (c.Id, c.Last)),
                root.ExpDates.Select(d => (d.Symbol.Id, d.Price)));
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
