using TradingPlatform.BusinessLayer;

namespace FXCMVendor.Tests;

/// <summary>The part's order types: their extra fields and the confirmation texts built from them.</summary>
public sealed class OrderTypeTests
{
    private static PlaceOrderRequestParameters Request(params SettingItem[] extra) => new()
    {
        Symbol = OrderFormVendor.Symbol,
        Account = OrderFormVendor.Account,
        Side = Side.Buy,
        Quantity = 2,
        Price = 1.1,
        TriggerPrice = 1.105,
        TimeInForce = TimeInForce.GTC,
        AdditionalParameters = extra.ToList(),
    };

    [Fact]
    public void RangeOrder_ConfirmationShowsRangeAndTriggerPrice()
    {
        var text = new FXCMRangeOrderType(TimeInForce.GTC).GetConfirmMessage(Request(new SettingItemDouble("Range", 2.5)), new FormatSettings());

        Assert.StartsWith("Buy FXCM Range GTC 2, Range: 2.5 EUR/USD, Trigger Price: 1.10500", text);
        Assert.EndsWith(", A1", text);
    }

    [Fact]
    public void RangeOrder_ItsOwnFormsRangeField_IsNotFoundByTheConfirmation()
    {
        var type = new FXCMRangeOrderType(TimeInForce.GTC);
        var settings = type.GetOrderSettings(Request(), new FormatSettings());
        // The field comes from the part's Common.AddRangeSetting, named by the hidden string table (a marker here),
        // while the confirmations look for "Range": the form's own value never shows, the stop text is used.
        var range = Assert.IsType<SettingItemDouble>(settings.Last());
        Assert.Equal("{낒낺}", range.Name);
        Assert.Equal(0.1, range.Minimum);

        var text = type.GetConfirmMessage(Request(settings.ToArray()), new FormatSettings());
        Assert.DoesNotContain("Range:", text);
    }

    [Fact]
    public void RangeTrailingStop_NeedsBothFields_ElseTheRangeText()
    {
        var type = new FXCMRangeTrailingStopOrderType(TimeInForce.GTC);
        var both = type.GetConfirmMessage(Request(new SettingItemDouble("Range", 1.5), new SettingItemInteger("Trailing Steps", 3)), new FormatSettings());
        var rangeOnly = type.GetConfirmMessage(Request(new SettingItemDouble("Range", 1.5)), new FormatSettings());

        Assert.Contains("Range: 1.5 Trailing Steps: 3 EUR/USD, Trigger Price: 1.10500", both);
        Assert.Contains("FXCM Range Trailing Stop GTC 2, Range: 1.5 EUR/USD, Trigger Price", rangeOnly);
    }

    [Fact]
    public void TrailingLimit_FormAddsTrailingSteps_ConfirmationShowsThemWithThePrice()
    {
        var type = new FXCMTrailingLimitOrderType(TimeInForce.GTC);
        var steps = Assert.IsType<SettingItemInteger>(type.GetOrderSettings(Request(), new FormatSettings()).Last());
        Assert.Equal(("Trailing Steps", 1), (steps.Name, (int)steps.Value));

        steps.Value = 4;
        var text = type.GetConfirmMessage(Request(steps), new FormatSettings());
        Assert.Contains("Trailing Steps: 4 EUR/USD, Price: 1.10000", text);
    }

    [Fact]
    public void MarketRange_PlaceTextLeavesOutAMissingAccount()
    {
        var request = Request(new SettingItemDouble("Range", 3.0));
        request.Account = null;
        var text = new FXCMMarketRangeOrderType(TimeInForce.GTC).GetConfirmMessage(request, new FormatSettings());

        Assert.StartsWith("Buy FXCM Market Range GTC 2, Range: 3 EUR/USD", text);
        Assert.False(text.TrimEnd().EndsWith(","), text);
    }
}
