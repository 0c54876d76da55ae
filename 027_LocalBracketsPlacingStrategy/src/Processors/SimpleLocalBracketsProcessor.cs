/*
 * Keeps one stop-loss and one take-profit bracket, each sized to the whole net filled quantity and
 * bound to the shared basis price. When either one executes at the market price, the other is
 * cancelled and the base decides whether more of the main order remains to protect. Removing a
 * bracket's local order cancels that bracket and disables its settings, so later fills do not
 * recreate it.
 */
using LocalBracketsPlacingStrategy.Extensions;
using LocalBracketsPlacingStrategy.Models;
using TradingPlatform.BusinessLayer.LocalOrders;

namespace LocalBracketsPlacingStrategy.Processors
{
    internal class SimpleLocalBracketsProcessor : LocalBracketsProcessor
    {
        private LocalBracket stopLoss;
        private LocalBracket takeProfit;

        private protected override double BasisPrice
        {
            get => base.BasisPrice;
            set
            {
                // Only real changes are forwarded, and only to the brackets that exist.
                if (BasisPrice == value)
                    return;

                base.BasisPrice = value;
                Context.Logger.LogInfo($"Basis price = {Symbol.FormatPrice(BasisPrice)}");

                if (stopLoss != null)
                    stopLoss.BasisPrice = BasisPrice;

                if (takeProfit != null)
                    takeProfit.BasisPrice = BasisPrice;
            }
        }

        public SimpleLocalBracketsProcessor(LocalBracketsContext context)
            : base(context)
        {
        }

        private protected override void EndProcessing()
        {
            stopLoss?.Cancel();
            takeProfit?.Cancel();

            base.EndProcessing();
        }

        private protected override void OnMarketPriceUpdated()
        {
            // Stop-loss is checked first, so when both could execute on one price only the
            // stop-loss does; the other leg is then cancelled.
            if (stopLoss != null && stopLoss.TryExecute(MarketPrice))
            {
                stopLoss = null;
                takeProfit?.Cancel();
                takeProfit = null;

                CheckContinueOrEndProcessing();
            }
            else if (takeProfit != null && takeProfit.TryExecute(MarketPrice))
            {
                takeProfit = null;
                stopLoss?.Cancel();
                stopLoss = null;

                CheckContinueOrEndProcessing();
            }
        }

        private protected override void OnFilledQuantityUpdated()
        {
            var filledQuantity = FilledQuantity;
            if (filledQuantity <= 0d)
                return;

            // The first fill creates and initializes a bracket, and later fills only resize it to
            // the new net quantity.
            if (Context.StopLossSettings.Enabled)
            {
                if (stopLoss == null)
                {
                    stopLoss = new SimpleLocalBracket(Context, Context.StopLossSettings, filledQuantity, BasisPrice);
                    stopLoss.Initialize();
                }
                else
                    stopLoss.Quantity = filledQuantity;
            }

            if (Context.TakeProfitSettings.Enabled)
            {
                if (takeProfit == null)
                {
                    takeProfit = new SimpleLocalBracket(Context, Context.TakeProfitSettings, filledQuantity, BasisPrice);
                    takeProfit.Initialize();
                }
                else
                    takeProfit.Quantity = filledQuantity;
            }
        }

        private protected override void OnLocalOrderRemoved(LocalOrder localOrder)
        {
            if (stopLoss?.LocalOrderId == localOrder.Id)
            {
                stopLoss?.Cancel();
                stopLoss = null;

                // Disabling the setting keeps OnFilledQuantityUpdated from creating a replacement
                // stop-loss.
                Context.StopLossSettings.Enabled = false;
            }

            if (takeProfit?.LocalOrderId == localOrder.Id)
            {
                takeProfit?.Cancel();
                takeProfit = null;

                Context.TakeProfitSettings.Enabled = false;
            }

            // With both legs gone the cycle is over, just as after an execution.
            if (stopLoss == null && takeProfit == null)
                CheckContinueOrEndProcessing();

            base.OnLocalOrderRemoved(localOrder);
        }
    }
}
