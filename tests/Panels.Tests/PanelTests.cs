using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

public class PanelTests
{
    /// <summary>What 037's PluginsManager does with each IPlugin type it finds: its static GetInfo, the Type set, keyed by Name.</summary>
    internal static Dictionary<string, PluginInfo> FindPanels()
    {
        var panels = new Dictionary<string, PluginInfo>();
        foreach (var type in typeof(FxCellPanel.FxCellPanel).Assembly.GetTypes().Where(t => typeof(IPlugin).IsAssignableFrom(t) && !t.IsAbstract))
        {
            if (type.GetMethod("GetInfo", BindingFlags.Static | BindingFlags.Public)?.Invoke(null, null) is not PluginInfo info)
                continue;
            info.Type = type;
            panels.TryAdd(info.Name, info);
        }
        return panels;
    }

    internal static T Open<T>(string name, PluginParameters args = null) where T : Plugin
    {
        Headless.InstallApplication();
        var plugin = Assert.IsType<T>(FindPanels()[name].CreatePlugin());
        plugin.Window = Headless.Create<INativeWindow>();
        plugin.Initialize();
        plugin.Populate(args);
        return plugin;
    }

    [Fact]
    public void The_host_finds_each_panel_by_its_GetInfo_and_creates_it()
    {
        var panels = FindPanels();

        Assert.Contains("FxCellPanel", panels.Keys);
        Assert.Contains("BreakevenParametersPlugin", panels.Keys);
        foreach (var info in panels.Values)
        {
            var plugin = info.CreatePlugin();
            Assert.IsType(info.Type, plugin);
            // made and never initialised: its timers (e.g. the option desk's auto-centre, whose tick needs what Initialize
            // makes) must not fire later in this process; what only Initialize makes is absent for its Dispose
            try { plugin.Dispose(); } catch (Exception) { }
        }
    }

    [Fact]
    public void FxCell_buy_places_a_market_order_through_the_core()
    {
        var symbol = TestMarket.AddSymbol("EURUSD", 1.1000, 1.1002);
        var panel = Open<FxCellPanel.FxCellPanel>("FxCellPanel", new PluginParameters { { PluginSettingsPredefinedKeys.SymbolParameter, symbol }, { PluginSettingsPredefinedKeys.AccountParameter, Core.Instance.Accounts.First(a => a.Id == PanelsTestVendor.ACCOUNT_ID) } });

        Assert.Equal(2, symbol.Spread);
        Assert.Equal(PanelsTestVendor.ACCOUNT_ID, panel.CurrentAccount?.Id);

        // the button controller listens on its text element ("blueButton" + "text")
        Headless.Raise(panel.Window.Browser, "blueButtontext");

        var order = Assert.Single(TestMarket.Vendor.Placed, p => p.SymbolId == symbol.Id);
        Assert.Equal(Side.Buy, order.Side);
        Assert.Equal(OrderType.Market, order.OrderTypeId);
        Assert.Equal(PanelsTestVendor.ACCOUNT_ID, order.AccountId);
        Assert.Equal(symbol.MinLot, order.Quantity);
    }

    [Fact]
    public void FxCell_sell_sends_nothing_while_trading_is_strictly_disabled()
    {
        var symbol = TestMarket.AddSymbol("GBPUSD", 1.2500, 1.2503);
        var panel = Open<FxCellPanel.FxCellPanel>("FxCellPanel", new PluginParameters { { PluginSettingsPredefinedKeys.SymbolParameter, symbol }, { PluginSettingsPredefinedKeys.AccountParameter, Core.Instance.Accounts.First(a => a.Id == PanelsTestVendor.ACCOUNT_ID) } });

        Core.Instance.TradingStatus = TradingStatus.StrictlyDisabled;
        try
        {
            Headless.Raise(panel.Window.Browser, "redButtontext");
        }
        finally
        {
            Core.Instance.TradingStatus = TradingStatus.Allowed;
        }
        Assert.DoesNotContain(TestMarket.Vendor.Placed, p => p.SymbolId == symbol.Id);

        Headless.Raise(panel.Window.Browser, "redButtontext");
        Assert.Equal(Side.Sell, Assert.Single(TestMarket.Vendor.Placed, p => p.SymbolId == symbol.Id).Side);
    }

