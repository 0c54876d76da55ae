using System.Reflection;
using OptionAnalyticsPanel.AdditionalScreens;
using OptionAnalyticsPanel.InnerRenderers;
using OptionAnalyticsPanel.OptionWatchlist;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>The option watchlist's fills come back from the trades history when a saved watchlist is repopulated.</summary>
public class OptionWatchlistFillsHistoryTests
{
    private static OptionWatchlistPanel Open(Symbol symbol)
    {
        lock (Headless.Settings)
            Headless.Settings["EnableRTD"] = false;
        var panel = TablePanelHost.Open<OptionWatchlistPanel>("OptionWatchlistPanel", new PluginParameters { { PluginSettingsPredefinedKeys.SymbolParameter, symbol } });
        panel.Localize(); // as the host does once the panel is made
        return panel;
    }

    private static List<OptionWatchlistPaperTableItem> Rows(OptionWatchlistPanel panel)
    {
        var table = (TestAndRealPositionTable)typeof(OptionAnalyticsPositionsPanel).GetField("positionsTable", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;
        for (int i = 0; i < 2400 && !table.RowsArray.Any(r => r.item is OptionWatchlistPaperTableItem); i++)
            Thread.Sleep(25);
        return table.RowsArray.Select(r => r.item).OfType<OptionWatchlistPaperTableItem>().ToList();
    }

    [Fact]
    public void A_saved_watchlist_shows_its_legs_filled_order_again_when_repopulated()
    {
        // mended: nothing set the watchlist processor's active symbol, so the history reload asked no connection and the
        // repopulate, which clears the notes first, left every leg without its fill
        var symbol = TradesMarket.Connection.BusinessObjects.GetSymbol(TradesMarket.SymbolId);
        IList<SettingItem> saved;
        string leg;
        using (var panel = Open(symbol))
        {
            panel.OnDragDrop(new NativeDragEventArgs(null, [new Dragged(symbol)], default));
            leg = Assert.Single(Rows(panel)).Request.UniqueIdHash;
            saved = panel.Settings;
        }

        // the leg's order was filled: the broker's history holds the trade with the leg's id as its comment
        var trade = new MessageTrade(TradesMarket.SymbolId)
        {
            TradeId = "OW-" + Guid.NewGuid().ToString("N"), AccountId = TradesTestVendor.ACCOUNT_ID, Side = Side.Buy, Price = 12, Quantity = 2,
            DateTime = DateTime.UtcNow, Comment = leg,
        };
        lock (TradesMarket.Vendor.History)
            TradesMarket.Vendor.History.Add(trade);
        try
        {
            using var restored = Open(symbol);
            restored.Settings = saved;
            restored.Populate();
            var row = Assert.Single(Rows(restored));
            Assert.Equal(2d, row.GetCellValue(OptionWatchlistColumnDefinition.OPEN_QUANTITY_COLUMN_ID).value);
            Assert.Equal(12d, (double)row.GetCellValue(OptionWatchlistColumnDefinition.OPEN_PRICE_COLUMN_ID).value!, 6);
        }
        finally
        {
            lock (TradesMarket.Vendor.History)
                TradesMarket.Vendor.History.Remove(trade); // the vendor is shared with the trades panel's tests
        }
    }

    private sealed class Dragged(Symbol symbol) : ICurrentSymbol
    {
        public Symbol CurrentSymbol { get; set; } = symbol;
    }
}
