// The chart's drawings collection: Chart.cs declares a field of it (`_drawings`, unused: the chart keeps its drawings in
// its CompositeToolsCache, Chart.Initialization.cs). It is the built CompositeToolsCache (the chart's IChartDrawingsCollection: add,
// remove, find by id, list by symbol, added/moved/removed/selection events); the written class of the same members is gone.
global using ChartDrawingsCollection = TradingPlatform.PresentationLayer.Renderers.Chart.CompositeToolsCache;
