/*
 * Statistics a TPO statistic renderer can show, such as TPO counts, value area high and low, POC,
 * initial balance figures and open interest. Values follow declaration order, so inserting a
 * member renumbers every member after it.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum TPOChartStatisticRendererItemType
    {
        TPO,
        VAH,
        VAL,
        POC,
        MidPoint,
        RF,
        Volume,
        Delta,
        Trades,
        TPOUp,
        TPODown,
        POCCount,
        VAVolume,
        ProfileRange,
        ProfileRangeTicks,
        VARange,
        VARangeTicks,
        IBHigh,
        IBLow,
        IBRange,
        IBRangeTicks,
        IBVolume,
        OpenInterest
    }
}
