// namespaces the copy-trading panel's files import and use nothing of (declared so the imports resolve; the types
// that stood in them are not in the repository).
namespace LocalCopyTradingPanel.External { }
namespace LocalCopyTradingPanel.External.Telemetry { }
namespace LocalCopyTradingPanel.Services { }
namespace LocalCopyTradingPanel.Misc.Utils { }
namespace TradingPlatform.PresentationLayer.Plugins.Presentation { }
namespace TradingPlatform.PresentationLayer.Plugins.DashboardFramework { }
namespace TradingPlatform.PresentationLayer.Plugins.Dialogs { }
namespace TradingPlatform.PresentationLayer.Plugins.SettingsControls { }
namespace TradingPlatform.PresentationLayer.Plugins.Signals { }
namespace TradingPlatform.PresentationLayer.Plugins.Toolbars { }
namespace TradingPlatform.PresentationLayer.Renderers.Framework { }
namespace TradingPlatform.BusinessLayer.Integration.Extensions { }
namespace TradingPlatform.PresentationLayer.Plugins.Toolbars.Enums { }
