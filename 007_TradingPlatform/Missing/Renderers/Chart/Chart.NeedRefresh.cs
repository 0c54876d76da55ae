// Chart centre: while the chart's controller holds refreshes back, a change that needs one only marks the
// chart (several changes then share the refresh its owner asks for afterwards).
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Chart
    {
        /// <summary>A change asked for a refresh while refreshes were held back.</summary>
        internal bool NeedRefresh { get; private set; }

        internal void SetNeedRefresh() => this.NeedRefresh = true;
    }
}
