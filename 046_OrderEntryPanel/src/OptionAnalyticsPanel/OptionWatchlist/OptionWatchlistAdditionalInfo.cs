/*
 * Accumulates trade statistics for one option watchlist row. Each Update call adds a trade's
 * quantity to the buy or sell total and its price times quantity times lot size to the matching
 * value, tallies quantity per price, and recomputes the signed open quantity and the open price.
 * The average prices divide value back by quantity and by the lot size of the latest trade, so
 * they come out as prices per unit. Clear zeroes the totals and the per-price tally.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.WatchlistPanel;

namespace OptionAnalyticsPanel.OptionWatchlist
{
    internal class OptionWatchlistAdditionalInfo : WatchlistTableItemAdditionalInfo
    {
        private readonly IDictionary<double, double> pricePairs;

        public double OpenPrice { get; private set; }

        public double OpenQuantity { get; private set; }

        public double TotalBuyQuantity { get; private set; }

        public double TotalSellQuantity { get; private set; }

        public double TotalBuyValue { get; private set; }

        public double TotalSellValue { get; private set; }

        /// <summary>
        /// Worked example: buying 2 at 10 with lot size 100 gives a value of 2000, and 2000 / (2 *
        /// 100) = 10. It returns 0 when nothing was bought.
        /// </summary>
        public double BuyAveragePrice
        {
            get
            {

                if (TotalBuyQuantity != 0)
                {
                    return TotalBuyValue / (TotalBuyQuantity * symbolLotSize);
                }
                return 0;
            }
        }
        public double SellAveragePrice
        {
            get
            {
                if (TotalSellQuantity != 0)
                {
                    return TotalSellValue / (TotalSellQuantity * symbolLotSize);
                }

                return 0;
            }
        }

        public double TotalNetQuantity { get { return TotalBuyQuantity - TotalSellQuantity; } }

        public double Pnl { get; private set; }
        private double symbolLotSize = 1;

        public OptionWatchlistAdditionalInfo(string id, string comment)
            : base(id, comment)
        {
            pricePairs = new Dictionary<double, double>();
        }

        /// <summary>
        /// Sell trades subtract from OpenQuantity and every other side adds to it.
        /// </summary>
        internal void Update(Trade trade)
        {
            if (!pricePairs.ContainsKey(trade.Price))
            {
                pricePairs[trade.Price] = 0;
            }
            // Stored for the average price getters, which use the lot size of the last trade seen.
            symbolLotSize = trade.Symbol.LotSize;
            pricePairs[trade.Price] += trade.Quantity;

            int mulFactor = trade.Side == Side.Sell ? -1 : 1;

            OpenQuantity += trade.Quantity * mulFactor;

            if (trade.Side == Side.Buy)
            {
                TotalBuyQuantity += trade.Quantity;
                TotalBuyValue += trade.Price * trade.Quantity * trade.Symbol.LotSize;
            }
            else
            {
                TotalSellQuantity += trade.Quantity;
                TotalSellValue += trade.Price * trade.Quantity * trade.Symbol.LotSize;
            }
            // Open price is the net value per net lot. For example, buying 2 at 10 and selling 1
            // at 12 with lot 100 gives (2000 - 1200) / (1 * 100) = 8. Abs keeps it positive for a
            // net short position, and it is 0 when flat.
            if (TotalNetQuantity != 0)
            {
                OpenPrice = (TotalBuyValue - TotalSellValue) / (TotalNetQuantity * trade.Symbol.LotSize);
                OpenPrice = System.Math.Abs(OpenPrice);
            }
            else
            {
                OpenPrice = 0;
            }

        }

        internal void Clear()
        {
            OpenPrice = 0;
            OpenQuantity = 0;
            TotalBuyQuantity = 0;
            TotalSellQuantity = 0;
            TotalBuyValue = 0;
            TotalSellValue = 0;
            pricePairs.Clear();
        }
    }
}
