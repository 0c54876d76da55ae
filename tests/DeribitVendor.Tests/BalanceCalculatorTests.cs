using TradingPlatform.BusinessLayer;

namespace DeribitVendor.Tests;

/// <summary>The order entry's balance calculator as the connection hands it out (its order types' factory: the vendor).</summary>
[Collection(DeribitCollection.Name)]
public sealed class BalanceCalculatorTests(DeribitFixture fixture)
{
    // balance calculator: a USD-quoted contract is sized in USD on the BTC balance: 50% of the account's available BTC
    // at 40000 is that BTC x 40000 USD of contracts, its total the BTC itself (the form's quantity in USD)
    [Fact]
    public void HalfTheBtcBalance_BuysThatValueOfUsdContracts()
    {
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("BTC-PERPETUAL");
        var account = (CryptoAccount)fixture.Connection.BusinessObjects.Accounts.Single();
        fixture.WaitFor(() => account.TryGetAssetBalances("BTC", out var b) && b.AvailableBalance == (double)fixture.Server.Balance("BTC"), "the balance");
        account.TryGetAssetBalances("BTC", out var btc);
        var form = new SettingItem[] { new SettingItemDouble("Quantity"), new SettingItemDouble("Total"), new SettingItemDouble("Balance percent", 50) };
        var order = new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 40000, Quantity = 10 };

        using var calculator = fixture.Connection.OrderTypes.First(t => t.Id == OrderType.Limit).BalanceCalculatorFactory.Invoke(symbol, account);
        calculator.Populate(form, order);
        calculator.OnOrderSettingChanged("Balance percent", order);

        var figures = Assert.IsAssignableFrom<MultiAssetBalanceCalculator>(calculator);
        Assert.Equal(btc.AvailableBalance / 2 * 40000, figures.Quantity, 6);
        Assert.Equal(btc.AvailableBalance / 2, figures.Total, 9);
        Assert.Equal("USD", ((SettingItemDouble)form[0]).Dimension);
    }
}
