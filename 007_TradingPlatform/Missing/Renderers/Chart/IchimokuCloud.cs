// Chart centre: the Ichimoku aggregation's kind names the cash item series compares an aggregation's name
// with (its classic kind's bars take their open and close from the Ichimoku lines); no Ichimoku aggregation is in the
// build, so no aggregation bears the name yet.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class IchimokuCloud
    {
        internal static class IDs
        {
            internal enum IchimokuTypes
            {
                Classic,
            }
        }
    }
}
