/*
 * Price used for historical volatility: the last price, or the average of bid and ask, of OHLC, or
 * of OHL.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum HistoricalVolatilityPriceType
    {
        Last,
        BID_Plus_ASK_DivBy_2,
        OHLC_DivBy_4,
        OHL_DivBy_3
    }
}
