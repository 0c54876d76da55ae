// The VWAP forward-extension lines (난.VwapArea makes them, 너.VwapForwardExtensions ends them at the first bar that
// touches them, VwapDataRenderer draws them) are src/PluginHelpers' TimeInterval (a line: price, start, end, closed, kind)
// and IndicatorInterval (a deviation band's upper line: its range index, the previous band's upper and lower lines
// (First/LastInterval), its own lower line (LinkedInterval), limited); the kind of line (IntervalType) is 난.난낭.
global using TimeInterval = PluginHelpers.TimeInterval;
global using IndicatorInterval = PluginHelpers.Indicators.IndicatorInterval;
global using VwapChartPlotPoint = PluginHelpers.TimeInterval;
global using VwapChartPlotDeviation = PluginHelpers.Indicators.IndicatorInterval;
global using IntervalType = 난.난낭;
