// Chart centre: names the cluster chart and the volume-profile renderer use for the imbalance pieces the
// repository holds under other names (src/ImbalanceZones, src/ImbalanceData, src/ImbalanceInfo):
// a bar's imbalance state (BarImbalanceCache: ratios, delta change, trend counts, zero prints), the last bar's box
// state (ImbalanceBarState), a bar's zero/unfinished marks and labels (RatioInfo), the zone sides (ImbalanceZoneType:
// buy zones follow the high level, sell zones the low level), the zero prints (ZeroPrintType: a top zero means no
// buy volume, a bottom zero no sell volume), the intersection rule and the divergence filter, the levels' font.
global using CumulativeImbalancesCounts = ImbalanceZones.BarImbalanceCache;
global using ImbalanceBarItem = ImbalanceZones.BarImbalanceCache;
global using ClusterChartLastBarInfo = ImbalanceData.ImbalanceBarState;
global using BarBasedZones = TradingPlatform.PresentationLayer.Plugins.Shared.PriceScaleBarData;
global using ValueAreaType = ImbalanceZones.ImbalanceZoneType;
global using ZeroValue = ImbalanceZones.ZeroPrintType;
global using ZoneIntersectionType = TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance.ImbalanceIntersectionType;
global using HighLowDeltaFilter = ImbalanceInfo.DeltaDivergenceFilterType;
global using FontManager = TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance.EnhancedFont;

// The bar item's namespace the box state imports (its item is the bar's BarImbalanceCache above).
namespace ImbalanceDrawing { }
