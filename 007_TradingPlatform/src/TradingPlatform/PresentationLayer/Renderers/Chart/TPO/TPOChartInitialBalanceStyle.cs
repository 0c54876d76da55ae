/*
 * Whether a TPO chart draws the initial balance as an area or a bar.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum TPOChartInitialBalanceStyle
    {
        Area,
        Bar,
    }

}
