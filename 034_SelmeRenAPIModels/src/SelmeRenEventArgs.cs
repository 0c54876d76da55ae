/*
 * Carries one wrapped market data item to NewMessage subscribers; the client never raises it with
 * null.
 */
using System;
using SelmeRen.API.Models.MarketData;

namespace SelmeRen.API.Models
{
    public class SelmeRenEventArgs : EventArgs
    {
        public SelmeRenMarketData MarketData { get; }

        public SelmeRenEventArgs(SelmeRenMarketData marketData)
        {
            this.MarketData = marketData;
        }
    }
}
