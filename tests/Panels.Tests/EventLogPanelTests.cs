using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

public class EventLogPanelTests
{
    [Fact]
    public void A_core_trading_log_event_is_shown_as_a_row()
    {
        var panel = TablePanelHost.Open<EventLogPanel.EventLogPanel>("EventLogPanel");
        // the panel refills its table from the log's history on a task (clearing it first): an event logged before that
        // ends could be cleared away, so the test waits for it
        SpinWait.SpinUntil(() => panel.Table.SuspendDrawing, 1000);
        Assert.True(SpinWait.SpinUntil(() => !panel.Table.SuspendDrawing, 60000));

        Core.Instance.Loggers.Log("order placed: panel-test", LoggingLevel.Trading, "conn-1");

        var row = Assert.Single(panel.Table.RowsArray, r => ((ApplicationLoggerEvent)r.item.DataObject).Event == "order placed: panel-test");
        Assert.Equal("conn-1", row.item.GetCellValue(4).value);
        Assert.Equal(nameof(LoggingLevel.Trading), row.item.GetCellValue(1).value);
    }
}
