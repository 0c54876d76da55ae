// Namespaces that the option analytics files import and that hold nothing those files use (declared here so the
// imports resolve; the types that stood in them are not in the repository).
namespace OptionAnalyticsPanel.Components { }
namespace OptionAnalyticsPanel.Extensions { }
namespace OptionAnalyticsPanel.Panels.Renderer { }
namespace OptionAnalyticsPanel.RealBacktestRenderers { }
namespace OptionAnalyticsPanel.InnerRenderers.OptionDesks { }
namespace OptionAnalyticsPanel.Renderers.OptionDesks { }
namespace OptionAnalyticsPanel.Renderers.Controls.Input { }
namespace OptionAnalyticsPanel.Renderers.Table { }
namespace TradingPlatform.PresentationLayer.Views { }
namespace TradingPlatform.PresentationLayer.ViewControllers { }
namespace TradingPlatform.PresentationLayer.Plugins.FAS.Layout { }
namespace TradingPlatform.PresentationLayer.Plugins.Collections { }
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar.BaseItems { }
namespace TradingPlatform.PresentationLayer.Renderers.Utils { }
namespace TradingPlatform.PresentationLayer.Properties { }
