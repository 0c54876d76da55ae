using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.VerticalTable;

namespace Panels.Tests;

public class SymbolDetailsPanelTests
{
    [Fact]
    public void The_selected_symbol_shows_its_fields()
    {
        var symbol = TestMarket.AddSymbol("SD", 1.5, 1.6);
        var panel = TablePanelHost.Open<SymbolDetailsPanel.SymbolDetailsPanel>("SymbolDetailsPanel", new PluginParameters { { PluginSettingsPredefinedKeys.SymbolParameter, symbol } });

        object Value(string key) => Assert.Single(panel.Table.RowsArray, r => (r.item as VerticalTableItem)?.InfoKey == key).item.GetCellValue(1).Item1;
        Assert.Equal(symbol.Name, Value("Name"));
        Assert.Equal(symbol.Id, Value("Id"));
        Assert.Equal("0.0001", Value("TickSize"));
    }
}
