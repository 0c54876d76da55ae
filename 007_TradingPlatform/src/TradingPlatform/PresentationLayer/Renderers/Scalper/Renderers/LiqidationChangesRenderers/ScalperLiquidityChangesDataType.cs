using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers
{
    /// <summary>
    /// Controls types of data that is used to calculate liquidity changes
    /// </summary>
    public enum ScalperLiquidityChangesDataType
    {
        /// <summary>
        /// Which book side feeds the liquidity changes calculation; BidAsk uses both sides.
        /// </summary>
        BidAsk,
        Bid,
        Ask,
        // both sides without a separator (ScalperRendererWithTradesProfile shows both then)
        Undefined,
        // 046's DOM trader panel: the book changes of both sides
        Size = BidAsk
    }
}
