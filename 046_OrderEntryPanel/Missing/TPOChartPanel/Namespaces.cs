// TPOChartPanel: namespaces the TPO chart panel's files import and that hold nothing those files use
// (declared so the imports resolve).
namespace ChartPanel.Panels { }
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Cash { }
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Drawing { }
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Renderer { }
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Chart { }
namespace TradingPlatform.PresentationLayer.Plugins.Chart.Interaction.Control { }
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Model { }
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.ViewConfig { }
