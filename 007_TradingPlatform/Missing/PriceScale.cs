// The imbalance marks the cluster chart hands the volume-profile renderer are Plugins/Shared's PriceScaleDescriptor (per
// bar by its left time), PriceScaleBarData (a bar's zero prints, unfinished auctions and zones) and PriceZone (a zone
// between two prices with its text colour and font), under the renderer's names; their absent enums and font are the
// zone sides, zero prints and the imbalance levels' font the chart uses.
global using ImbalanceZoneColorInfo = TradingPlatform.PresentationLayer.Plugins.Shared.PriceScaleDescriptor;
global using RatioInfo = TradingPlatform.PresentationLayer.Plugins.Shared.PriceScaleBarData;
global using PriceZoneType = ImbalanceZones.ImbalanceZoneType;
global using PriceZeroLevel = ImbalanceZones.ZeroPrintType;
global using ScalingFontManager = TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance.EnhancedFont;
