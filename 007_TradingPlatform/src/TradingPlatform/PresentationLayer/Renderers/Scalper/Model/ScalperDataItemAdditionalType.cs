/*
 * Flags for extra price markers an item can carry; each is a power of two so they combine, e.g.
 * BestBid | Last = 5.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    [Flags]
    public enum ScalperDataItemAdditionalType
    {
        None = 0,
        BestBid = 1,
        BestAsk = 2,
        Last = 4,
        High = 8,
        Low = 16,
        Vwap = 32,
        PrevSettlementPrice = 64
    }
}
