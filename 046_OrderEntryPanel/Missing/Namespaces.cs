// Namespaces that panel files import and that hold nothing those panels use (declared here so the imports resolve;
// the types that stood in them are not in the repository or not in the build).
namespace TradingPlatform.PresentationLayer.Plugins.Obsolete.ViewControllers { }
namespace TradingPlatform.PresentationLayer.Plugins.Command { }
namespace TradingPlatform.PresentationLayer.Plugins.DataBinding { }
namespace TradingPlatform.PresentationLayer.Panels.Common { }
namespace TradingPlatform.BusinessLayer.Settings.Branding { }
namespace System.Extensions { }
namespace ChartPanel.Export { }
namespace ChartPanel.AdditionalScreens.FuturesRolloverScreen { }
