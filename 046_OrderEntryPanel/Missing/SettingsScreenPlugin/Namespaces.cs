// The settings screen imports 007's styles namespace and uses none of its types (they are not in the sources): declared
// so the import resolves.
namespace TradingPlatform.PresentationLayer.Plugins.Styles { }
