using TradingPlatform.BusinessLayer;

namespace GateIOVendor.Tests;

[Collection(GateIOCollection.Name)]
public sealed class BalanceCalculatorTests
{
    private readonly GateIOFixture fixture;

    public BalanceCalculatorTests(GateIOFixture fixture) => this.fixture = fixture;

    private readonly SettingItem[] form = { new SettingItemDouble("Quantity"), new SettingItemDouble("Total"), new SettingItemDouble("Balance percent") };

    private PlaceOrderRequestParameters Order(Side side, double quantity) => new()
    {
        Symbol = fixture.Private.BusinessObjects.GetSymbol("ETH_USDT"), Account = fixture.SpotAccount, Side = side, OrderTypeId = OrderType.Limit, Price = 30, Quantity = quantity
    };

    /// <summary>The order entry's calculator of an ETH_USDT form (its order type's factory: the vendor), the account holding 2 ETH.</summary>
    private IBalanceCalculator Calculator()
    {
        fixture.Server.SetSpotAccount("ETH", 2);
        fixture.WaitFor(() => fixture.SpotAccount.TryGetAssetBalances("ETH", out var eth) && eth.AvailableBalance == 2, "the ETH balance");
        var calculator = fixture.Private.OrderTypes.First().BalanceCalculatorFactory.Invoke(fixture.Private.BusinessObjects.GetSymbol("ETH_USDT"), fixture.SpotAccount);
        Assert.Equal("GateIOBalanceCalculator", calculator?.GetType().Name);
        calculator.Populate(form, Order(Side.Buy, 3));
        return calculator;
    }

    // Job: the order entry's balance calculator (the vendor's GateIOBalanceCalculator): a form turned to sell reads the
    // ETH balance, and its slider shows the order's share of it: 0.5 of 2 ETH = 25 %.
    [Fact]
    public void SideTurnedToSell_SliderShowsTheOrdersShareOfTheProductBalance()
    {
        using var calculator = Calculator();
        calculator.OnOrderSettingChanged("Side", Order(Side.Sell, 0.5));
        Assert.Equal(25d, form.GetItemByName("Balance percent").Value);
    }

    // Fault: the sell slider's share of the product balance is the quantity (it was then taken as a total and divided
    // by the price): 40 % of 2 ETH sells 0.8 ETH, 24 USDT at 30.
    [Fact]
    public void SellSliderAt40Percent_Sells40PercentOfTheProductBalance()
    {
        using var calculator = Calculator();
        calculator.OnOrderSettingChanged("Side", Order(Side.Sell, 0.5));
        form.GetItemByName("Balance percent").Value = 40d;
        calculator.OnOrderSettingChanged("Balance percent", Order(Side.Sell, 0.5));
        Assert.Equal(0.8, (double)form.GetItemByName("Quantity").Value, 9);
        Assert.Equal(24, (double)form.GetItemByName("Total").Value, 9);
    }
}
