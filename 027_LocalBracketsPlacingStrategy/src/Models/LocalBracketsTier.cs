/*
 * Pairs one stop loss and one take profit bracket for a share of the position; both get the same
 * freshly generated group id and are created and registered in the constructor. Price and quantity
 * updates fan out to whichever brackets still exist. When either fires, or either local order is
 * removed, the other is cancelled and both references are cleared, after which IsEmpty is true.
 */
using System;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.LocalOrders;
using TradingPlatform.BusinessLayer.Utils.Extensions;


namespace LocalBracketsPlacingStrategy.Models
{
    internal class LocalBracketsTier
    {
        private readonly string name;

        private LocalBracket stopLoss;
        private LocalBracket takeProfit;
        private double basisPrice;


        /// <summary>
        /// Write-only; forwards the absolute quantity to whichever brackets remain.
        /// </summary>
        public double QuantityAbsolute
        {
            set
            {
                if (stopLoss != null)
                    stopLoss.Quantity = value;

                if (takeProfit != null)
                    takeProfit.Quantity = value;
            }
        }
        /// <summary>
        /// Kept from settings for callers; the tier itself works only with the absolute quantity.
        /// </summary>
        public double QuantityPercent { get; }

        public double BasisPrice
        {
            get => basisPrice;
            set
            {
                basisPrice = value;

                if (stopLoss != null)
                    stopLoss.BasisPrice = BasisPrice;

                if (takeProfit != null)
                    takeProfit.BasisPrice = BasisPrice;
            }
        }

        public bool IsEmpty => stopLoss == null && takeProfit == null;


        public LocalBracketsTier(LocalBracketsContext context, LocalBracketsTierSettings settings, double quantityAbsolute, double basisPrice)
        {
            name = settings.Name;
            QuantityPercent = settings.QuantityPercent;


            // The group id is set in the object initializer before Initialize runs, so it reaches
            // both local orders.
            var groupId = Guid.NewGuid().ToShortString();

            stopLoss = new LocalBracket(context, CloseOrderType.StopLoss, settings.StopLossValue, quantityAbsolute, basisPrice)
            {
                GroupId = groupId
            };
            stopLoss.Initialize();

            takeProfit = new LocalBracket(context, CloseOrderType.TakeProfit, settings.TakeProfitValue, quantityAbsolute, basisPrice)
            {
                GroupId = groupId
            };
            takeProfit.Initialize();
        }


        public bool TryExecute(double marketPrice)
        {
            // The stop loss is checked first, so if both conditions hold for the same price only
            // the stop loss executes. A fired bracket has already removed its own order, so it is
            // just dropped while the other is cancelled.
            if (stopLoss != null && stopLoss.TryExecute(marketPrice))
            {
                stopLoss = null;
                takeProfit?.Cancel();
                takeProfit = null;

                return true;
            }

            if (takeProfit != null && takeProfit.TryExecute(marketPrice))
            {
                takeProfit = null;
                stopLoss?.Cancel();
                stopLoss = null;

                return true;
            }

            return false;
        }

        public void Cancel()
        {
            stopLoss?.Cancel();
            stopLoss = null;

            takeProfit?.Cancel();
            takeProfit = null;
        }

        public void OnLocalOrderRemoved(LocalOrder localOrder)
        {
            // Removing either bracket's local order tears down the whole tier. Ids of other orders
            // do not match and are ignored, and a bracket that already removed its order has a
            // null id.
            var contains = stopLoss?.LocalOrderId == localOrder.Id || takeProfit?.LocalOrderId == localOrder.Id;
            if (contains == false)
                return;

            stopLoss?.Cancel();
            stopLoss = null;

            takeProfit?.Cancel();
            takeProfit = null;
        }


        public override string ToString()
        {
            return $"{name}. SL {stopLoss?.FormatValue()}; TP {takeProfit?.FormatValue()}";
        }
    }
}
