/*
 * Swap clearing: each time clearing starts, it computes a swap fee for every position in every
 * group and passes it to that group's 낿 together with the position id. The fee comes from a
 * FeeCalculator built once from the settings. It never returns messages; its only effect is on the
 * position keepers. While clearing continues, and when it ends, nothing is charged.
 */
using System;
using System.Collections.Generic;
using EmulatorBasedHelper;
using TradingEmulator.PositionKeeping;
using TradingEmulator.OrderMatching;
using TradingEmulator.EmulatorApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator.Clearing
{
    internal sealed class SwapClearingManager : ClearingManagerBase
    {
        #region Private fields

        /// <summary>
        /// Built once from the settings in the constructor and reused for every position and every
        /// clearing.
        /// </summary>
        private readonly FeeCalculator swapCalculator;
        
        #endregion

        #region Constructors

        public SwapClearingManager(MessageSessionsContainer sessionsContainer, FeeCalculationSettings feeCalculationSettings) : base(sessionsContainer)
        {
            swapCalculator = FeeCalculator.Create(feeCalculationSettings);
        }

        #endregion

        internal override IEnumerable<Message> 낿(DomWrapper dom, IEnumerable<PositionKeeper> positionGroups, OrderMatching.OrderMatchingEngine requestProcessor, ICollection<DomWrapper> additionalQuotes)
        {
            var isClearingNow = IsActivateClearing(dom);

            if (IsClearingNow != isClearingNow)
            {
                if (isClearingNow)
                {
                    foreach (var group in positionGroups)
                    {
                        foreach (var item in group.AllPositions)
                        {
                            // Fee depends on the position quantity with a fixed third argument of
                            // 1. It is charged once per entry into clearing, not once per quote
                            // while clearing lasts.
                            var swapItem = swapCalculator.CalculateFee(
                                item.Quantity,
                                PositionImpactType.Swap,
                                1d);

                            group.낿(item.PositionId, swapItem);
                        }
                    }
                }

                // The flag is stored on both transitions, so the next clearing session can charge
                // again.
                IsClearingNow = isClearingNow;
            }

            return Array.Empty<Message>();
        }
    }
}
