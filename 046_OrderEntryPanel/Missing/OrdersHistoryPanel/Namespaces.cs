// A namespace the orders history panel imports and nothing in the build declares (its types are not used here).
namespace TradingPlatform.PresentationLayer.Plugins.Helpers { }
