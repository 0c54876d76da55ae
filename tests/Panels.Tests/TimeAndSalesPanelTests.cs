using TradingPlatform.BusinessLayer;

namespace Panels.Tests;

public class TimeAndSalesPanelTests
{
    // The panel on a symbol lists its trades as they come (newest kept, time/price/size/aggressor per row).
    [Fact]
    public void The_symbols_trades_are_listed_as_they_come()
    {
        var connection = AlertsAndTradesTestVendor.Connect("time and sales");
        try
        {
            var vendor = (AlertsAndTradesTestVendor)connection.Vendor;
            vendor.SendSymbol("TS1", 10);
            var panel = TablePanelHost.Open<TimeAndSalesPanel.TimeAndSalesPanel>("TimeAndSalesPanel");
            panel.CurrentSymbol = connection.BusinessObjects.GetSymbol("TS1");

            vendor.SendLast("TS1", 10.25, 3, AggressorFlag.Buy);
            vendor.SendLast("TS1", 10.24, 5, AggressorFlag.Sell);

            var prices = panel.Table.RowsArray.Select(r => r.item.GetCellValue(2).Item1).ToList();
            Assert.Equal(2, prices.Count);
            Assert.Contains(10.25, prices.Cast<double>());
            Assert.Contains(10.24, prices.Cast<double>());
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // A trade that would merge with one shown before "Clear table" gets a row of its own.
    [Fact]
    public void A_trade_after_clearing_the_table_is_listed()
    {
        var connection = AlertsAndTradesTestVendor.Connect("time and sales clear");
        try
        {
            var vendor = (AlertsAndTradesTestVendor)connection.Vendor;
            vendor.SendSymbol("TS2", 10);
            var panel = TablePanelHost.Open<TimeAndSalesPanel.TimeAndSalesPanel>("TimeAndSalesPanel");
            panel.CurrentSymbol = connection.BusinessObjects.GetSymbol("TS2");
            var time = DateTime.UtcNow;

            vendor.SendLast("TS2", 10.25, 3, AggressorFlag.Buy, time);
            Assert.Single(panel.Table.RowsArray);
            panel.Table.ContextMenuItems.First(i => i.Action?.Method.Name == "OnClearTableItemClick").ExecuteAction();   // "Clear table"
            vendor.SendLast("TS2", 10.25, 5, AggressorFlag.Buy, time);

            Assert.Single(panel.Table.RowsArray);
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
