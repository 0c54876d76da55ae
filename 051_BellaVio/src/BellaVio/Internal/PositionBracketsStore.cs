/*
 * Keeps one PositionBrackets per position ID in a plain dictionary. Add ignores a position already
 * present, so its tracked IDs are not reset, and Remove clears the entry's take-profit and
 * stop-loss sets before dropping it. Update passes a strategy order to the entry whose key equals
 * the order's Symbol, ignoring orders with a null Symbol or no matching key.
 */
using System.Collections.Generic;
using 낭;

namespace BellaVio.Internal {
    internal class PositionBracketsStore {

        private readonly IDictionary<string, PositionBrackets> brackets;

        public PositionBracketsStore() => brackets = new Dictionary<string, PositionBrackets>();

        internal void Add(string positionId, string symbolId) {

            if (brackets.ContainsKey(positionId)) {

                return;
            }
            brackets[positionId] = new PositionBrackets(positionId, symbolId);
        }

        internal void Remove(string positionId) {

            if (!brackets.TryGetValue(positionId, out PositionBrackets positionBrackets)) {

                return;
            }
            positionBrackets.Clear();
            brackets.Remove(positionId);
        }

        internal bool TryGet(string positionId, out PositionBrackets positionBrackets) => brackets.TryGetValue(positionId, out positionBrackets);

        internal void Update(StrategyOrder order) {

            if (order.Symbol == null) {

                return;
            }
            if (!brackets.TryGetValue(order.Symbol, out PositionBrackets positionBrackets)) {

                return;
            }
            positionBrackets.Update(order);
        }
    }
}
