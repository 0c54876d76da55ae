// VWAP: names the VWAP renderer and drawing use for types the repository holds under other names.
global using VWAPPlotStyle = 난.난낭;
// the forward extensions' result the line renderer takes is the repository's forward-extension builder
global using VwapHistoryAreasResult = 너.VwapForwardExtensions;
// the data source the line renderer draws is the VWAP data cache
global using PluginRenderer = 난.VwapDataCache;
global using VwapVisualModes = TradingPlatform.PresentationLayer.Renderers.Chart.VwapDrawingMode;
global using VwapLineDrawingMode = TradingPlatform.PresentationLayer.Renderers.Chart.VwapDrawingMode;
global using Deviation = 냣.Deviation;
