/*
 * Splits the net filled quantity of the main order across up to three bracket tiers and forwards
 * market price and basis price changes to them. The first fill of a cycle builds tiers from the
 * enabled tier settings, and later fills only resize the tiers that are still live. A tier slot is
 * cleared when its tier is empty or executes at the current market price. Once every slot is null,
 * the base class decides whether to wait for more of the main order or to stop processing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LocalBracketsPlacingStrategy.Extensions;
using LocalBracketsPlacingStrategy.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.LocalOrders;
using TradingPlatform.BusinessLayer.Utils;

namespace LocalBracketsPlacingStrategy.Processors
{
    internal class AdvancedLocalBracketsProcessor : LocalBracketsProcessor
    {
        /// <summary>
        /// Three fixed slots, indexed like Context.TiersSettings; a null slot means the tier was
        /// never enabled, has executed, or became empty.
        /// </summary>
        private readonly LocalBracketsTier[] tiers;

        private protected override double BasisPrice
        {
            get => base.BasisPrice;
            // Skips repeated values so the log and the tier updates happen only on a real change,
            // then pushes the new basis to every live tier.
            set
            {
                if (BasisPrice == value)
                    return;

                base.BasisPrice = value;
                Context.Logger.LogInfo($"Basis price = {Symbol.FormatPrice(BasisPrice)}");

                foreach (var tier in ExistingTiers)
                    tier.BasisPrice = BasisPrice;
            }
        }

        /// <summary>
        /// Live tiers only, so the setter and EndProcessing never touch cleared slots.
        /// </summary>
        private IEnumerable<LocalBracketsTier> ExistingTiers => tiers.Where(t => t != null);

        public AdvancedLocalBracketsProcessor(LocalBracketsContext context)
            : base(context)
        {
            tiers = new LocalBracketsTier[3];
        }

        /// <summary>
        /// Live tiers are cancelled before the base unsubscribes from events and releases the
        /// blocked Process call.
        /// </summary>
        private protected override void EndProcessing()
        {
            foreach (var tier in ExistingTiers)
                tier.Cancel();

            base.EndProcessing();
        }

        private protected override void OnMarketPriceUpdated()
        {
            // A tier that is empty or executes at this price is dropped, and once the last slot is
            // null the base either ends processing or clears fills for another cycle.
            for (int i = 0; i < tiers.Length; i++)
            {
                var tier = tiers[i];

                if (tier != null &&
                    (tier.IsEmpty || tier.TryExecute(MarketPrice)))
                {
                    tiers[i] = null;
                    if (tiers.All(t => t == null))
                        CheckContinueOrEndProcessing();
                }
            }
        }

        private protected override void OnFilledQuantityUpdated()
        {
            var filledQuantity = FilledQuantity;
            if (filledQuantity <= 0d)
                return;

            var quantities = CalculateQuantity(filledQuantity);

            // All slots null means a new cycle: the first fill, or the first fill after the base
            // cleared its fills. Tiers are then built from enabled settings; otherwise existing
            // tiers are only resized.
            if (tiers.All(t => t == null))
            {
                for (int i = 0; i < Context.TiersSettings.Length; i++)
                {
                    var settings = Context.TiersSettings[i];
                    if (settings.Enabled)
                        tiers[i] = new LocalBracketsTier(Context, settings, quantities[i], BasisPrice);
                }
            }
            else
            {
                for (int i = 0; i < tiers.Length; i++)
                {
                    var tier = tiers[i];
                    if (tier != null)
                        tier.QuantityAbsolute = quantities[i];
                }
            }
        }

        private protected override void OnLocalOrderRemoved(LocalOrder localOrder)
        {
            for (int i = 0; i < tiers.Length; i++)
            {
                var tier = tiers[i];
                if (tier == null)
                    continue;

                tier.OnLocalOrderRemoved(localOrder);
                if (tier.IsEmpty)
                    tiers[i] = null;
            }

            base.OnLocalOrderRemoved(localOrder);
        }

        /// <summary>
        /// Percents come from settings for a new cycle, or from the live tiers otherwise. Every
        /// share except the largest is rounded with RoundToIncrement to the lot step and floored at
        /// MinLot, and the largest share takes the remainder so the parts sum to the quantity.
        /// Example with lot step and MinLot 1: quantity 10 with percents 20, 30 and 50 gives 2 and
        /// 3, and the last tier gets 10 - 5 = 5.
        /// </summary>
        private double[] CalculateQuantity(double quantity)
        {
            var tierQuantities = new TierQuantity[3];

            if (tiers.All(t => t == null))
            {
                // Position is being opened, use values from settings
                for (int i = 0; i < Context.TiersSettings.Length; i++)
                {
                    var settings = Context.TiersSettings[i];
                    if (settings.Enabled)
                        tierQuantities[i] = new TierQuantity(settings.QuantityPercent);
                }
            }
            else
            {
                for (int i = 0; i < tiers.Length; i++)
                {
                    var tier = tiers[i];
                    if (tier != null)
                        tierQuantities[i] = new TierQuantity(tier.QuantityPercent);
                }
            }

            // Ascending order puts the largest percent last, so that tier absorbs the rounding
            // remainder.
            var orderedTierQuantities = tierQuantities
                .Where(i => i != null)
                .OrderBy(i => i.QuantityPercent)
                .ToArray();

            double total = 0d;
            for (int i = 0; i < orderedTierQuantities.Length; i++)
            {
                var tierQuantity = orderedTierQuantities[i];

                if (i == orderedTierQuantities.Length - 1)
                {
                    tierQuantity.QuantityAbsolute = quantity - total;
                }
                else
                {
                    var roundedQuantity = (quantity * tierQuantity.QuantityPercent / 100d)
                        .RoundToIncrement(Context.InitialParameters.Symbol.LotStep);
                    // The MinLot floor can raise small shares, which lowers what is left for the
                    // last tier.
                    roundedQuantity = Math.Max(roundedQuantity, Context.InitialParameters.Symbol.MinLot);

                    tierQuantity.QuantityAbsolute = roundedQuantity;
                    total += roundedQuantity;
                }
            }

            // Results return to their original slot indexes, and empty slots become NaN. Callers
            // read only the indexes of enabled settings or live tiers.
            return tierQuantities
                .Select(i => i?.QuantityAbsolute ?? double.NaN)
                .ToArray();
        }

        /// <summary>
        /// Pairs a tier's percent with the absolute quantity computed for it in one call.
        /// </summary>
        private class TierQuantity
        {
            public double QuantityPercent { get; }
            public double QuantityAbsolute { get; set; }

            public TierQuantity(double quantityPercent)
            {
                QuantityPercent = quantityPercent;
            }
        }
    }
}
