// Namespaces that the trades panel's files import and that hold nothing they use (declared so the imports resolve).
namespace TradingPlatform.PresentationLayer.Misc { }
namespace TradingPlatform.PresentationLayer.Plugins.Windows { }
namespace TradingPlatform.PresentationLayer.Plugins.Windows.Eventing { }
namespace TradingPlatform.PresentationLayer.Plugins.Windows.Internal { }
namespace TradingPlatform.PresentationLayer.Renderers.GridView.Toolbar { }
