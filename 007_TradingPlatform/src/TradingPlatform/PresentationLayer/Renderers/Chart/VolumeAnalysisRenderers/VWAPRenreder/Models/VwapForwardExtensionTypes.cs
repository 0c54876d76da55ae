/*
 * What a VWAP forward extension draws: VWAP only, or VWAP plus Mpd.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder.Models
{
    public enum VwapForwardExtensionTypes
    {
        VWAPOnly,
        VwapPlusMpd
    }
}
