// Namespaces the alerts manager files import (h/misc); they hold nothing those files use.
namespace TradingPlatform.PresentationLayer.Plugins.Utils { }
