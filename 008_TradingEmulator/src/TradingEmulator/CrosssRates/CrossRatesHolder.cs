/*
 * Keeps currency quotes and turns them into a full table of cross rates between every known
 * currency. UpdateCrossPrice stores a quote and gives each new currency a dense index. Update
 * builds a square matrix from the quotes and their reciprocals, fills missing pairs through
 * intermediate currencies in CalcMatrix, and publishes a flat array. GetCrossPrice searches only
 * that published array, so a new quote is seen only after the next Update.
 */
using System.Collections.Generic;
using TradingEmulator.EmulatorApi;

namespace TradingEmulator.CrosssRates
{
    public sealed class CrossRatesHolder : IGetCrossPrice
    {
        /// <summary>
        /// Snapshot built by Update with n×n entries in row-major order; it is replaced as a whole,
        /// never edited in place.
        /// </summary>
        private CrossRates[] crossRates;
        /// <summary>
        /// Latest quote per pair, keyed by the two codes concatenated, so a new quote for the same
        /// pair replaces the old one.
        /// </summary>
        private readonly Dictionary<string, CrossRates> crossRatesDictionary;
        /// <summary>
        /// Currency code to matrix index; indices run 0..n-1 in order of first appearance and match
        /// positions in indexToCurrency.
        /// </summary>
        private readonly Dictionary<string, int> currencyToIndex;
        private readonly List<string> indexToCurrency;



        /// <summary>
        /// Initializes a new instance of the <see cref="CrossRatesHolder"/> class.
        /// Создает кросс-курсы всегда в пустом состоянии
        /// </summary>
        public CrossRatesHolder()
        {
            this.crossRatesDictionary = new Dictionary<string, CrossRates>();
            this.currencyToIndex = new Dictionary<string, int>();
            this.indexToCurrency = new List<string>();
            this.crossRates = new CrossRates[0];
        }

        /// <summary>
        /// Получает значение кросс-курса. 
        /// </summary>
        /// <param name="cur1">Первая валюта.</param>
        /// <param name="cur2">Вторая валюта.</param>
        /// <returns>Возвращает кросс-курс или 1, если он неизвестен</returns>
        public double GetCrossPrice(string cur1, string cur2)
        {
            // Null or empty codes give 1.0, as do pairs missing from the snapshot, which before
            // the first Update is every pair.
            if (string.IsNullOrEmpty(cur1) || string.IsNullOrEmpty(cur2))
                return 1.0;

            // Linear scan over all n×n entries of the last snapshot.
            for (var i = 0; i < this.crossRates.Length; i++)
            {
                var crossRate = this.crossRates[i];
                if (crossRate.Cur1 == cur1 && crossRate.Cur2 == cur2)
                    return crossRate.Value;
            }

            return 1.0;
        }

        /// <summary>
        /// A currency already known is ignored; otherwise its index is the current count, e.g. a
        /// third currency gets 2, keeping both maps aligned.
        /// </summary>
        internal void AddMissingCurrency(string currency)
        {
            lock (this.currencyToIndex)
            {
                if (!this.currencyToIndex.ContainsKey(currency))
                {
                    this.currencyToIndex[currency] = this.currencyToIndex.Count;
                    this.indexToCurrency.Add(currency);
                }
            }
        }

        public void UpdateCrossPrice(string cur1, string cur2, double price)
        {
            if (string.IsNullOrEmpty(cur1) || string.IsNullOrEmpty(cur2))
                return;

            // Both currencies get indices before the quote is stored, so Update can always look
            // them up.
            this.AddMissingCurrency(cur1);
            this.AddMissingCurrency(cur2);

            lock (this.crossRatesDictionary)
            {
                this.crossRatesDictionary[cur1 + cur2] = new CrossRates
                {
                    Cur1 = cur1,
                    Cur2 = cur2,
                    Value = price
                };
            }
        }

