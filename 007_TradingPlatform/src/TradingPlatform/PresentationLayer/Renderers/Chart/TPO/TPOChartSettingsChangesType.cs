/*
 * How much a TPO settings change needs: a redraw, a recalculation or a reload.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum TPOChartSettingsChangesType
    {
        RequireRedraw,
        RequireRecalculate,
        RequireReload
    }
}
