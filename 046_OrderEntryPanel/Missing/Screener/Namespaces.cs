// namespaces and classes the screener panel imports and uses nothing of (its service-client generation:
// Connection, APIClient, DbApi; the schema cache, filter series, plugins container); declared so the imports resolve.
namespace ScreenerPanel.Connection
{
    internal static class Constants { }
}
namespace ScreenerPanel.APIClient { }
namespace ScreenerPanel.DbApi { }
namespace ScreenerPanel.DbApi.Models { }
namespace TradingPlatform.BusinessLayer.Schema.Cached { }
namespace TradingPlatform.PresentationLayer.Plugins.FilterSeries { }
namespace TradingPlatform.PresentationLayer.Plugins.ScreenerPanel.Models { }
namespace TradingPlatform.PresentationLayer.Plugins.Abstractions.Indicators { }
namespace PluginsContainerPlugin
{
    internal static class PluginsContainerPlugin { }
}