        internal void Update()
        {
            // The size is read under the same lock as the quotes, so every quoted currency has an
            // index within the matrix bounds.
            int currenciesCount;
            double[,] matrix;
            bool[,] transitKnown;
            lock (this.crossRatesDictionary)
            {
                currenciesCount = this.currencyToIndex.Count;
                matrix = new double[currenciesCount, currenciesCount];
                transitKnown = new bool[currenciesCount, currenciesCount];
                foreach (var item in this.crossRatesDictionary.Values)
                {
                    // Zero and negative quotes are skipped; NaN is not ≤ 0, so it reaches the
                    // branch below.
                    if (item == null || item.Value <= 0)
                        continue;

                    lock (this.currencyToIndex)
                    {
                        var cur1ToIndex = this.currencyToIndex[item.Cur1];
                        var cur2ToIndex = this.currencyToIndex[item.Cur2];

                        // A NaN quote marks the pair as known at 1.0 in both directions.
                        if (double.IsNaN(item.Value))
                            matrix[cur2ToIndex, cur1ToIndex] = matrix[cur1ToIndex, cur2ToIndex] = 1.0;
                        else
                        {
                            matrix[cur1ToIndex, cur2ToIndex] = item.Value;
                            // The reverse rate is the reciprocal, computed in decimal, e.g. 0.8
                            // gives 1.25.
                            matrix[cur2ToIndex, cur1ToIndex] = (double)(1m / (decimal)item.Value);
                        }

                        // set direct flags
                        transitKnown[cur1ToIndex, cur2ToIndex] = false;
                        transitKnown[cur2ToIndex, cur1ToIndex] = true;
                    }
                }
            }

            // Once all quoted pairs are in, the closure fills pairs that have no quote.
            CalcMatrix(matrix, transitKnown);


            // Entry (i, j) sits at i*n+j, e.g. with 3 currencies (1, 2) is at index 5.
            var rets = new CrossRates[currenciesCount * currenciesCount];

            for (var i = 0; i < currenciesCount; i++)
            {
                var cur1 = this.indexToCurrency[i];

                for (var j = 0; j < currenciesCount; j++)
                {
                    var rate = rets[i * currenciesCount + j] = new CrossRates();

                    var cur2 = this.indexToCurrency[j];
                    var value = matrix[i, j];
                    // Pairs still 0 after the closure have no path through quotes and are stored
                    // as 1.0, the same default GetCrossPrice uses.
                    if (value <= 0)
                        value = 1.0;

                    rate.Cur1 = cur1;
                    rate.Cur2 = cur2;
                    rate.Value = value;
                    rate.Direct = transitKnown[i, j];
                }
            }

            // A single reference assignment publishes the new array to readers.
            this.crossRates = rets;
        }

        internal void Clear()
        {
            // Only quotes are dropped; currency indices stay, so the next Update still sizes the
            // matrix for every currency seen so far, and the published snapshot stays until then.
            lock (this.crossRatesDictionary)
            {
                this.crossRatesDictionary.Clear();
                this.crossRatesDictionary.Clear();
            }
        }

        /// <summary>
        /// Расчитывает матрицу кросс-курсов.
        /// </summary>
        /// <param name="matrix">Матрица кросс-курсов.</param>
        /// <param name="direct">Определяет, является кросс-курс прямым (то есть для него есть котировка в истории) или нет.</param>
        private static void CalcMatrix(double[,] matrix, bool[,] direct)
        {
            // Fills each zero entry (i, j) with matrix[i, k] * matrix[k, j], using the first
            // intermediate k in loop order that links both legs, as in Floyd–Warshall; entries
            // filled for one k serve later ones, and non-zero entries never change. Example:
            // USD/EUR 0.9 and EUR/GBP 0.85 with no USD/GBP quote give USD/GBP 0.765. Diagonal
            // entries start at 0 and can be filled the same way.
            var n = matrix.GetLength(0);
            for (var k = 0; k < n; k++)
            {
                for (var j = 0; j < n; j++)
                {
                    for (var i = 0; i < n; i++)
                    {
                        var matrixIJ = matrix[i, j];
                        if (matrixIJ != 0.0)
                            continue;

                        var matrixIK = matrix[i, k];
                        if (matrixIK == 0.0)
                            continue;

                        var matrixKJ = matrix[k, j];
                        if (matrixKJ == 0)
                            continue;

                        // The derived pair's flag is true when the flag of either leg is true.
                        matrix[i, j] = matrixIK * matrixKJ; direct[i, j] = direct[i, k] || direct[k, j];
                    }
                }
            }
        }
    }
}
