using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Panels.Tests;

public class OrdersHistoryPanelTests
{
    [Fact]
    public void A_filled_order_from_the_core_is_listed_with_its_fill()
    {
        var symbol = TestMarket.AddSymbol("USDJPY", 150.10, 150.12);
        var panel = TablePanelHost.Open<OrdersHistoryPanel.OrdersHistoryPanel>("OrdersHistoryPanel");
        // the panel's first load ("Today", from each connected connection) clears the grid: let it finish
        SpinWait.SpinUntil(() => panel.Table.SuspendDrawing, 500);
        Assert.True(SpinWait.SpinUntil(() => !panel.Table.SuspendDrawing, 60000));

        // the vendor reports a filled order; the core raises it as order history
        typeof(Vendor).GetMethod("PushMessage", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(TestMarket.Vendor, [
            new MessageOrderHistory(symbol.Id)
            {
                OrderId = "H1", AccountId = PanelsTestVendor.ACCOUNT_ID, OrderTypeId = OrderType.Market, Side = Side.Sell, TotalQuantity = 2,
                FilledQuantity = 2, AverageFillPrice = 150.10525, Status = OrderStatus.Filled, LastUpdateTime = DateTime.UtcNow
            }]);

        var item = Assert.Single(panel.Table.RowsArray, r => ((OrderHistory)r.item.DataObject).Id == "H1").item;
        Assert.Equal(OrderStatus.Filled, item.GetCellValue(12).value);
        Assert.Equal(-2.0, item.GetCellValue(8).value);
        Assert.Equal("150.10525", item.GetCellValue(21).formatted);
    }
}
