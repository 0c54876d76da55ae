// Chart centre (h/chartA): small pieces of the cluster chart's drawing, absent from the repository; written from the
// renderer's calls.
global using VolumeProfileRawParameters = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.VolumeProfileCentralAreaInfo;
global using ImbalanceZoneType = ImbalanceZones.ImbalanceZoneType;
global using ImbalanceLabelData = TradingPlatform.PresentationLayer.Plugins.Shared.PriceZone;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A bar's stick as the cluster chart draws it after its footprints: falling, rising or doji, its x, the
    /// candle zone's x and the screen y of its open/close and high/low.</summary>
    internal sealed class VABarDrawingData
    {
        public bool FallenBar;
        public bool GownBar;
        public bool WickBar;
        public float barX;
        public float candleZoneX;
        public int y;
        public int y1;
        public int HighY;
        public int LowY;
    }
}
