// The cluster chart's POC extension lines are computed by src/_/PocExtensionCalculator.cs's 난.PocExtensionCalculator (ClusterChartRenderer
// names it ExtensionLinesManager); it names the lines' settings, the update reasons and the sorted profile without their namespaces.
global using ExtensionLinesManager = 난.PocExtensionCalculator;
global using ExtensionLineSettings = TradingPlatform.PresentationLayer.Renderers.Chart.ExtensionLineSettings;
global using ClusterChartDataSourceUpdateReason = TradingPlatform.PresentationLayer.Renderers.Chart.ClusterChartDataSourceUpdateReason;
global using VolumeAnalysisSortedItem = TradingPlatform.PresentationLayer.Renderers.Chart.TPO.VolumeAnalysisSortedItem;
