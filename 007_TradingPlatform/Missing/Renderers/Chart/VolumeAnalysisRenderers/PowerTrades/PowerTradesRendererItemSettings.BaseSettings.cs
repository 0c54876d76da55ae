// Chart centre: the power-trades item settings hold the interval in (fractional) seconds and the zone
// heights as whole ticks; the core's search settings (IPowerTradesBaseSettings, read by 031's processor) take whole
// seconds and double heights, so they are given here converted.
using TradingPlatform.BusinessLayer.PowerTrades;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades
{
    public partial class PowerTradesRendererItemSettings
    {
        int IPowerTradesBaseSettings.TimeInterval => (int)System.Math.Round(this.TimeInterval);

        int IPowerTradesBaseSettings.BasisVolumeInterval => (int)System.Math.Round(this.BasisVolumeInterval);

        double IPowerTradesBaseSettings.MinZoneHeight => this.MinZoneHeight;

        double IPowerTradesBaseSettings.MaxZoneHeight => this.MaxZoneHeight;
    }
}
