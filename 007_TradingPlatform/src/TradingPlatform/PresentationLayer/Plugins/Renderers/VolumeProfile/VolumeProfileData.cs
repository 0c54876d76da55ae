/*
 * Turns the per-price figures of a VolumeAnalysisData into an ordered list of price levels and
 * summary values for one analysis field. Create can limit prices to a window, sort them and pad
 * gaps with empty levels at tick spacing. While doing so it tracks the largest, second-largest and
 * smallest values with their list indices, the price bounds and the running totals.
 * GetValueAreaRange starts at the largest level and widens outward until a given percent of the
 * total chosen by GetTotal is covered, so it relies on the indices and totals Create filled in.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    partial class VolumeProfileData
    {
        /// <summary>
        /// Levels in the order Create builds them: the given prices, sorted if asked, with padding
        /// levels between them. Every index field points into this list.
        /// </summary>
        System.Collections.Generic.List<난.VolumeProfilePriceLevel> dataItems;
        /// <summary>
        /// Largest level value seen, starting at zero; for delta fields this is the largest
        /// absolute value.
        /// </summary>
        double maxItem;
        int maxItemIndex;
        double minItem;
        int minItemIndex;
        /// <summary>
        /// Runner-up to maxItem, kept so the second-highest level is known without another pass.
        /// </summary>
        double maxItem2;
        int maxItemIndex2;
        double highestPrice;
        double lowestPrice;
        /// <summary>
        /// Holds the field total of the whole data or of the price window; deltaTotal and
        /// percentTotal are sums built in Create, and GetTotal picks one of the three.
        /// </summary>
        double total;
        double deltaTotal;
        double percentTotal;
        TradingPlatform.BusinessLayer.VolumeAnalysisField field;
        bool includeEmptyLevels;
        public System.Collections.Generic.List<난.VolumeProfilePriceLevel> DataItems
        {
            get { return dataItems; }
            set { dataItems = value; }
        }

        public double MaxItem
        {
            get { return maxItem; }
            set { maxItem = value; }
        }
        public int MaxItemIndex
        {
            get { return maxItemIndex; }
            set { maxItemIndex = value; }
        }
        public double MinItem
        {
            get { return minItem; }
            set { minItem = value; }
        }
        public int MinItemIndex
        {
            get { return minItemIndex; }
            set { minItemIndex = value; }
        }
        public double MaxItem2
        {
            get { return maxItem2; }
            set { maxItem2 = value; }
        }
        public int MaxItemIndex2
        {
            get { return maxItemIndex2; }
            set { maxItemIndex2 = value; }
        }
        public double HighestPrice
        {
            get { return highestPrice; }
            set { highestPrice = value; }
        }
        public double LowestPrice
        {
            get { return lowestPrice; }
            set { lowestPrice = value; }
        }
        public double Total
        {
            get { return total; }
            set { total = value; }
        }
        public double DeltaTotal
        {
            get { return deltaTotal; }
            set { deltaTotal = value; }
        }
        public double PercentTotal
        {
            get { return percentTotal; }
            set { percentTotal = value; }
        }
        public TradingPlatform.BusinessLayer.VolumeAnalysisField Field
        {
            get { return field; }
            private set { field = value; }
        }
        public bool IncludeEmptyLevels
        {
            get { return includeEmptyLevels; }
            private set { includeEmptyLevels = value; }
        }
        /// <summary>
        /// The price bounds start at opposite extremes so the first real price sets both; with no
        /// prices they keep these values.
        /// </summary>
        private VolumeProfileData()
        {
            LowestPrice = double.MaxValue;
            HighestPrice = double.MinValue;
            MaxItemIndex = 0;
        }
        /// <summary>
        /// Widens one level at a time toward the larger neighbour until the range around the
        /// largest level covers the given percent of GetTotal.
        /// </summary>
        internal 난.난낵 GetValueAreaRange(double percent)
        {
            int lowIndex;
            int highIndex = lowIndex = MaxItemIndex;
            if (percent == 100d)
            {
                lowIndex = 0;
                highIndex = DataItems.Count - 1;
            }
            else
            {
                // MaxItem is already inside the range, so only the rest must be gathered. Example:
                // values 2,5,9,4,1 with the max at index 2, total 21 and percent 70 give a target
                // of 14.7, so remaining is 5.7.
                double remaining = percent / 100.0 * this.GetTotal() - MaxItem;
                int previousLowIndex = lowIndex;
                int previousHighIndex = highIndex;
                // If MaxItem alone covers the target, the loop never runs and the range is just
                // MaxItemIndex.
                while (remaining > 0.0)
                {
                    previousLowIndex = lowIndex;
                    previousHighIndex = highIndex;
                    double lowSum = 0.0;
                    double highSum = 0.0;
                    // Both sides step out tentatively; the side not taken is rolled back below so
                    // its level is tried again next round.
                    lowIndex--;
                    if (lowIndex >= 0)
                    {
                        double lowValue = DataItems[lowIndex].Item.GetValue(Field);
                        // With padding enabled, an empty level below is stepped over: this round
                        // ends with lowIndex moved and highIndex unchanged.
                        if (lowValue == 0.0 && IncludeEmptyLevels) continue;
                        if (lowValue < 0.0)
                        {
                            lowValue = Math.Abs(lowValue);
                        }
                        lowSum += lowValue;
                    }
                    highIndex++;
                    if (highIndex < DataItems.Count)
                    {
                        double highValue = DataItems[highIndex].Item.GetValue(Field);
                        if (highValue == 0.0 && IncludeEmptyLevels)
                        {
                            // An empty level above is stepped over too, but the level found below
                            // in this round is still counted and both indices stay moved.
                            remaining -= lowSum;
                            continue;
                        }
                        if (highValue < 0.0)
                        {
                            highValue = Math.Abs(highValue);
                        }
                        highSum += highValue;
                    }
                    // Ties go to the lower side. In the example, round one compares 5 below with 4
                    // above, takes the 5 (remaining 0.7) and resets highIndex to 2.
                    if (lowSum >= highSum && lowSum != 0.0)
                    {
                        remaining -= lowSum;
                        highIndex = previousHighIndex;
                    }
                    // Round two compares 2 below with 4 above, takes the 4 (remaining -3.3) and
                    // resets lowIndex to 1, giving the range 1 to 3.
                    if (lowSum < highSum && highSum != 0.0)
                    {
                        remaining -= highSum;
                        lowIndex = previousLowIndex;
                    }
                    // An index can sit one past an edge after a step, so both are clamped before
                    // returning.
                    if (remaining <= 0.0)
                    {
                        if (highIndex >= DataItems.Count) highIndex = DataItems.Count - 1;
                        if (lowIndex <= 0)
                        {
                            lowIndex = 0;
                        }
                        break;
                    }
                    // Both sides ran past the data without reaching the target, so the whole list
                    // is returned.
                    if (highIndex >= DataItems.Count && lowIndex < 0)
                    {
                        lowIndex = 0;
                        highIndex = DataItems.Count - 1;
                        break;
                    }
                }
            }
            return new 난.난낵(lowIndex, highIndex);
        }
        /// <summary>
        /// The price window is used only if both bounds are given. tickSize matters only with
        /// includeEmptyLevels, and at its NaN default nothing is padded, because any comparison
        /// with NaN is false.
        /// </summary>
        internal static VolumeProfileData Create(VolumeAnalysisData data, TradingPlatform.BusinessLayer.VolumeAnalysisField field, bool sort = true, double minPrice = double.MaxValue, double maxPrice = double.MinValue, bool includeEmptyLevels = false, double tickSize = double.NaN)
        {
            bool IsInRange(double levelPrice) => levelPrice >= minPrice && levelPrice <= maxPrice;
            // Counts positions in DataItems, padding included, so it starts before the first slot.
            int index = -1;
            VolumeProfileData result = new VolumeProfileData
            {
                DataItems = new List<난.VolumeProfilePriceLevel>(),
                Total = data.Total.GetValue(field),
                Field = field,
                IncludeEmptyLevels = includeEmptyLevels
            };
            List<double> prices = data.PriceLevels.Keys.ToList();
            // With both bounds given, the result is rebuilt with Total summed over the in-range
            // levels instead of the data total.
            if (minPrice != double.MaxValue && maxPrice != double.MinValue)
            {
                prices = prices.Where(IsInRange).ToList();
                double rangeTotal = 0;
                foreach (KeyValuePair<double, VolumeAnalysisItem> level in data.PriceLevels)
                {
                    if (level.Key < minPrice) continue;
                    if (level.Key > maxPrice) continue;
                    rangeTotal += level.Value.GetValue(field);
                }
                result = new VolumeProfileData
                {
                    DataItems = new List<난.VolumeProfilePriceLevel>(),
                    Total = rangeTotal,
                    Field = field,
                    IncludeEmptyLevels = includeEmptyLevels
                };
            }
            if (sort)
            {
                prices.Sort();
            }
            #region priceLevel without trades items
            // Starting from the first price makes the first step zero, so nothing is padded before
            // it.
            double previousPrice = prices.FirstOrDefault();
            foreach (double price in prices)
            {
                index++;
                if (includeEmptyLevels)
                {
                    // The subtraction is done in decimal so that steps such as 0.1 come out exact
                    // rather than carrying binary rounding error.
                    double priceStep = (double)((decimal)price - (decimal)previousPrice);
                    if (priceStep > tickSize)
                    {
                        // Example: previous 100.00, price 100.50, tick 0.25: the step is two
                        // ticks, so one level at 100.25 is added.
                        int missingLevels = (int)Math.Round(priceStep / tickSize, MidpointRounding.AwayFromZero) - 1;
                        double emptyPrice = (double)((decimal)previousPrice + (decimal)tickSize);
                        for (int j = 0; j < missingLevels; j++)
                        {
                            // Padding levels hold a zeroed item and skip the totals, extremes and
                            // price-bound updates below.
                            result.DataItems.Add(new 난.VolumeProfilePriceLevel(emptyPrice, CreateEmptyItem()));
                            emptyPrice += tickSize;
                            index++;
                        }
                    }
                }
                #endregion
                previousPrice = price;
                double value = data.PriceLevels[price].GetValue(field);
                result.DataItems.Add(new 난.VolumeProfilePriceLevel(price, data.PriceLevels[price]));
                // Delta values count by their absolute size, both in DeltaTotal and in the max and
                // min checks below.
                if (IsDeltaField(field))
                {
                    value = Math.Abs(value);
                    result.DeltaTotal += value;
                }

                // A field in both lists adds to both totals; GetTotal checks delta first.
                if (IsPercentField(field))
                {
                    result.PercentTotal += value;
                }
                // A new maximum pushes the old one down to second place. Example: values 5, 8, 3
                // give MaxItem 8 at index 1 and MaxItem2 5 at index 0, and the 3 changes neither.
                if (result.MaxItem < value)
                {
                    if (result.MaxItem2 < result.MaxItem)
                    {
                        result.MaxItem2 = result.MaxItem;
                        result.MaxItemIndex2 = result.MaxItemIndex;
                    }
                    result.MaxItem = value;
                    result.MaxItemIndex = index;
                }
                else if (result.MaxItem2 < value)
                {
                    result.MaxItem2 = value;
                    result.MaxItemIndex2 = index;
                }
                // MinItem starts at zero, so only a negative value moves it.
                if (result.MinItem > value)
                {
                    result.MinItem = value;
                    result.MinItemIndex = index;
                }
                if (result.HighestPrice < price)
                {
                    result.HighestPrice = price;
                }
                if (result.LowestPrice > price)
                {
                    result.LowestPrice = price;
                }
            }
            return result;
        }
        static bool IsPercentField(TradingPlatform.BusinessLayer.VolumeAnalysisField analysisField)
        {
            return analysisField == (VolumeAnalysisField)11 || analysisField == (VolumeAnalysisField)12 || analysisField == (VolumeAnalysisField)14 || analysisField == (VolumeAnalysisField)17 || analysisField == (VolumeAnalysisField)18 || analysisField == (VolumeAnalysisField)16 || analysisField == (VolumeAnalysisField)19;
        }
        static bool IsDeltaField(TradingPlatform.BusinessLayer.VolumeAnalysisField analysisField)
        {
            return analysisField == (VolumeAnalysisField)13 || analysisField == (VolumeAnalysisField)14;
        }
        /// <summary>
        /// Picks the total that GetValueAreaRange measures against, matching the sum Create built
        /// for this kind of field.
        /// </summary>
        double GetTotal()
        {
            if (IsDeltaField(Field))
            {
                return DeltaTotal;
            }
            if (IsPercentField(Field))
            {
                return PercentTotal;
            }
            return Total;
        }
        /// <summary>
        /// All trade and volume counters are set to zero, so a padding level carries no trades or
        /// volume.
        /// </summary>
        static TradingPlatform.BusinessLayer.VolumeAnalysisItem CreateEmptyItem()
        {
            return new TradingPlatform.BusinessLayer.VolumeAnalysisItem
            {
                Trades = 0,
                BuyTrades = 0,
                SellTrades = 0,
                Volume = 0,
                BuyVolume = 0,
                SellVolume = 0,
                MaxOneTradeVolume = 0,
                MinDelta = 0,
                MaxDelta = 0
            };
        }
    }
}
