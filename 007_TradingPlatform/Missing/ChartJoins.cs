// Chart centre: names the chart files use for classes the repository holds under other (obfuscated)
// names: the info line's measuring renderer is 냣.InfoLineRenderer (src/_/InfoLineRenderer.cs: mouse-down/current positions, 냯 to measure,
// 낿 to draw, built with the order parameters it may be null for).
global using InfoLineRenderer = 냣.InfoLineRenderer;
// The chart's renderers compare the native mouse event's button with MouseButtons.Left/Right: the native buttons.
global using MouseButtons = TradingPlatform.BusinessLayer.Native.NativeMouseButtons;
