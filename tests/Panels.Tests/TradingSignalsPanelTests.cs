using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>Trading signals: published by a connection's vendor, kept by the core while the connection is up,
/// shown by the signals panel, the details screen and the notification center.</summary>
public class TradingSignalsPanelTests
{
    private static Connection Connect()
    {
        _ = TestMarket.Connection; // the core, initialised
        var info = new ConnectionInfo { Name = "Signals " + Guid.NewGuid().ToString("N")[..6], VendorName = PanelsTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var connection = Core.Instance.Connections.CreateConnection(info);
        connection.Connect();
        Assert.True(connection.Connected);
        return connection;
    }

    private static MessageTradingSignal Signal(string id) => new()
    {
        SignalId = id, Ticker = "EURUSD", Side = Side.Buy, OrderTypeBehavior = OrderTypeBehavior.Limit, EntryPrice = 1.1, TargetPrice = 1.12,
        StopPrice = 1.09, Confidence = 0.73, Status = "Active", Source = "Desk", Published = DateTime.UtcNow, ExpiresAt = DateTime.UtcNow.AddHours(1)
    };

    [Fact]
    public void A_published_signal_appears_in_the_panel_and_goes_with_its_connection()
    {
        var connection = Connect();
        var panel = TablePanelHost.Open<TradingSignalsPanel.TradingSignalsPanel>("TradingSignalsPanel");
        try
        {
            NotificationCenterTests.Push(connection.Vendor, Signal("S1"));

            var signal = Assert.Single(Core.Instance.TradingSignals, s => s.Connection == connection);
            var row = Assert.Single(panel.Table.RowsArray, r => r.item.DataObject == signal);
            Assert.Equal("EURUSD", row.item.GetCellValue(0).value);
            Assert.Equal("BUY", row.item.GetCellValue(1).formatted);
            Assert.Equal(0.73, row.item.GetCellValue(5).value);

            // published again under its id: the same signal, new values
            var again = Signal("S1");
            again.Confidence = 0.5;
            NotificationCenterTests.Push(connection.Vendor, again);
            Assert.Same(signal, Assert.Single(Core.Instance.TradingSignals, s => s.Connection == connection));
            Assert.Equal(0.5, signal.Confidence);

            connection.Disconnect();
            Assert.DoesNotContain(Core.Instance.TradingSignals, s => s.Connection == connection);
            Assert.DoesNotContain(panel.Table.RowsArray, r => r.item.DataObject == signal);
        }
        finally
        {
            panel.Dispose();
            connection.Disconnect();
        }
    }

    [Fact]
    public void A_signal_becomes_a_notice_while_its_connection_is_up()
    {
        var connection = Connect();
        var center = NotificationCenterTests.OpenCenter();
        try
        {
            NotificationCenterTests.Push(connection.Vendor, Signal("S2"));

            Assert.Contains("Buy EURUSD Limit @ 1.1", NotificationCenterTests.Shown(center, "title"));
            Assert.Contains("Buy EURUSD entry 1.1 target 1.12 stop 1.09", NotificationCenterTests.Shown(center, "description"));
        }
        finally
        {
            center.Dispose();
            connection.Disconnect();
        }
    }

    [Fact]
    public void Details_screen_shows_the_signal_and_hands_it_to_the_order_entry_callback()
    {
        var connection = Connect();
        try
        {
            NotificationCenterTests.Push(connection.Vendor, Signal("S3"));
            var signal = Core.Instance.TradingSignals.Single(s => s.Connection == connection);
            var opened = new List<TradingSignal>();
            var screen = PanelTests.Open<TradingSignalsPanel.TradingSignalDetailsScreen>("TradingSignalDetailsScreen",
                new PluginParameters("PARAMETER", signal).Add("CALLBACK", new Action<TradingSignal>(opened.Add)));

            Assert.Equal("Signal: BUY - EURUSD", screen.CustomTitle);
            Headless.Raise(screen.Window.Browser, "openOetext");
            Assert.Same(signal, Assert.Single(opened));
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
