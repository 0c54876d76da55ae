/*
 * Applies futures depth-diff updates to the inherited order book, first checking each update's
 * sequence ids against the previous one. A break in that chain drops the book instead of patching
 * it.
 */
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Models.MarketData;
using System;
using TradingPlatform.BusinessLayer;

namespace 낗
{
    internal class FuturesOrderBookProvider(
        IBinanceMarketDataClient binanceClient,
        낙.VendorContext vendorContext,
        낙.VendorFactory binanceSpotMarketDataClient) : BinanceOrderBookProvider(binanceClient, vendorContext, binanceSpotMarketDataClient)
    {

        private long lastFinalUpdateId;
        private protected override void ApplyDiffDepth(BinanceDiffDepth update)
        {
            try
            {
                if (update.FinalUpdateId < OrderBook.LastUpdateId)
                    return;

                // A zero last id means no update has been seen yet, so the first update skips the
                // continuity checks.
                if (lastFinalUpdateId != 0L)
                {
                    if (lastFinalUpdateId == update.FinalUpdateId)
                        return;

                    // With last id 100, an update with PrevUpdateId 100 and FinalUpdateId 105 is
                    // applied, but one with PrevUpdateId 103 means updates were missed, so the
                    // book is set to null.
                    if (lastFinalUpdateId != update.PrevUpdateId)
                    {
                        OrderBook = null;
                        return;
                    }
                }

                UpdatePriceLevels(update);

                OrderBook.LastUpdateId = update.FinalUpdateId;
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
            finally
            {
                // Runs on every path, including skips and caught exceptions, so the next update is
                // always compared with this one.
                lastFinalUpdateId = update.FinalUpdateId;
            }
        }
    }
}
