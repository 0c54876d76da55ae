using System.Drawing;
using System.Reflection;
using LadderViewPanelPlugins;
using Platform.Renderers.LadderView.Model;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Controls;

namespace Panels.Tests;

// Alone: the drawing test gathers every error the core logs, and other panels' tests log their own meanwhile.
[CollectionDefinition(nameof(MarketDepthPanelTests), DisableParallelization = true)]
public class MarketDepthPanelCollection { }

// 046's market depth panel (Level 2) on 007's MarketDepthControl.
[Collection(nameof(MarketDepthPanelTests))]
public class MarketDepthPanelTests
{
    /// <summary>The host with a selected theme whose colours are all set (the headless host's theme has none).</summary>
    public class ThemedApplication : DispatchProxy
    {
        public IApplication Inner;
        private readonly IThemesManager themes = DispatchProxy.Create<IThemesManager, ThemedHeadless>();

        protected override object Invoke(MethodInfo targetMethod, object[] args)
            => targetMethod.Name == "get_Themes" ? this.themes : targetMethod.Invoke(this.Inner, args);
    }

    /// <summary>A themes manager and its theme: every colour is gray, every other member as the headless host.</summary>
    public class ThemedHeadless : Headless
    {
        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            if (targetMethod.ReturnType == typeof(Color))
                return Color.Gray;
            if (targetMethod.Name == "get_SelectedTheme")
                return DispatchProxy.Create<ITheme, ThemedHeadless>();
            return base.Invoke(targetMethod, args);
        }
    }

    private static (ScalperTestVendor Vendor, Symbol Symbol) Market(string id)
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.Connected.FirstOrDefault(c => c.Name == "market depth panel");
        if (connection == null)
        {
            connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
            { Name = "market depth panel", VendorName = ScalperTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
            connection.Connect();
        }
        var vendor = (ScalperTestVendor)connection.Vendor;
        vendor.SendSymbol(id);
        return (vendor, connection.BusinessObjects.GetSymbol(id));
    }

    private static (MarketDepthPanel Panel, MarketDepthControl Control, MDDataModel Model) Open(Symbol symbol)
    {
        Headless.Settings.TryAdd("AbbreviateVolumes", false);
        var themed = DispatchProxy.Create<IApplication, ThemedApplication>();
        ((ThemedApplication)(object)themed).Inner = Application.Instance;
        // the fonts, as a first chart loads them (ChartPanelClassTests.OpenChart)
        typeof(VolumeAnalysisAndObjectManagerTests).GetMethod("NewChart", BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, null);
        typeof(Application).GetProperty(nameof(Application.Instance))!.SetValue(null, themed);
        var panel = Assert.IsType<MarketDepthPanel>(PanelTests.FindPanels()["MarketDepthPanel"].CreatePlugin());
        panel.Window = DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(); // 600x400 controls
        panel.Initialize();
        panel.Populate(new PluginParameters { { PluginSettingsPredefinedKeys.SymbolParameter, symbol } });
        var control = Assert.IsType<MarketDepthControl>(typeof(ScalperLikePanelBase).GetField("ScalperControlBase", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel));
        control.OnResize();
        return (panel, control, Assert.IsType<MDDataModel>(typeof(ScalperControlBase).GetField("model", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(control)));
    }

    private static object Field(MarketDepthControl control, string name)
        => typeof(MarketDepthControl).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(control);

    private static object Get(object o, string property) => o.GetType().GetProperty(property, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(o);

    private static void Mouse(MarketDepthControl control, string handler, int x, int y)
        => typeof(ScalperControlBase).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance)!
            .Invoke(control, [new ScalperMouseNativeEventArgs(new NativeMouseEventArgs(NativeMouseButtons.Left, 1, x, y, 0))]);

    // The market depth panel opens on a symbol of a test vendor: its MarketDepthControl follows the symbol's book (ask
    // rows from the best ask up, bid rows from the best bid down, side totals) and draws them in its columns. (The panel
    // asked for an embedded browser, so it had no caption renderer and failed on opening.)
    [Fact]
    public void The_market_depth_panel_shows_the_symbols_book() => ChartPanelClassTests.Branded(() =>
    {
        var (vendor, symbol) = Market("MDP1");
        vendor.SendQuote("MDP1", 99.5, 100);
        vendor.SendBook("MDP1", [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4), (101, 9)]);
        var errors = new List<Exception>();
        Action<ApplicationLoggerEvent> log = e => { if (e.Exception != null) lock (errors) errors.Add(e.Exception); };
        Core.Instance.Loggers.NewLog += log;
        var (panel, control, model) = Open(symbol);
        Assert.Same(symbol, model.Symbol);
        for (int i = 0; i < 1200 && model.AskItems.Count < 3; i++)
            Thread.Sleep(50);

        Assert.Equal([100, 100.5, 101], model.AskItems.Select(r => r.Price));
        Assert.Equal([2, 4, 9], model.AskItems.Select(r => r.Size));
        Assert.Equal([99.5, 99], model.BidItems.Select(r => r.Price));
        Assert.Equal(15, model.AsksTotal);
        Assert.Equal(10, model.BidsTotal);
        using var bitmap = new Bitmap(600, 400);
        using (var gr = Graphics.FromImage(bitmap))
            typeof(MarketDepthControl).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [gr]);
        Core.Instance.Loggers.NewLog -= log;
        panel.Dispose();
        Assert.Empty(errors);
    });

    // The size columns (src/ScalperColumns' ScalperSizeColumn) total their side of the core's book: the feed reports no
    // book totals (the symbol's are NaN), so each sums the sizes of its side's levels.
    [Fact]
    public void The_size_columns_total_each_side_of_the_book() => ChartPanelClassTests.Branded(() =>
    {
        var (vendor, symbol) = Market("MDP3");
        vendor.SendQuote("MDP3", 99.5, 100);
        vendor.SendBook("MDP3", [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4), (101, 9)]);
        var (panel, control, model) = Open(symbol);
        for (int i = 0; i < 1200 && model.AskItems.Count < 3; i++)
            Thread.Sleep(50);

        Assert.Equal(10.0, Get(Field(control, "bidSizeColumn"), "TotalValue"));
        Assert.Equal(15.0, Get(Field(control, "askSizeColumn"), "TotalValue"));
        panel.Dispose();
    });

    // A drag down the side scroll bar (src/_'s LadderScrollBarRenderer) moves the rows' window down the book by whole
    // levels: dragged by the height of 10 levels, the window starts at the 11th level.
    [Fact]
    public void A_drag_on_the_scroll_bar_scrolls_the_book_by_levels() => ChartPanelClassTests.Branded(() =>
    {
        var (vendor, symbol) = Market("MDP4");
        vendor.SendQuote("MDP4", 99.5, 100);
        vendor.SendBook("MDP4", Enumerable.Range(0, 60).Select(i => (99.5 - i * 0.5, 1.0)).ToArray(), Enumerable.Range(0, 60).Select(i => (100 + i * 0.5, 1.0)).ToArray());
        var (panel, control, model) = Open(symbol);
        for (int i = 0; i < 1200 && model.ItemsCount < 60; i++)
            Thread.Sleep(50);
        var bar = (ScalperRendererBase)Field(control, "sideRenderer");

        int x = bar.Rectangle.X + 2, y = bar.Rectangle.Y + 2;
        double level = (double)bar.Rectangle.Height / model.ItemsCount;
        Mouse(control, "OnMouseDown", x, y);
        Mouse(control, "OnMouseMove", x, y + (int)Math.Ceiling(10 * level));
        Mouse(control, "OnMouseUp", x, y + (int)Math.Ceiling(10 * level));

        Assert.Equal(10, model.LevelTop);
        for (int i = 0; i < 1200 && model.AskItems.FirstOrDefault()?.Price != 105; i++)
            Thread.Sleep(50);
        Assert.Equal(105, model.AskItems[0].Price);
        panel.Dispose();
    });

    // The columns stand on the repository's column base (src/DOMColumns' DOMColumnBase): a wheel turned two notches
    // towards the user over a column scrolls the book two levels down (the settings' one tick a notch).
    [Fact]
    public void A_wheel_over_a_column_scrolls_the_book() => ChartPanelClassTests.Branded(() =>
    {
        var (vendor, symbol) = Market("MDP6");
        vendor.SendQuote("MDP6", 99.5, 100);
        vendor.SendBook("MDP6", Enumerable.Range(0, 60).Select(i => (99.5 - i * 0.5, 1.0)).ToArray(), Enumerable.Range(0, 60).Select(i => (100 + i * 0.5, 1.0)).ToArray());
        var (panel, control, model) = Open(symbol);
        for (int i = 0; i < 1200 && model.ItemsCount < 60; i++)
            Thread.Sleep(50);
        var column = ((System.Collections.IEnumerable)Field(control, "columnRenderers")).Cast<ScalperRendererBase>().First(c => c.Visible && c.Rectangle.Width > 10);

        typeof(ScalperControlBase).GetMethod("OnMouseWheel", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control,
            [new ScalperMouseNativeEventArgs(new NativeMouseEventArgs(NativeMouseButtons.None, 0, column.Rectangle.X + 5, column.Rectangle.Bottom - 20, -240))]);

        Assert.Equal(2, model.LevelTop);
        for (int i = 0; i < 1200 && model.AskItems.FirstOrDefault()?.Price != 101; i++)
            Thread.Sleep(50);
        Assert.Equal(101, model.AskItems[0].Price);
        panel.Dispose();
    });

    // By default the rows are coloured by rows (src/_'s PriceLevelMDColoringModeCumulative): from the best price each
    // row takes the next of the side's five tiers, one row each, and the rows past the last keep the last tier.
    [Fact]
    public void The_rows_are_coloured_by_tiers_of_rows_from_the_best_price() => ChartPanelClassTests.Branded(() =>
    {
        var (vendor, symbol) = Market("MDP5");
        vendor.SendQuote("MDP5", 99.5, 100);
        vendor.SendBook("MDP5", [(99.5, 3)], Enumerable.Range(0, 7).Select(i => (100 + i * 0.5, 1.0)).ToArray());
        var (panel, _, model) = Open(symbol);
        for (int i = 0; i < 1200 && model.AskItems.Count < 7; i++)
            Thread.Sleep(50);

        Color[] tiers = [Color.FromArgb(101, 41, 0), Color.FromArgb(87, 35, 0), Color.FromArgb(70, 28, 0), Color.FromArgb(50, 20, 0), Color.FromArgb(32, 13, 0)];
        Assert.Equal([.. tiers, tiers[4], tiers[4]], model.AskItems.Select(r => r.BackColor));
        panel.Dispose();
    });

    // The header's column menu shows a hidden column (the bid prices); the visible columns (but the 2 px divider) share
    // the width again, a fifth each.
    [Fact]
    public void The_header_menu_shows_a_hidden_column_and_the_columns_fill_the_width() => ChartPanelClassTests.Branded(() =>
    {
        var (_, symbol) = Market("MDP2");
        var (panel, control, _) = Open(symbol);
        var header = (ScalperRendererBase)Field(control, "headerRenderer");
        var price = (ScalperRendererBase)Field(control, "bidPriceColumn");
        Assert.False(price.Visible);

        var item = header.GetMenuItems(new NativeMouseEventArgs(NativeMouseButtons.Right, 1, 10, 10, 0)).Single(i => i.Text == (string)Get(price, "HeaderText"));
        item.Checked = true;
        item.Action(item);

        var columns = ((System.Collections.IEnumerable)Field(control, "columnRenderers")).Cast<ScalperRendererBase>().Where(c => c.Visible).ToList();
        Assert.True(price.Visible);
        Assert.Equal([120, 120, 120, 2, 120, 120], columns.Select(c => c.Rectangle.Width));
        panel.Dispose();
    });
}
