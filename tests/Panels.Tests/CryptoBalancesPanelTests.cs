using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace Panels.Tests;

public class CryptoBalancesPanelTests
{
    private static void Push(Message message)
        => typeof(Vendor).GetMethod("PushMessage", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(TestMarket.Vendor, [message]);

    private static MessageCryptoAssetBalances Balance(string account, string asset, double total, double inBtc, double inUsd)
        => new() { AccountId = account, AssetId = asset, TotalBalance = total, AvailableBalance = total - 0.5, ReservedBalance = 0.5, TotalInBTC = inBtc, TotalInUSD = inUsd };

    [Fact]
    public void A_vendor_balance_message_shows_as_the_asset_row_with_its_totals()
    {
        string account = "CRYPTO-" + Guid.NewGuid().ToString("N")[..6], coin = "C" + Guid.NewGuid().ToString("N")[..6];
        Push(new MessageCryptoAccount { AccountId = account, AccountName = account });
        Push(Balance(account, coin, 2, 0.04, 2400));

        var panel = TablePanelHost.Open<CryptoBalancesPanel.CryptoBalancesPanel>("CryptoBalancesPanel");
        panel.CurrentAccount = TestMarket.Connection.BusinessObjects.GetAccount(account);
        var table = (Table)typeof(CryptoBalancesPanel.CryptoBalancesPanel).GetField("table", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;

        var row = Assert.Single(table.RowsArray).item;
        Assert.Equal(coin, row.GetCellValue(0).value);
        Assert.Equal(1.5, (double)row.GetCellValue(2).value);
        Assert.Equal("2400.00$", row.GetCellValue(8).formatted);

        // the same asset again changes its row (no second one); a new asset adds a row, and the shares follow
        Push(Balance(account, coin, 3, 0.06, 3600));
        Push(Balance(account, "D" + coin, 1, 0.02, 1200));
        Assert.Equal(2, table.RowsArray.Count);
        Assert.Equal(3, (double)row.GetCellValue(1).value);
        Assert.Equal(0.75, (double)row.GetCellValue(9).value);
    }
}
