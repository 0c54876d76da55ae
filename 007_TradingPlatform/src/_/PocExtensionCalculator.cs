/*
 * Tracks point-of-control lines, each at the price of the largest entry in a bar's volume profile,
 * for the last bars chosen by each enabled setting. Each line extends to the right until a later
 * bar's high-to-low range touches its price. Update takes the lock and dispatches by reason to
 * Rebuild, OnNewBar or OnBarUpdated. It then flattens the per-field linked lists, which hold the
 * newest line first, into extensionLines, and ExtensionsLinesInfo copies that list under the same
 * lock. An untouched line keeps TimeEnd at long.MaxValue with isFinished false, and only such
 * lines are tested again as the forming bar's range widens.
 */
#nullable disable
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace 난
{
    internal class PocExtensionCalculator
    {
        private bool isUpdated;
        private readonly object syncRoot;
        private readonly IList<PocExtensionLineInfo> extensionLines;
        private readonly List<ExtensionLineSettings> allSettings;
        private readonly Dictionary<VolumeAnalysisField, LinkedList<PocExtensionLineInfo>> linesByField;
        /// <summary>
        /// Ranges of the forming bar and of recent closed bars, newest first. Rebuild searches them
        /// to find where an older bar's POC was first touched.
        /// </summary>
        private readonly LinkedList<PriceRange> barRanges;
        private IHistoryItem lastBar;
        /// <summary>
        /// Range of the still-forming bar, widened by OnBarUpdated as its high and low move; null
        /// until OnNewBar or OnBarUpdated first runs.
        /// </summary>
        private PriceRange currentBarRange;

        /// <summary>
        /// False while a pass runs and true once it completes; a Rebuild given null data leaves it
        /// unchanged.
        /// </summary>
        public bool IsUpdated { get => isUpdated; private set => isUpdated = value; }

        /// <summary>
        /// Returns a copy of the list so a caller can enumerate it while Update runs. The line
        /// objects themselves are shared, and OnBarUpdated keeps changing their end time and
        /// finished flag.
        /// </summary>
        public IEnumerable<PocExtensionLineInfo> ExtensionsLinesInfo { get { lock (syncRoot) { return extensionLines.ToArray(); } } }

        /// <summary>
        /// The settings are copied into a new list, but the setting objects themselves are kept, so
        /// their flags, counts and fields are read again on each Rebuild and each new bar.
        /// </summary>
        public PocExtensionCalculator(params ExtensionLineSettings[] extensionsSettings)
        {
            allSettings = new List<ExtensionLineSettings>(extensionsSettings.Length);
            allSettings.AddRange(extensionsSettings);
            extensionLines = new List<PocExtensionLineInfo>();
            linesByField = new Dictionary<VolumeAnalysisField, LinkedList<PocExtensionLineInfo>>();
            barRanges = new LinkedList<PriceRange>();
            IsUpdated = false;
            syncRoot = new object();
        }

        public void Update(HistoricalData historicalData, ClusterChartDataSourceUpdateReason updateType)
        {
            lock (syncRoot)
            {
                if (updateType is ClusterChartDataSourceUpdateReason.SettingsChanged)
                {
                    Rebuild(historicalData);
                }
                else if (updateType is ClusterChartDataSourceUpdateReason.ItemCreated)
                {
                    OnNewBar(historicalData);
                }
                else if (updateType is ClusterChartDataSourceUpdateReason.VolumeAnalysisUpdated)
                {
                    OnBarUpdated(historicalData);
                }

                // The flat list is rebuilt after every reason, including reasons not handled
                // above. Lines are grouped by field in dictionary order, newest first within each
                // field.
                extensionLines.Clear();

                foreach (var item in linesByField.Values)
                {
                    extensionLines.AddRange(item);
                }
            }
        }

        private void Rebuild(HistoricalData historicalData)
        {
            if (historicalData == null)
            {
                return;
            }

            IsUpdated = false;
            linesByField.Clear();
            barRanges.Clear();

            // The forming bar's range goes first, so the search below checks it last.
            if (currentBarRange != null)
            {
                barRanges.AddLast(currentBarRange);
            }

            var activeSettings = allSettings.Where(b => b.Enabled && b.ExtendPOCUntilIntersection).ToList();

            if (activeSettings.Count == 0)
            {
                IsUpdated = true;
                return;
            }

            // One pass over the largest count serves every setting. With counts 3 and 5, bars 1 to
            // 5 back from the end are read, and the 3-bar setting adds lines only for bars 1 to 3.
            int maxCount = activeSettings.Max(b => b.NumberOfLastBars);

            // Unless more bars are loaded than the largest count, no lines are built.
            if (maxCount <= 0 || historicalData.Count <= maxCount)
            {
                IsUpdated = true;
                return;
            }

            // Index 0 from the end is the forming bar, so i starts at 1 with the newest closed bar
            // and walks toward older bars.
            for (int i = 1; i < maxCount + 1; i++)
            {
                var item = historicalData[i, SeekOriginHistory.End];
                var va = item.VolumeAnalysisData;

                if (va == null)
                {
                    continue;
                }

                foreach (var setting in activeSettings)
                {
                    if (setting.NumberOfLastBars < 1 || setting.NumberOfLastBars < i)
                    {
                        continue;
                    }

                    // Builds the bar's sorted profile for the setting's field; the entry at
                    // MaxItemIndex is taken as the point of control.
                    var profile = VolumeAnalysisSortedItem.낿(va, setting.Field, true, double.MaxValue, double.MinValue, false, double.NaN);

                    if (profile.DataItems.Count <= 0)
                    {
                        continue;
                    }

                    var poc = profile.DataItems[profile.MaxItemIndex];
                    var isValid = IsValidPoc(setting, poc.Item);

                    if (!linesByField.TryGetValue(setting.Field, out LinkedList<PocExtensionLineInfo> list))
                    {
                        linesByField[setting.Field] = list = new LinkedList<PocExtensionLineInfo>();
                    }

                    long timeEnd = long.MaxValue;
                    bool isFinished = false;

                    if (barRanges.Count > 0)
                    {
                        // At this point barRanges holds only the forming bar and bars newer than
                        // bar i, and its last entry is the bar just after bar i. Searching from
                        // the end finds the first later bar whose range includes the POC price,
                        // and that bar's start time becomes TimeEnd. If no range matches, the line
                        // stays open.
                        for (int j = barRanges.Count - 1; !isFinished && j >= 0; j--)
                        {
                            isFinished = barRanges.ElementAt(j).Contains(poc.Price, out timeEnd);
                        }
                    }

                    // Appending at the end keeps each list newest first, because bars are visited
                    // from newest to oldest.
                    list.AddLast(new PocExtensionLineInfo()
                    {
                        Price = poc.Price,
                        TimeStart = item.TicksLeft,
                        TimeEnd = timeEnd,
                        isFinished = isFinished,
                        IsValid = isValid,
                        Pen = setting.PocPen
                    });
                }

                // The bar's own range is added only after all settings are handled, so it never
                // ends that bar's own POC line.
                barRanges.AddLast(new PriceRange(item[PriceType.High], item[PriceType.Low], item.TicksLeft));
            }

            IsUpdated = true;
        }

        private void OnNewBar(HistoricalData historicalData)
        {
            IsUpdated = false;

            foreach (var item in linesByField.Values)
            {
                // A bar skipped for want of a profile left no line, so a list can be empty.
                if (item.Count > 0)
                {
                    // The lists are newest first, so this drops the oldest line to make room for
                    // the one added below; the oldest range is dropped the same way.
                    item.RemoveLast();
                }
            }

            if (barRanges.Count > 0)
            {
                barRanges.RemoveLast();
            }

            // Index 0 from the end is the bar just opened. Its range starts inverted, with the top
            // at double.MinValue and the bottom at double.MaxValue, so it contains no price until
            // the first Expand sets both ends.
            lastBar = historicalData[0, SeekOriginHistory.End];
            currentBarRange = new PriceRange(double.MinValue, double.MaxValue, lastBar.TicksLeft);

            var activeSettings = allSettings.Where(b => b.Enabled && b.ExtendPOCUntilIntersection).ToList();

            if (activeSettings.Count <= 0)
            {
                IsUpdated = true;
                return;
            }

            // The POC comes from the bar that has just closed, one back from the end, and is added
            // at the front as a new open line.
            var previousBar = historicalData[1, SeekOriginHistory.End];
            var va = previousBar.VolumeAnalysisData;

            foreach (var setting in activeSettings)
            {
                if (!linesByField.TryGetValue(setting.Field, out LinkedList<PocExtensionLineInfo> list))
                {
                    linesByField[setting.Field] = list = new LinkedList<PocExtensionLineInfo>();
                }

                if (va == null)
                {
                    continue;
                }

                var profile = VolumeAnalysisSortedItem.낿(va, setting.Field, true, double.MaxValue, double.MinValue, false, double.NaN);
                // Like Rebuild, this skips a null volume-analysis result or an empty profile.
                if (profile.DataItems.Count <= 0)
                {
                    continue;
                }

                var poc = profile.DataItems[profile.MaxItemIndex];
                var isValid = IsValidPoc(setting, poc.Item);

                list.AddFirst(new PocExtensionLineInfo()
                {
                    Price = poc.Price,
                    TimeStart = previousBar.TicksLeft,
                    TimeEnd = long.MaxValue,
                    isFinished = false,
                    IsValid = isValid,
                    Pen = setting.PocPen
                });
            }

            // Both ranges go to the front to keep barRanges newest first, with the new forming bar
            // ahead of the bar just closed.
            barRanges.AddFirst(new PriceRange(previousBar[PriceType.High], previousBar[PriceType.Low], previousBar.TicksLeft));
            barRanges.AddFirst(currentBarRange);
            IsUpdated = true;
        }

        private void OnBarUpdated(HistoricalData historicalData)
        {
            IsUpdated = false;

            // An update that arrives before any new bar only records the forming bar and its empty
            // range; no line is tested on that call.
            if (lastBar == null)
            {
                lastBar = historicalData[0, SeekOriginHistory.End];
                currentBarRange = new PriceRange(double.MinValue, double.MaxValue, lastBar.TicksLeft);

                return;
            }

            // Lines are tested only when the forming bar's high or low has moved outward. Example:
            // the range is 95 to 105 and the bar now spans 94 to 105. The bottom drops to 94, and
            // an open line at 94.5 becomes finished, with TimeEnd set to the forming bar's start
            // time.
            if (currentBarRange.Expand(lastBar[PriceType.High], lastBar[PriceType.Low]))
            {
                List<PocExtensionLineInfo> possibleIntersectionCandidates = new List<PocExtensionLineInfo>();

                foreach (var item in linesByField.Values)
                {
                    foreach (var line in item)
                    {
                        if (!line.isFinished)
                        {
                            possibleIntersectionCandidates.Add(line);
                        }
                    }
                }

                if (possibleIntersectionCandidates.Count == 0)
                {
                    IsUpdated = true;
                    return;
                }

                foreach (var item in possibleIntersectionCandidates)
                {
                    // A line that the range does not contain gets long.MaxValue as TimeEnd and
                    // stays open.
                    item.isFinished = currentBarRange.Contains(item.Price, out long timeEnd);
                    item.TimeEnd = timeEnd;
                }
            }

            IsUpdated = true;
        }

        /// <summary>
        /// A POC is invalid only when filtering by value is on and its value for the field is below
        /// FilterPOCValue. With a filter of 1000, a value of 800 is invalid and 1000 is valid. A
        /// NaN value fails the less-than test, so it counts as valid.
        /// </summary>
        private bool IsValidPoc(ExtensionLineSettings setting, VolumeAnalysisItem pocItem)
        {
            bool isValid = false;

            if (!setting.UseFiltrationByValue || !(pocItem.GetValue(setting.Field) < setting.FilterPOCValue))
            {
                isValid = true;
            }

            return isValid;
        }
    }

    /// <summary>
    /// Price span and start time of one bar; the top and bottom can only widen, through Expand.
    /// </summary>
    internal class PriceRange
    {
        private double topPrice;
        private double bottomPrice;
        private long time;

        public double TopPrice { get => topPrice; private set => topPrice = value; }

        public double BottomPrice { get => bottomPrice; private set => bottomPrice = value; }

        public long Time { get => time; private set => time = value; }

        public PriceRange(double topPrice, double bottomPrice, long time)
        {
            TopPrice = topPrice;
            BottomPrice = bottomPrice;
            Time = time;
        }

        /// <summary>
        /// Returns true only when at least one end moved outward; a high or low at or inside the
        /// current ends leaves the range unchanged.
        /// </summary>
        public bool Expand(double high, double low)
        {
            bool isUpdate = false;

            if (TopPrice < high)
            {
                TopPrice = high;
                isUpdate = true;
            }

            if (BottomPrice > low)
            {
                BottomPrice = low;
                isUpdate = true;
            }

            return isUpdate;
        }

        /// <summary>
        /// Both ends are inclusive, so a range of 95 to 105 contains 95 and 105. On a miss
        /// rangeTime is long.MaxValue, the value an open line carries.
        /// </summary>
        public bool Contains(double price, out long rangeTime)
        {
            if (price <= TopPrice && price >= BottomPrice)
            {
                rangeTime = Time;
                return true;
            }

            rangeTime = long.MaxValue;
            return false;
        }
    }

    internal class PocExtensionLineInfo
    {
        public double Price;
        public long TimeStart;
        /// <summary>
        /// long.MaxValue means the line has not been touched yet and runs to the right edge.
        /// </summary>
        public long TimeEnd;
        public System.Drawing.Brush Brush;
        public System.Drawing.Pen Pen;
        private bool isValid;
        private bool finished;

        public bool IsValid { get => isValid; internal set => isValid = value; }

        /// <summary>
        /// True once a later bar's range has covered Price; after that OnBarUpdated no longer tests
        /// the line.
        /// </summary>
        internal bool isFinished { get => finished; set => finished = value; }
    }
}
