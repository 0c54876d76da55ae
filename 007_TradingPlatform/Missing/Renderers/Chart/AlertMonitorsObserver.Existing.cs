// Chart centre: the test the tools cache asks the alert-lines observer for: whether an alert line's price
// alert still exists (the application's alerts hold its id).
using System.Linq;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class AlertMonitorsObserver
    {
        internal static bool IsExistingOnChartByAlertTool(AlertHorizontalLineDataCacheTool tool)
            => !string.IsNullOrEmpty(tool?.AlertMonitorId) && Application.Instance.Alerts.Any(a => a.UniqueId == tool.AlertMonitorId);
    }
}
