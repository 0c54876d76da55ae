/*
 * Tracks, for one position, which take-profit and stop-loss orders are outstanding, plus a single
 * combined brackets ID. Strategy IDs are added as orders are placed, and Update drops one when its
 * order reaches Filled, Canceled, Rejected or CancelRejected, so the Allow and Has flags show
 * whether each slot is free or taken. SetBrackets replaces both separate sets with the one
 * brackets ID.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using 낭;

namespace BellaVio.Internal {
    internal class PositionBrackets {

        private readonly string positionId;
        private readonly string symbolId;
        private readonly HashSet<string> takeProfitIds;
        private readonly HashSet<string> stopLossIds;
        private string bracketsId;

        public string SymbolId => symbolId;

        public string PositionId => positionId;

        /// <summary>
        /// A take-profit may be placed only when none is tracked; HasTakeProfit is true for exactly
        /// one, so with two tracked IDs both flags are false.
        /// </summary>
        public bool AllowToPlaceTakeProfit => takeProfitIds.Count == 0;

        public bool HasTakeProfit => takeProfitIds.Count == 1;

        public bool AllowToPlaceStopLoss => stopLossIds.Count == 0;

        public bool HasStopLoss => stopLossIds.Count == 1;

        public bool HasBrackets => !string.IsNullOrEmpty(bracketsId);

        public PositionBrackets(string positionId, string symbolId) {

            this.symbolId = symbolId;
            this.positionId = positionId;
            stopLossIds = new HashSet<string>();
            takeProfitIds = new HashSet<string>();
        }

        internal void AddTakeProfit(string strategyId) => takeProfitIds.Add(strategyId);

        internal void AddStopLoss(string strategyId) => stopLossIds.Add(strategyId);

        /// <summary>
        /// Switching to combined brackets first discards any tracked individual take-profit and
        /// stop-loss IDs.
        /// </summary>
        internal void SetBrackets(string strategyId) {

            takeProfitIds.Clear();
            stopLossIds.Clear();
            bracketsId = strategyId;
        }

        internal void Update(StrategyOrder order) {

            if (!order.StrategyId.HasValue) {

                return;
            }
            if (order.OrderStatus is global::BellaVio.API.ValratecOrderStatus.Filled or global::BellaVio.API.ValratecOrderStatus.Canceled or global::BellaVio.API.ValratecOrderStatus.Rejected or global::BellaVio.API.ValratecOrderStatus.CancelRejected) {

                // The sets hold strings, so the numeric strategy ID is converted first; the
                // stop-loss set is checked before take-profit, and a match ends the update.
                string strategyId = order.StrategyId.Value.ToString();

                if (stopLossIds.Contains(strategyId)) {

                    stopLossIds.Remove(strategyId);
                    return;
                }
                if (takeProfitIds.Contains(strategyId)) {

                    takeProfitIds.Remove(strategyId);
                    return;
                }
                if (bracketsId == strategyId) {

                    bracketsId = null;
                }
            }
        }

        internal string[] GetStopLossIds() => stopLossIds.ToArray();

        internal string[] GetTakeProfitIds() => takeProfitIds.ToArray();

        internal void Clear() {

            stopLossIds.Clear();
            takeProfitIds.Clear();
        }
    }
}
