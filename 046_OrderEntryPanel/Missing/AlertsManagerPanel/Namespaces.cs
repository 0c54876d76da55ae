// Namespaces the alerts manager files import; they hold nothing those files use.
namespace TradingPlatform.PresentationLayer.Plugins.Utils { }
