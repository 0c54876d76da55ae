using System.Reflection;
using OptionAnalyticsPanel.Business;
using OptionAnalyticsPanel.InnerRenderers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>The option analytics main panel: opened by the host on an option of the options test vendor.</summary>
public class OptionAnalyticsMainPanelTests
{
    private static Symbol Call100 => Core.Instance.GetStrikes(Core.Instance.GetOptionSeries(OptionsMarket.Underlier).Single())
        .Single(s => s.StrikePrice == 100 && s.OptionType == OptionType.Call);

    private static OptionAnalyticsPanel.OptionAnalyticsPanel OpenPanel()
    {
        // the grid's fonts, as the desk test has them (a table panel opened first)
        TablePanelHost.Open<OptionAnalyticsPanel.AdditionalScreens.OptionAnalyticsPositionsPanel>("OptionAnalyticsPositionsPanel").Dispose();
        lock (Headless.Settings)
            Headless.Settings["EnableRTD"] = false;
        return TablePanelHost.Open<OptionAnalyticsPanel.OptionAnalyticsPanel>("OptionAnalyticsPanel",
        new PluginParameters { { PluginSettingsPredefinedKeys.SymbolParameter, Call100 }, { PluginSettingsPredefinedKeys.AccountParameter, OptionsMarket.Account } });
    }

    [Fact]
    public void The_main_panel_refuses_an_option_contract_and_loads_the_chain_of_its_underlier()
    {
        var panel = OpenPanel();
        Assert.NotEqual(Call100, panel.CurrentSymbol); // the panel needs an underlier
        panel.CurrentSymbol = Call100;
        Assert.NotEqual(Call100, panel.CurrentSymbol);

        panel.CurrentSymbol = OptionsMarket.Underlier;
        Assert.Equal(OptionsMarket.Underlier, panel.CurrentSymbol);
        var field = typeof(OptionAnalyticsPanel.OptionAnalyticsPanel).GetField("serriesForCurrentSymbol", BindingFlags.NonPublic | BindingFlags.Instance)!;
        for (int i = 0; i < 1200 && field.GetValue(panel) == null; i++)
            Thread.Sleep(50);
        var serie = Assert.Single((IList<OptionSerie>)field.GetValue(panel)!);
        Assert.Equal(OptionsTestVendor.Expiration, serie.ExpirationDate);
    }

    [Fact]
    public void The_analyzer_computes_the_PnL_of_a_bought_call_at_expiry_and_before()
    {
        var processor = OptionsMarket.Processor();
        var limit = OptionsMarket.Connection.OrderTypes.First(t => t.Behavior == OrderTypeBehavior.Limit);
        processor.ProcessPaper(new PaperModifyRequest { Symbol = Call100, Account = OptionsMarket.Account, Side = Side.Buy, Quantity = 1, Price = 3.4, OrderTypeId = limit.Id });
        var positions = new List<PositionContainer> { new(processor.PaperManager.Requests.Single()) };
        var calculate = typeof(AnalyticsRenderer).GetMethod("CalculatePnL", BindingFlags.NonPublic | BindingFlags.Static)!;
        (double intrinsic, double pnl) PnL(double price, double daysShift)
        {
            var args = new object[] { processor.PricingModel, positions, price, daysShift, 0d, 0.05, OptionPriceType.MiddlePrice, 0d, 0d };
            calculate.Invoke(null, args);
            return ((double)args[7], (double)args[8]);
        }

        // at expiry (the what-if shift reaches the days left) the curve is the intrinsic value less the premium paid
        Assert.Equal(6.6, PnL(110, 400).pnl, 6);
        Assert.Equal(-3.4, PnL(90, 400).pnl, 6);
        // before: the model's value at the leg's own volatility less the premium
        var model = new BlackScholesPriceModel();
        double iv = model.IV(Call100.ExpirationDate, 100, OptionType.Call, 3.4, 100, OptionPriceType.MiddlePrice, 0.05);
        var (intrinsic, now) = PnL(110, 0);
        Assert.Equal(6.6, intrinsic, 6);
        Assert.Equal(model.TheorPrice(Call100.ExpirationDate, 100, OptionType.Call, 110, iv, 0.05, 0) - 3.4, now, 6);
        Assert.True(now > intrinsic);
    }

    [Fact]
    public void The_analyzer_prices_a_bought_market_call_at_the_ask()
    {
        var processor = OptionsMarket.Processor();
        var market = OptionsMarket.Connection.OrderTypes.First(t => t.Behavior == OrderTypeBehavior.Market);
        processor.ProcessPaper(new PaperModifyRequest { Symbol = Call100, Account = OptionsMarket.Account, Side = Side.Buy, Quantity = 1, OrderTypeId = market.Id });
        var args = new object[] { processor.PricingModel, new List<PositionContainer> { new(processor.PaperManager.Requests.Single()) }, 90d, 400d, 0d, 0.05, OptionPriceType.MiddlePrice, 0d, 0d };
        typeof(AnalyticsRenderer).GetMethod("CalculatePnL", BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, args);

        // expiring out of the money, the leg loses what it was bought for: the ask
        Assert.Equal(-Call100.Ask, (double)args[8], 6);
    }

    [Fact]
    public void Without_an_options_licence_a_fifth_strike_is_refused()
    {
        var panel = OpenPanel();
        var strikes = Core.Instance.GetStrikes(Core.Instance.GetOptionSeries(OptionsMarket.Underlier).Single()).Where(s => s.OptionType == OptionType.Call).ToList();
        Assert.Equal(5, strikes.Count);
        var filter = typeof(OptionAnalyticsPanel.OptionAnalyticsPanel).GetMethod("FilterStrikesByCount", BindingFlags.NonPublic | BindingFlags.Instance)!;
        var kept = (IList<Symbol>)filter.Invoke(panel, new object[] { strikes, 5 })!;
        Assert.Equal(4, kept.Count);
    }
}
