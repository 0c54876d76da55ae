using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace Panels.Tests;

public class MappingAndStrategiesPanelsTests
{
    [Fact]
    public void Symbols_mapping_panel_lists_a_map_with_its_data_symbol_and_drops_it_when_deleted()
    {
        var panel = TablePanelHost.Open<SymbolsMappingPanel.SymbolsMappingPanel>("SymbolsMapping");
        var tradable = TestMarket.AddSymbol("MAPT", 1.1, 1.2);
        var source = TestMarket.AddSymbol("MAPS", 1.1, 1.2);

        var map = Core.Instance.SymbolsMapping.AddSymbolMap(new SymbolMappingParameters(tradable) { QuotesSymbol = source, DayHistorySymbol = source });

        var row = Assert.Single(panel.Table.RowsArray, r => (r.item.DataObject as SymbolMap)?.Id == map.Id);
        Assert.Equal(source.Name, row.item.GetCellValue(2).value);
        // one tradable symbol, one map: a second is refused (the settings screen shows why)
        Assert.Throws<InvalidOperationException>(() => { Core.Instance.SymbolsMapping.AddSymbolMap(new SymbolMappingParameters(tradable)); });

        Core.Instance.SymbolsMapping.DeleteSymbolMap(map.Id);
        Assert.DoesNotContain(panel.Table.RowsArray, r => (r.item.DataObject as SymbolMap)?.Id == map.Id);
    }

    [Fact]
    public void Order_placing_strategies_panel_shows_a_created_strategy_its_request_and_removes_it_by_its_button()
    {
        var panel = TablePanelHost.Open<OrderPlacingStrategiesPanel.OrderPlacingStrategiesPanel>("OrderPlacingStrategiesPanel");
        var symbol = TestMarket.AddSymbol("OPS", 1.1, 1.2);
        var strategy = Core.Instance.OrderPlacingStrategies.CreateStrategy(new TradingPlatform.BusinessLayer.Modules.PlaceOrderStrategies.OrderPlacingStrategyInfo(typeof(LoggingStrategy), "Logging"));

        var result = strategy.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = TestMarket.Connection.BusinessObjects.Accounts.First(), Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 2 });

        Assert.Equal(TradingOperationResultStatus.Success, result.Status);
        var row = Assert.Single(panel.Table.RowsArray, r => r.item.DataObject == strategy);
        Assert.Equal(OrderPlacingStrategyState.Finished, row.item.GetCellValue(1).value);
        Assert.Equal(symbol.Name, row.item.GetCellValue(3).value);
        Assert.StartsWith("Buy; Market; Quantity: 2; ", (string)row.item.GetCellValue(7).value);
        Assert.Single(strategy.GetLogs(default, DateTime.UtcNow), l => l.Event == "placed");

        // the row's button (column 6) removes a finished strategy, and its row goes
        var click = (Table.ButtonClickedItemHandler)typeof(Table).GetField("buttonClickedItemHandler", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel.Table)!;
        click(row.item, 6);
        Assert.True(SpinWait.SpinUntil(() => !panel.Table.RowsArray.Any(r => r.item.DataObject == strategy), 60000));
        Assert.DoesNotContain(strategy, Core.Instance.OrderPlacingStrategies.Created);
    }

    private sealed class LoggingStrategy : OrderPlacingStrategy
    {
        public LoggingStrategy() => this.Name = "Logging";

        protected override void OnPlaceOrder(PlaceOrderRequestParameters placeOrderRequest) => this.Log("placed");
    }
}
