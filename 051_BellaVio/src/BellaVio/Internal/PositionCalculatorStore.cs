/*
 * Holds one PositionCalculator per position key in a ConcurrentDictionary, creating a calculator
 * on the first Add or TryGet for that key. Add seeds the calculator with the position's price and
 * signed quantity as an initial lot, skipping positions that lack either value or have zero
 * quantity. Clear and Dispose empty each calculator's lots before emptying the dictionary.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using 낭;
using BellaVio.API.Contracts;

namespace BellaVio.Internal {
    internal class PositionCalculatorStore : IDisposable {

        private readonly IDictionary<string, PositionCalculator> calculators;

        public PositionCalculatorStore() => calculators = new ConcurrentDictionary<string, PositionCalculator>();

        internal void Add(string positionKey, PositionEntry position) {

            if (!calculators.TryGetValue(positionKey, out PositionCalculator calculator)) {

                calculators[positionKey] = calculator = new PositionCalculator();
            }
            if (position.Price.HasValue && position.Quantity.HasValue && position.Quantity != 0) {

                calculator.Add(position.Price.Value, position.Quantity.Value, true);
            }
        }

        /// <summary>
        /// A missing key is not a failure here: a new empty calculator is stored and handed back,
        /// so callers get one even for an unseen key.
        /// </summary>
        internal bool TryGet(string positionKey, out PositionCalculator calculator) {

            if (!calculators.TryGetValue(positionKey, out calculator)) {

                calculators[positionKey] = calculator = new PositionCalculator();
            }
            return calculator != null;
        }

        internal void Clear() {

            foreach (PositionCalculator calculator in calculators.Values) {

                calculator.Clear();
            }
            calculators.Clear();
        }

        public void Dispose() {

            foreach (PositionCalculator calculator in calculators.Values) {

                calculator.Dispose();
            }
            calculators.Clear();
        }
    }
}
