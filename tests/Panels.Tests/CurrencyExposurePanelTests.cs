using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Panels.Tests;

public class CurrencyExposurePanelTests
{
    private static void Push(Message message)
        => typeof(Vendor).GetMethod("PushMessage", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(TestMarket.Vendor, [message]);

    [Fact]
    public void Positions_quoted_in_one_currency_are_summed_in_its_row()
    {
        string quoting = "Q" + Guid.NewGuid().ToString("N")[..6];
        foreach (var id in new[] { "A" + quoting, "B" + quoting })
            Push(new MessageSymbol(id) { Name = id, ProductAssetId = id[..1], QuotingCurrencyAssetID = quoting, TickSize = 0.0001, LotSize = 100000, MinLot = 0.01, LotStep = 0.01 });
        // long 1 lot at 1.1 spends 110000 of the quoting currency; short 2 lots at 1.25 brings 250000
        Push(new MessageOpenPosition("A" + quoting) { PositionId = "PA" + quoting, AccountId = PanelsTestVendor.ACCOUNT_ID, Side = Side.Buy, Quantity = 1, OpenPrice = 1.1 });
        Push(new MessageOpenPosition("B" + quoting) { PositionId = "PB" + quoting, AccountId = PanelsTestVendor.ACCOUNT_ID, Side = Side.Sell, Quantity = 2, OpenPrice = 1.25 });

        var panel = TablePanelHost.Open<CurrencyExposurePanel.CurrencyExposurePanel>("CurrencyExposurePanel");
        panel.CurrentAccount = TestMarket.Connection.BusinessObjects.GetAccount(PanelsTestVendor.ACCOUNT_ID);
        panel.OnAsyncTimer();

        var row = Assert.Single(panel.Table.RowsArray, r => r.item.GetCellValue(0).value?.ToString() == quoting);
        Assert.Equal(140000, (double)row.item.GetCellValue(1).value, 6);
    }
}
