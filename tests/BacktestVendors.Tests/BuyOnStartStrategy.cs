using TradingPlatform.BusinessLayer;

namespace BacktestVendors.Tests;

/// <summary>
/// A strategy for the backtest console (it finds it in this assembly of its folder): on start it buys its quantity at market
/// on the symbol and account the console gives it.
/// </summary>
public sealed class BuyOnStartStrategy : Strategy
{
    public BuyOnStartStrategy()
    {
        this.Settings = new List<SettingItem> { new SettingItemSymbol("Symbol"), new SettingItemAccount("Account"), new SettingItemInteger("Quantity", 1) };
    }

    protected override void OnRun()
    {
        var symbol = this.Settings.GetItemByName("Symbol")?.Value as Symbol;
        var account = this.Settings.GetItemByName("Account")?.Value as Account;
        var result = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = TradingEmulator.DataChangeUtilities.낷(), Quantity = (int)this.Settings.GetItemByName("Quantity").Value, TimeInForce = TimeInForce.GTC
        });
        this.Log($"Buy {symbol}: {result.Status} {result.Message}");
    }
}
