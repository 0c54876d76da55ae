using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BybitVendor.Tests;

/// <summary>
/// The order entry's balance calculators, as it gets them: from the listed order type's factory (the connection's vendor).
/// </summary>
[Collection(BybitCollection.Name)]
public sealed class BalanceCalculatorTests(BybitFixture fixture)
{
    private readonly SettingItem[] form = { new SettingItemDouble("Quantity"), new SettingItemDouble("Total"), new SettingItemDouble("Balance percent") };

    /// <summary>The calculator of the symbol's order form, populated with a limit order, its balance percent then set to 50.</summary>
    private MultiAssetBalanceCalculator HalfOfTheBalance(string symbolId, Side side, double price, out PlaceOrderRequestParameters order)
    {
        var symbol = fixture.Connection.BusinessObjects.GetSymbol(symbolId);
        var account = fixture.Connection.BusinessObjects.Accounts.Single();
        var limit = symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).Single(t => t.Behavior == OrderTypeBehavior.Limit);
        var calculator = Assert.IsAssignableFrom<MultiAssetBalanceCalculator>(limit.BalanceCalculatorFactory.Invoke(symbol, account));
        order = new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = side, OrderTypeId = limit.Id, Price = price, Quantity = 0.1 };
        calculator.Populate(form, order);
        form.GetItemByName("Balance percent").Value = 50d;
        calculator.OnOrderSettingChanged("Balance percent", order);
        return calculator;
    }

    // spot calculator: selling at 30000, 50% of the 2 BTC the wallet holds is 1 BTC, a total of 30000 USDT (in the form too)
    [Fact]
    public void SpotCalculator_HalfTheBalance_SellsHalfTheBtc()
    {
        using var calculator = HalfOfTheBalance("BTCUSDT_SPOT", Side.Sell, 30000, out _);
        Assert.Equal((1d, 30000d), (calculator.Quantity, calculator.Total));
        Assert.Equal((1d, 30000d), ((double)form.GetItemByName("Quantity").Value, (double)form.GetItemByName("Total").Value));
    }

    // side branch: a form turned from sell to buy spends the USDT balance: 50% of 1019 USDT at 100 buys 5.095 BTC
    [Fact]
    public void SpotCalculator_SideTurnedToBuy_SpendsTheQuoteBalance()
    {
        using var calculator = HalfOfTheBalance("BTCUSDT_SPOT", Side.Sell, 100, out var order);
        order.Side = Side.Buy;
        calculator.OnOrderSettingChanged("Side", order);
        calculator.OnOrderSettingChanged("Balance percent", order);
        Assert.Equal(5.095, calculator.Quantity, 9);
        Assert.Equal(509.5, calculator.Total, 9);
    }

    // linear margin calculator: 1019 USDT at leverage 10 (the exchange's flat position) and taker fee 0.001 buys at most
    // 1019 / (100/10 + 100*0.001 + 100*(1-1/10)*0.001) = 100 contracts at 100; 50% is 50, a total of 5000 USDT. The
    // vendor's margin info of that order: margin 500 + fee to open 5 + fee to close at the bankruptcy price 90 4.5 = 509.5
    [Fact]
    public void LinearCalculator_HalfTheBalance_HalfTheLeveragedSize()
    {
        using var calculator = HalfOfTheBalance("BTCUSDT_SWAP", Side.Buy, 100, out var order);
        Assert.Equal((50d, 5000d), (calculator.Quantity, calculator.Total));

        var usdt = order.Symbol.QuotingCurrency;
        var info = order.Symbol.GetMarginInfo(order).Items.Select(i => (string)i.Value).ToArray();
        Assert.Equal(new[] { 509.5, 1019, 500, 5, 90, 4.5 }.Select(v => $"{usdt.FormatPrice(v)} {usdt.Name}"), info.Take(6));
        Assert.Equal("x10", info[6]);
    }
}
