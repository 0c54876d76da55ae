// The chart's commands and renderers name the order-book chart unqualified; it lives in the DomSurface namespace.
global using DomSurfaceChart = TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface.DomSurfaceChart;
