/*
 * States of quote validity: last, valid, invalid, or valid for market.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    [Serializable]
    public enum QuoteValid
    {
        Last,
        Valid,
        Invalid,
        ValidForMarket
    }
}