    [Fact]
    public void FxCell_buy_sends_nothing_while_trading_is_strictly_disabled()
    {
        var symbol = TestMarket.AddSymbol("AUDUSD", 0.6600, 0.6602);
        var panel = Open<FxCellPanel.FxCellPanel>("FxCellPanel", new PluginParameters { { PluginSettingsPredefinedKeys.SymbolParameter, symbol }, { PluginSettingsPredefinedKeys.AccountParameter, Core.Instance.Accounts.First(a => a.Id == PanelsTestVendor.ACCOUNT_ID) } });

        Core.Instance.TradingStatus = TradingStatus.StrictlyDisabled;
        try
        {
            Headless.Raise(panel.Window.Browser, "blueButtontext");
        }
        finally
        {
            Core.Instance.TradingStatus = TradingStatus.Allowed;
        }
        Assert.DoesNotContain(TestMarket.Vendor.Placed, p => p.SymbolId == symbol.Id);
    }

    [Fact]
    public void OTP_dialog_hands_the_typed_password_to_the_waiting_connection()
    {
        string received = "none";
        var holder = new TradingPlatform.BusinessLayer.Settings.OTP.OTPHolder();
        holder.Callback = () => received = holder.OTPValue;
        var panel = Open<SymbolListRenamePlugin.OTPPlugin>("OTPPlugin", new PluginParameters { { "PARAMETER", holder }, { "TEXT", "Enter OTP:" } });

        // the text box reports each input (its event name is a hidden-string marker, the same for writer and reader)
        var handlers = ((Headless)(object)panel.Window.Browser).Handlers;
        var input = handlers.Keys.Single(k => k.Id.StartsWith("new-name") && k.Event == "{BrowserEvents.Input}");
        handlers[input](input.Id, "482913");
        Headless.Raise(panel.Window.Browser, "savetext");

        Assert.Equal("482913", received);
    }

    [Fact]
    public void Favourite_time_zone_click_selects_it_in_the_core()
    {
        var utc = TradingPlatform.BusinessLayer.TimeZone.Utc;
        var local = TradingPlatform.BusinessLayer.TimeZone.Local;
        bool updated = false;
        var before = Core.Instance.TimeUtils.SelectedTimeZone;
        var panel = Open<TimeZoneFavoritePlugin.TimeZoneFavoritePlugin>("TimeZoneFavoritePlugin", new PluginParameters
        {
            { "PARAMETER", new List<TradingPlatform.BusinessLayer.TimeZone> { local, utc } },
            { "UPDATE_ACTION", new Action(() => updated = true) }
        });
        try
        {
            var items = ((Headless)(object)panel.Window.Browser).Handlers.Where(h => h.Key.Event == "{HtmlEvents.Click}").ToList();
            Assert.Equal(2, items.Count);
            items[1].Value(items[1].Key.Id, null);

            Assert.Same(utc, Core.Instance.TimeUtils.SelectedTimeZone);
            Assert.True(updated);
        }
        finally
        {
            Core.Instance.TimeUtils.SelectedTimeZone = before;
        }
    }

    [Fact]
    public void Cumulative_DOM_sends_the_symbols_book_to_the_page()
    {
        var symbol = TestMarket.AddSymbol("BOOK", 99.5, 100.5);
        var panel = Open<CumulativeDOMPanel.CumulativeDOMPanel>("CumulativeDOMPanel");
        panel.CurrentSymbol = symbol;
        TestMarket.Vendor.PushBook(symbol.Id, new[] { (99.5, 4.0), (99.0, 6.0) }, new[] { (100.5, 5.0) });

        panel.OnAsyncTimer();

        var script = ((Headless)(object)panel.Window.Browser).Updates.Last(u => u.Action == HtmlAction.AddToEvaluateScriptQueue).Value;
        Assert.StartsWith("RefreshData(", script);
        var json = Newtonsoft.Json.Linq.JObject.Parse(script["RefreshData(".Length..^1]);
        Assert.Equal(new[] { 99.5, 99.0 }, json["bids"]!.Select(l => (double)l["Price"]!));
        Assert.Equal(100.5, (double)json["asks"]![0]!["Price"]!);
    }
}
