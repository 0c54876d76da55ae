using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Triggers
{
    /// <summary>
    /// A rule that decides when the ladder closes an aggregation step (the trade-count and price-ticks triggers):
    /// it is fed every trade and raises Triggered when its step is complete; Reset starts the step again.
    /// Written from its implementers (TradesCountTrigger, PriceTicksTrigger).
    /// </summary>
    public interface IAggregationTrigger
    {
        event Action<IAggregationTrigger> Triggered;

        void Process(Last last);

        void Reset();
    }
}
