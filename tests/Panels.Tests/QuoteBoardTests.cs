using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

public class QuoteBoardTests
{
    [Fact]
    public void Quote_board_makes_a_tile_for_each_symbol_passed_in()
    {
        var symbol = TestMarket.AddSymbol("QB", 101.5, 101.7);
        lock (Headless.Settings)
            Headless.Settings.TryAdd("AbbreviateVolumes", false);

        var panel = PanelTests.Open<QuoteBoardPanel.QuoteBoardPanel>("QuoteBoardPanel", new PluginParameters { { "PARAMETER", new List<Symbol> { symbol } } });

        var updates = ((Headless)(object)panel.Window.Browser).Updates;
        string board = null;
        for (int i = 0; i < 1200 && board == null; i++, Thread.Sleep(50))
            lock (updates)
                board = updates.FirstOrDefault(u => u.Value?.StartsWith("CreateBoard(") == true).Value;
        Assert.Contains(symbol.Name, board);
    }
}
