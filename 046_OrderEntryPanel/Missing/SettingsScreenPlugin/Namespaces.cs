// Its parameter keys (PluginParameterKeys.PARAMETER, TITLE, ICUSTOMIZABLE, COMMAND) are 007's PluginParameters' keys: one
// class under both names (the written holder of the same keys is gone).
global using PluginParameterKeys = TradingPlatform.PresentationLayer.Plugins.PluginParameters;

// The settings screen imports 007's styles namespace and uses none of its types (they are not in the sources): declared
// so the import resolves.
namespace TradingPlatform.PresentationLayer.Plugins.Styles { }
