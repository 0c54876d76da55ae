using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Triggers;

namespace PresentationLayer.Tests;

/// <summary>The ladder's model base and aggregation triggers.</summary>
public class LadderTests
{
    [Fact]
    public void LadderModelOnAVendorSymbolAllowsTheImpliedBookButNoTradingWithoutAccount()
    {
        var symbol = TestMarket.AddSymbol("LAD");
        var model = new Level2ModelBase();
        Symbol changed = null;
        model.IsSymbolChanged = s => changed = s;

        model.Symbol = symbol;

        Assert.Same(symbol, changed);
        Assert.True(model.SupportImpliedBook); // the vendor sets no rule against it
        Assert.False(model.IsTradingAllowed); // no account chosen
    }

    [Fact]
    public void LadderModelSettingsKeepMouseLockAndKeyboardTrading()
    {
        var model = new Level2ModelBase { IsMouseTradingLocked = true, IsKeyBoardTradingActive = true };
        var settings = model.Settings;

        var restored = new Level2ModelBase { Settings = settings };

        Assert.True(restored.IsMouseTradingLocked);
        Assert.True(restored.IsKeyBoardTradingActive);
    }

    [Fact]
    public void TradesCountTriggerFiresOnEveryNthTrade()
    {
        var type = typeof(IAggregationTrigger).Assembly.GetType("TradingPlatform.PresentationLayer.Renderers.LadderView.Triggers.TradesCountTrigger");
        var trigger = (IAggregationTrigger)Activator.CreateInstance(type, true);
        var settings = ((ICustomizable)trigger).Settings;
        ((SettingItemInteger)settings[0]).Value = 3;
        ((ICustomizable)trigger).Settings = settings;
        int fired = 0;
        trigger.Triggered += _ => fired++;

        for (int i = 0; i < 7; i++)
            trigger.Process(new Last("X", 1, 1, DateTime.UtcNow));

        Assert.Equal(2, fired); // on the 3rd and 6th trade
    }

    // A value the formatter can't round (infinite, or past the decimal's range) gives the text NaN gives.
    [Fact]
    public void Values_out_of_range_format_as_NaN_does()
    {
        var formatter = new TradingPlatform.PresentationLayer.Plugins.FormattedValueProvider();

        string empty = formatter.FormatValue(double.NaN);

        Assert.Equal(empty, formatter.FormatValue(double.PositiveInfinity));
        Assert.Equal(empty, formatter.FormatValue(-1e30));
        Assert.Equal("1.5", formatter.FormatValue(1.5));
    }
}
