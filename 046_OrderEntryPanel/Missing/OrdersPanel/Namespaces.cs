// Namespaces that the orders/positions panel files import and that nothing in the build declares (the panels use no
// type from them here; declared so the imports resolve).
namespace TradingPlatform.PresentationLayer.Renderers.Formatters { }
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar.Controls { }
namespace TradingPlatform.PresentationLayer.Plugins.Clustering.Model { }
namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking.Interfaces { }
namespace TradingPlatform.PresentationLayer.Renderers.Table.EditingControls { }
