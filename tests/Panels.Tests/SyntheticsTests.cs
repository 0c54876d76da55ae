using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace Panels.Tests;

public class SyntheticsTests
{
    private static object Field(object owner, string name)
        => owner.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public)!.GetValue(owner);

    [Fact]
    public void Synthetics_screen_makes_a_two_leg_synthetic_whose_save_the_licence_refuses_and_lists_core_synthetics()
    {
        var a = TestMarket.AddSymbol("SYA", 10, 11);
        var b = TestMarket.AddSymbol("SYB", 3, 4);
        var panel = PanelTests.Open<SyntheticsScreenPlugin.SyntheticsScreenPlugin>("SyntheticsScreenPlugin");
        var browser = panel.Window.Browser;

        Headless.Raise(browser, "createtext");
        var controllers = (System.Collections.IDictionary)Field(panel, "synteticsListControllers");
        var item = controllers.Values.Cast<object>().Single();
        var synthetic = (Synthetic)item.GetType().GetProperty("Synthetic")!.GetValue(item);
        Headless.Raise(browser, ((ViewController)item).ElementId + ":addLegtext");
        var legs = ((System.Collections.IDictionary)Field(item, "legControllers")).Values.Cast<object>().ToList();
        Assert.Equal(2, legs.Count);
        ((SymbolLookupViewController)Field(legs[0], "symbolLookup")).SelectedSymbol = a;
        ((SymbolLookupViewController)Field(legs[1], "symbolLookup")).SelectedSymbol = b;

        // Save: the licence stand-in grants no package, so the screen refuses to add it to the core
        Headless.Raise(browser, ((ViewController)item).ElementId + ":accepttext");
        Assert.DoesNotContain(synthetic, Core.Instance.Synthetics);
        Assert.Empty(synthetic.Items);

        // a two-leg synthetic the core gets (as 037's settings load gives it) is listed by the screen with its legs
        var held = new Synthetic("AB" + Guid.NewGuid().ToString("N")[..6]);
        held.Reinitialize(new List<SyntheticItem> { new() { Symbol = a }, new() { Symbol = b } });
        Core.Instance.AddSynthetic(held);
        try
        {
            Assert.Contains(held, Core.Instance.Synthetics);
            var shown = controllers.Values.Cast<object>().Single(c => c.GetType().GetProperty("Synthetic")!.GetValue(c) == held);
            Assert.Equal(2, ((System.Collections.IDictionary)Field(shown, "legControllers")).Count);
        }
        finally
        {
            Core.Instance.RemoveSynthetic(held);
        }
        Assert.DoesNotContain(held, Core.Instance.Synthetics);
    }

    [Fact]
    public void A_legs_quote_makes_the_synthetics_price_by_coefficients_and_trade_ratios()
    {
        var a = TestMarket.AddSymbol("SQA", 10, 11);
        var b = TestMarket.AddSymbol("SQB", 3, 4);
        var synthetic = new Synthetic("spread", SyntheticPriceModifierType.Addition);
        synthetic.Reinitialize(new List<SyntheticItem>
        {
            new() { Symbol = a, Coefficient = 1, TradeRatio = 2 },
            new() { Symbol = b, Coefficient = -1, TradeRatio = 1 },
        });
        // bid: 2 × A's bid − B's ask; ask: 2 × A's ask − B's bid
        Assert.Equal(2 * 10 - 4, synthetic.Bid);
        Assert.Equal(2 * 11 - 3, synthetic.Ask);

        Quote seen = null;
        synthetic.NewQuote += (s, q) => seen = q;
        TestMarket.Vendor.AddSymbol(a.Id, 12, 13);

        Assert.NotNull(seen);
        Assert.Equal(2 * 12 - 4, synthetic.Bid);
        Assert.Equal(2 * 13 - 3, synthetic.Ask);

        synthetic.PriceModifierType = SyntheticPriceModifierType.Multiplication;
        TestMarket.Vendor.AddSymbol(b.Id, 5, 6);
        Assert.Equal((2 * 12) * (-1 * 6), synthetic.Bid);
    }
}
