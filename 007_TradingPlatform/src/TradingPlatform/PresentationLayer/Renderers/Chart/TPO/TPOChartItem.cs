/*
 * Builds one TPO profile over a range of bars and derives the statistics the chart draws from it.
 * Recalculate stores the bar range and passes each bar in order to AddBarToProfiles. That method
 * rounds the bar's low-to-high span to rows of customStep ticks and appends one letter per row
 * into Profiles. CalculateStatistics then reads Profiles and the bar data to set the POC, value
 * area, singles, TPO counts and RF. RecalculatePartial redoes only the newest bar. Width and the
 * technical-zone members turn the profile into column and pixel widths for the renderer, and
 * volume info is built on demand and cached.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    /// <summary>
    /// An instance is rebuilt by calling Clear and then Recalculate, because AddBarToProfiles only
    /// appends letters to Profiles and the IB extremes only ever widen.
    /// </summary>
    public class TPOChartItem
    {
        /// <summary>
        /// Reaching this limit in AddBarToProfiles sets Overloaded and abandons the rest of that
        /// bar, including its migrating POC, letter advance and IB update.
        /// </summary>
        private const int MaxLetterCountInProfile = 5000; // max price count or max letter count in price

        #region Calculated Parameters

        /// <summary>
        /// Keys are row prices rounded to the custom step through decimal arithmetic. Each list
        /// keeps letters in the order bars were added, so its last entry belongs to the newest bar,
        /// which RecalculatePartial relies on.
        /// </summary>
        public Dictionary<double, List<TPOChartLetter>> Profiles = new Dictionary<double, List<TPOChartLetter>>();
        /// <summary>
        /// Maps each added bar index to the POC price as it stood right after that bar was added.
        /// </summary>
        public Dictionary<int, double> MigratingPOCs = new Dictionary<int, double>();

        #endregion

        #region Properties

        public DateTime LeftTime { get; private set; }
        public DateTime RightTime { get; private set; }
        public int LeftIndex { get; private set; }
        public int RightIndex { get; private set; }
        public TPOChartItemState State { get; set; }
        public bool POCRay { get; set; }
        public int prevMergeBarIndex { get; set; }
        /// <summary>
        /// Position in TPOChartLetter.LETTERS for the next bar's identifier. MoveBarCount(true)
        /// advances it after each added bar, and MoveBarCount(false) steps it back when the last
        /// bar is removed for an update.
        /// </summary>
        public int LetterIndex { get; private set; }
        /// <summary>
        /// LetterIndex returns to this value on construction and on Clear.
        /// </summary>
        public int StartLetterIndex { get; set; }
        public double OpenProfilePrice { get; private set; }
        public double CloseProfilePrice { get; private set; }
        public double POCLevel { get; private set; }
        public double MidPointLevel { get; private set; }
        public double VolumeAreaUpperPrice { get; private set; }
        public double VolumeAreaDownPrice { get; private set; }
        /// <summary>
        /// IBUpperPrice starts at double.MinValue and IBDownPrice at double.MaxValue as sentinels
        /// until a bar falls inside the initial-balance window.
        /// </summary>
        public double IBUpperPrice { get; private set; }
        public double IBDownPrice { get; private set; }
        public double IBVolume { get; private set; }
        public double IB_Range
        {
            get
            {
                // The upper sentinel still being MinValue means no bar was inside the window, so
                // NaN is reported instead of a huge difference.
                if (IBUpperPrice == double.MinValue) return double.NaN;
                // Subtracts in decimal so that, for example, 1.3 - 1.1 gives 0.2 instead of the
                // binary residue 0.19999999999999996.
                return (double)((decimal)IBUpperPrice - (decimal)IBDownPrice);
            }
        }

        public double IB_Mid
        {
            get
            {
                if (IBUpperPrice == double.MinValue) return double.NaN;
                // Adds in decimal and halves as double, for example 10.5 and 10.0 give 10.25.
                return (double)((decimal)IBUpperPrice + (decimal)IBDownPrice) / 2;
            }
        }

        /// <summary>
        /// Total letter count across all rows, set by CalculateStatistics.
        /// </summary>
        public int TPO { get; private set; }
        public int RF { get; private set; }
        public int TPO_Up { get; private set; }
        public int TPO_Down { get; private set; }
        /// <summary>
        /// Letter count of the POC row, which is also the longest row.
        /// </summary>
        public int POC_TPO_Count { get; private set; }
        public double VA_Volume { get; private set; }
        public double VA_Range
        {
            get
            {
                // Decimal subtraction for the same reason as IB_Range. It reads 0 when the
                // value-area calculation fell back.
                return (double)Decimal.Subtract((decimal)VolumeAreaUpperPrice, (decimal)VolumeAreaDownPrice);
            }
        }
        public double Profile_Range { get; private set; }
        public double OpenInterest { get; private set; }
        public bool Overloaded { get; private set; }
        /// <summary>
        /// Holds the first price of each run of one-letter rows found by CalculateStatistics, or
        /// null if that calculation threw.
        /// </summary>
        public List<double> Singles { get; private set; }
        public TPOChartLetterDirection Direction { get; private set; }
        /// <summary>
        /// Gives the width in letter columns: BaseWidth for a standard profile, the bar count for
        /// Split, and the bar count plus BaseWidth plus one separating column for the mixed states.
        /// For example, Split over bars 10..14 gives 5, and StandardAndSplit with BaseWidth 8 gives
        /// 5 + 8 + 1 = 14. A split volume profile adds another BaseWidth.
        /// </summary>
        public int Width
        {
            get
            {
                int width = this.BaseWidth;

                if (State == TPOChartItemState.Split)
                {
                    width = RightIndex - LeftIndex + 1;
                }
                else if (State == TPOChartItemState.StandardAndSplit
                         || State == TPOChartItemState.SplitAndStandard)
                {
                    width = RightIndex - LeftIndex + 1 + this.BaseWidth + 1;
                }

                if (_settings.VolumeProfileContentSettings.Enabled && _settings.VAPositionType == TPOChartVAProfilePosition.Split)
                    width += this.BaseWidth;

                return width;
            }
        }
        /// <summary>
        /// Sum of pixel widths set by CalculateTechnicalZonesWidth, so it is only current after
        /// that method has run.
        /// </summary>
        public int LeftTechnicalZoneWidth
        {
            get
            {
                return TechnicalZoneShowBarWidth + TechnicalZoneInitialBarWidth + TechnicalZoneCountRowsWidth + TechnicalZoneOpenMarkersWidth;
            }
        }
        /// <summary>
        /// Sets the technical-zone pixel widths from the settings and the cell size scX by scY. It
        /// must run again after Profiles, State or the cell size change, since the width getters
        /// only read stored values.
        /// </summary>
        public void CalculateTechnicalZonesWidth(Graphics gr, Font font, int scX, int scY)
        {
            // Half the smaller cell side. For example, cells 9 by 14 give 4.5, which Math.Round
            // takes to 4 by rounding to even.
            int halfMarkersWidth = (int)Math.Round(Math.Min(scX, scY) / 2.0);

            if (_settings.ShowBar)
            {
                // The bar column steps with cell width: more than 12 px gives 10, 4 to 12 px gives
                // 5, and narrower cells give 4.
                if (scX > 12)
                    TechnicalZoneShowBarWidth = 10;
                else if (scX > 3)
                    TechnicalZoneShowBarWidth = 5;
                else
                    TechnicalZoneShowBarWidth = 4;
            }
            else
                TechnicalZoneShowBarWidth = 0;

            if (_settings.ShowInitialBalance && _settings.InitialBalanceStyle == TPOChartInitialBalanceStyle.Bar)
                TechnicalZoneInitialBarWidth = 5;
            else
                TechnicalZoneInitialBarWidth = 0;

            if (_settings.ShowProfileRowCount && font != null)
            {
                // Measures the largest row count as text. For example, a longest row of 37 letters
                // measures "37", and the +1 adds a pixel of gap.
                var maxValue = Profiles.Count != 0 ? Profiles.Max(v => v.Value.Count) : 0;
                TechnicalZoneCountRowsWidth = (int)gr.MeasureString(maxValue.ToString(), font).Width + 1;
            }
            else
                TechnicalZoneCountRowsWidth = 0;

            if (_settings.ShowOpenMarkers && _settings.OpenMarkersType == TPOChartMarkerType.MarkerOutside)
                TechnicalZoneOpenMarkersWidth = halfMarkersWidth;
            else
                TechnicalZoneOpenMarkersWidth = 0;

            // The outside close marker gets room in Split state. In the standard states it gets
            // room only when the close row is as long as the POC row, the longest row.
            // SplitAndStandard and every other case get zero.
            if (_settings.ShowCloseMarkers && _settings.CloseMarkersType == TPOChartMarkerType.MarkerOutside)
            {
                if (State == TPOChartItemState.Split)
                {
                    RightTechnicalZoneCloseMarkers = 5 + halfMarkersWidth;
                }
                else if (State == TPOChartItemState.StandardAndSplit
                    || State == TPOChartItemState.Standard)
                {
                    if (this.Profiles.TryGetValue(CloseProfilePrice, out List<TPOChartLetter> closeProfiles)
                        && closeProfiles.Count == POC_TPO_Count)
                        RightTechnicalZoneCloseMarkers = 5 + halfMarkersWidth;
                    else
                        RightTechnicalZoneCloseMarkers = 0;
                }
                else
                    RightTechnicalZoneCloseMarkers = 0;
            }
            else
                RightTechnicalZoneCloseMarkers = 0;
        }

        public int TechnicalZoneCountRowsWidth { get; private set; }
        public int TechnicalZoneShowBarWidth { get; private set; }
        private int TechnicalZoneInitialBarWidth { get; set; }
        private int TechnicalZoneOpenMarkersWidth { get; set; }
        public int RightTechnicalZoneCloseMarkers { get; set; }
        public int RightTechnicalZoneWidth
        {
            get
            {
                return RightTechnicalZoneCloseMarkers;
            }
        }

        /// <summary>
        /// Longest row letter count, recomputed over all rows on every read, or 0 when there are no
        /// rows.
        /// </summary>
        public int BaseWidth
        {
            get
            {
                if (Profiles.Count != 0)
                    return Profiles.Values.Max(l => l.Count);

                return 0;
            }
        }

        #endregion

        #region Services

        /// <summary>
        /// The letter that last received CloseOfProfile. When a later letter takes that mark, this
        /// one is reset to None.
        /// </summary>
        private TPOChartLetter _cacheCloseLetter = null;
        private readonly TPOChartSettings _settings = null;

        #endregion


        /// <summary>
        /// Sets the IB sentinels and the letter position. No profile data exists until Recalculate
        /// runs.
        /// </summary>
        public TPOChartItem(DateTime leftTime, DateTime rightTime, TPOChartSettings settings, int startLetterIndex = 0)
        {
            _settings = settings;
            prevMergeBarIndex = -1;
            Direction = TPOChartLetterDirection.None;
            LeftTime = leftTime;
            RightTime = rightTime;
            IBDownPrice = double.MaxValue;
            IBUpperPrice = double.MinValue;
            IBVolume = 0;
            StartLetterIndex = startLetterIndex;
            LetterIndex = StartLetterIndex;
        }

        //Recalculate is a function to create the TPO list used to calculate statistics used by the chart to display the information.
        // It also calculates the initial balance
        public void RecalculateMinimum(HistoricalData data, int leftIndex, int rightIndex)
        {
            // Only records the bar range. Profiles and statistics keep their current values.
            LeftIndex = leftIndex;
            RightIndex = rightIndex;
        }
        /// <summary>
        /// Appends to the existing Profiles rather than replacing them, so it expects a new or
        /// cleared item. initialBalanceRange is compared with differences of TicksLeft, so it uses
        /// the same tick units.
        /// </summary>
        public void Recalculate(HistoricalData data, int leftIndex, int rightIndex, int customStep, double vaPercent, ISessionsContainer sessionsContainer, long initialBalanceRange)
        {
            LeftIndex = leftIndex;
            RightIndex = rightIndex;
            (int leftBarProfileIndex, int rightBarProfileIndex) = CalculateOpenCloseProfileIndex(data, sessionsContainer);
            // Row height in price units. For example, customStep 4 with tick size 0.25 gives 1.0.
            double customTick = customStep * data.Symbol.TickSize;
            double boundaryRoundedPrice = (double)(decimal)CoreMath.RoundToIncrement(data[leftBarProfileIndex, SeekOriginHistory.Begin][PriceType.Open], customTick);
            long dataStartTimeTicks = data[LeftIndex, SeekOriginHistory.Begin].TicksLeft; // сохраняем время начала первого бара (не сессий) для верной прорисовки IB
            // Bars go in index order because the letters, LetterIndex and MigratingPOCs record the
            // state after each successive bar.
            for (int i = leftIndex; i <= rightIndex; i++)
            {
                AddBarToProfiles(data[i, SeekOriginHistory.Begin], data.Symbol, i, customStep, sessionsContainer, leftBarProfileIndex, rightBarProfileIndex, initialBalanceRange, boundaryRoundedPrice, dataStartTimeTicks, data);
            }
            // Statistics need the complete Profiles, so they run once after all bars are added.
            CalculateStatistics(data, customStep, vaPercent, sessionsContainer);
        }
        /// <summary>
        /// Updates the item for the newest bar only. When newBar is false, the last bar was already
        /// added and has changed, so its letters are removed before it is added again. When newBar
        /// is true, the range is first widened to include it.
        /// </summary>
        public void RecalculatePartial(HistoricalData data, bool newBar, int customStep, double vaPercent, ISessionsContainer sessionsContainer, long initialBalanceRange)
        {
            int lastIndex = data.Count - 1;
            if (!newBar)
            {
                // A MigratingPOCs entry for the last index shows that bar completed and advanced
                // LetterIndex. Stepping it back lets the re-added bar reuse the same letter.
                if (MigratingPOCs.Remove(lastIndex))
                    LetterIndex = TPOChartLetter.MoveBarCount(false, LetterIndex);
                // Only the final letter of a row can belong to the last bar because bars are
                // appended in index order. Rows emptied this way stay in Profiles with a count of
                // zero.
                foreach (KeyValuePair<double, List<TPOChartLetter>> profile in Profiles)
                {
                    TPOChartLetter lastLetter = profile.Value.LastOrDefault();
                    if (lastLetter != null && lastLetter.BarIndex == lastIndex)
                    {
                        profile.Value.RemoveAt(profile.Value.Count - 1);
                    }
                }
            }
            else
            {
                RightIndex = data.Count - 1;
            }
            (int leftBarProfileIndex, int rightBarProfileIndex) = CalculateOpenCloseProfileIndex(data, sessionsContainer);
            double customTick = customStep * data.Symbol.TickSize;
            double boundaryRoundedPrice = (double)(decimal)CoreMath.RoundToIncrement(data[leftBarProfileIndex, SeekOriginHistory.Begin][PriceType.Open], customTick);
            long dataStartTimeTicks = data[LeftIndex, SeekOriginHistory.Begin].TicksLeft;
            // Unlike Recalculate, only lastIndex is added, so the earlier bars' letters are kept
            // as stored.
            AddBarToProfiles(data[lastIndex, SeekOriginHistory.Begin], data.Symbol, lastIndex, customStep, sessionsContainer, leftBarProfileIndex, rightBarProfileIndex, initialBalanceRange, boundaryRoundedPrice, dataStartTimeTicks, data);
            CalculateStatistics(data, customStep, vaPercent, sessionsContainer);
        }


        /// <summary>
        /// Resets the item to its constructed state so Recalculate can rebuild it. IBVolume,
        /// OpenInterest, LeftIndex, RightIndex and the volume cache are not touched.
        /// </summary>
        public void Clear()
        {
            Profiles.Clear();
            MigratingPOCs.Clear();
            Singles?.Clear();
            OpenProfilePrice = 0;
            CloseProfilePrice = 0;
            POCLevel = 0;
            MidPointLevel = 0;
            VolumeAreaUpperPrice = 0;
            VolumeAreaDownPrice = 0;
            TPO = 0;
            RF = 0;
            TPO_Up = 0;
            TPO_Down = 0;
            POC_TPO_Count = 0;
            VA_Volume = 0;
            Profile_Range = 0;
            _cacheCloseLetter = null;
            Overloaded = false;
            Direction = TPOChartLetterDirection.None;
            LetterIndex = StartLetterIndex;
            IBDownPrice = double.MaxValue;
            IBUpperPrice = double.MinValue;
        }

        /// <summary>
        /// Adds one letter per price row the bar covers, then updates the midpoint, migrating POC,
        /// letter position, initial balance and open interest. A bar outside the session container
        /// is skipped entirely and uses no letter.
        /// </summary>
        private void AddBarToProfiles(IHistoryItem item, Symbol symbol, int index, int customStep, ISessionsContainer sessionsContainer, int leftBarProfileIndex,
            int rightBarProfileIndex, long initialBalanceRange, double boundaryRoundedPrice, long dataStartTimeTicks, HistoricalData data)
        {
            if (sessionsContainer != null && !sessionsContainer.Contains(item))
                return;

            double customTick = customStep * symbol.TickSize;

            // Every price is rounded to the row step and compared as decimal, so the equality
            // tests against open, close and halfback match exact row keys.
            decimal low = (decimal)CoreMath.RoundToIncrement(item[PriceType.Low], customTick);
            decimal high = (decimal)CoreMath.RoundToIncrement(item[PriceType.High], customTick);
            decimal open = (decimal)CoreMath.RoundToIncrement(item[PriceType.Open], customTick);
            decimal close = (decimal)CoreMath.RoundToIncrement(item[PriceType.Close], customTick);
            // Rounded middle of the raw high and low. For example, high 102 and low 100 at step 1
            // give 101.
            decimal halfback = (decimal)CoreMath.RoundToIncrement((item[PriceType.High] + item[PriceType.Low]) / 2, customTick);

            TPOChartLetterDirection direction = TPOChartLetterDirection.None;

            // When open equals close, the direction stays None.
            if (open > close)
                direction = TPOChartLetterDirection.Down;
            else if (close > open)
                direction = TPOChartLetterDirection.Up;

            // Walks from low to high inclusive in decimal steps so the row keys do not drift. For
            // example, low 100 and high 101 at step 0.5 give rows 100, 100.5 and 101.
            for (decimal price = low; price <= high; price += (decimal)customTick)
            {
                if (!Profiles.TryGetValue((double)price, out List<TPOChartLetter> profile))
                    Profiles[(double)price] = profile = new List<TPOChartLetter>();

                var type = TPOChartLetterType.None;
                // The profile's first bar marks its open row with both open flags, and its last
                // bar marks its close row with both close flags; those rows get no other flags. If
                // one bar is both first and last and open and close share a row, only the open
                // flags are set.
                if (index == leftBarProfileIndex && price == open)
                {
                    type = TPOChartLetterType.OpenOfProfile;
                    type = type | TPOChartLetterType.OpenOfBar;
                }
                else if (index == rightBarProfileIndex && price == close)
                {
                    type = TPOChartLetterType.CloseOfProfile;
                    type = type | TPOChartLetterType.CloseOfBar;
                }
                else
                {
                    if (price == open)
                        type = type | TPOChartLetterType.OpenOfBar;
                    if (price == close)
                        type = type | TPOChartLetterType.CloseOfBar;
                    if (price == halfback)
                        type = type | TPOChartLetterType.Halfback;
                }

                // All letters of one bar share the identifier at the current LetterIndex.
                TPOChartLetter letter = new TPOChartLetter
                {
                    Identifier = TPOChartLetter.LETTERS[LetterIndex].ToString(),
                    Direction = direction,
                    BarIndex = index,
                    LetterType = type
                };
                profile.Add(letter);

                // Checked after adding, so a row or the row count can reach exactly the limit
                // before stopping.
                if (profile.Count >= MaxLetterCountInProfile || Profiles.Count >= MaxLetterCountInProfile)
                {
                    Overloaded = true;
                    return;
                }

                // Keeps a single close-of-profile letter by clearing the previously cached one.
                if (type.HasFlag(TPOChartLetterType.CloseOfProfile))
                {
                    if (_cacheCloseLetter != null)
                        _cacheCloseLetter.LetterType = TPOChartLetterType.None;

                    _cacheCloseLetter = letter;
                }
            }

            var orderedProfile = Profiles.OrderByDescending(p => p.Key).ToList();
            // Middle of the highest and lowest rows, rounded to the step. For example, rows 100
            // through 104 give 102.
            MidPointLevel = orderedProfile.Any() ? (double)(decimal)CoreMath.RoundToIncrement((orderedProfile.First().Key + orderedProfile.Last().Key) / 2, customTick) : 0;
            // The newest letter on the current POC row is flagged, so the drawing can show where
            // the POC stood after each bar.
            double migratingPOC = GetPOCLevel(MidPointLevel);
            var letters = Profiles[migratingPOC];
            if (letters != null && letters.Count > 0)
                letters.Last().MigratinPOC = true;

            MigratingPOCs[index] = migratingPOC;
            LetterIndex = TPOChartLetter.MoveBarCount(true, LetterIndex);

            // check initial balance is in selection
            if (item.TicksLeft - dataStartTimeTicks < initialBalanceRange)
            {
                // While the bar starts within initialBalanceRange of the first bar in the range,
                // the IB extremes widen to its rounded high and low.
                if ((double)high > IBUpperPrice)
                    IBUpperPrice = (double)high;
                if ((double)low < IBDownPrice)
                    IBDownPrice = (double)low;

                // Volume is summed afresh from the first in-session bar to this one rather than
                // accumulated, so re-adding an updated bar does not count it twice. Bars lying
                // between them are included whether or not they are in a session.
                double vol = 0;
                for (int i = leftBarProfileIndex; i <= index; i++)
                    vol += data[i, SeekOriginHistory.Begin][PriceType.Volume];
                IBVolume = vol;
            }

            // Reflects only the most recently added bar.
            OpenInterest = item[PriceType.OpenInterest];
        }

        /// <summary>
        /// Derives the summary values from Profiles and the bar data. Each block has its own try,
        /// so a failure sets that block's fallback values and the later blocks still run.
        /// </summary>
        private void CalculateStatistics(HistoricalData data, int customStep, double vaPercent, ISessionsContainer sessionsContainer)
        {
            double customTick = customStep * data.Symbol.TickSize;

            (int leftBarProfileIndex, int rightBarProfileIndex) = CalculateOpenCloseProfileIndex(data, sessionsContainer);

            // Open and close come from the in-session edge bars found by
            // CalculateOpenCloseProfileIndex, rounded to row keys.
            OpenProfilePrice = (double)(decimal)CoreMath.RoundToIncrement(data[leftBarProfileIndex, SeekOriginHistory.Begin][PriceType.Open], customTick);
            CloseProfilePrice = (double)(decimal)CoreMath.RoundToIncrement(data[rightBarProfileIndex, SeekOriginHistory.Begin][PriceType.Close], customTick);

            if (OpenProfilePrice > CloseProfilePrice)
                Direction = TPOChartLetterDirection.Down;
            else if (CloseProfilePrice > OpenProfilePrice)
                Direction = TPOChartLetterDirection.Up;

            int totalCnt = Profiles.Sum(p => p.Value.Count);
            var orderedProfile = Profiles.OrderByDescending(p => p.Key).ToList();
            MidPointLevel = orderedProfile.Any() ? (double)(decimal)CoreMath.RoundToIncrement((orderedProfile.First().Key + orderedProfile.Last().Key) / 2, customTick) : 0;

            try
            {
                // POC_TPO_Count keeps its previous value if the POC row is not found.
                POCLevel = GetPOCLevel(MidPointLevel);
                if (Profiles.TryGetValue(POCLevel, out List<TPOChartLetter> poces))
                    POC_TPO_Count = poces.Count;
            }
            catch
            {
                POCLevel = 0;
            }

            try
            {
                List<double> spikes = new List<double>();
                // Rows are scanned from the open side toward the close side: ascending for an up
                // profile, otherwise descending. start and end mark the first and last rows with
                // more than one letter. Between them, each run of one-letter rows adds only its
                // first price. For example, counts 3,1,1,2,1,4 add the prices of positions 1 and
                // 4.
                var list = (Direction == TPOChartLetterDirection.Up) ? Profiles.OrderBy(p => p.Key).ToList() : Profiles.OrderByDescending(p => p.Key).ToList();
                bool finded = false;
                int start = -1, end = -1;
                for (int i = 0; i < list.Count; i++)
                {
                    if (start == -1)
                    {
                        if (list[i].Value.Count > 1)
                            start = i;
                    }

                    if (list[i].Value.Count > 1)
                        end = i;
                }

                if (start != -1 && end != -1)
                {
                    for (int i = start; i < end; i++)
                    {
                        if (list[i].Value.Count == 1)
                        {
                            if (!finded)
                            {
                                spikes.Add(list[i].Key);
                                finded = true;
                            }
                        }
                        else
                            finded = false;
                    }
                }

                Singles = spikes;
            }
            catch
            {
                Singles = null;
            }

            try
            {
                if (Profiles.Count > 0)
                {
                    // Target letter count of the value area. For example, 40 letters at 0.7 give
                    // 28.
                    int valueAreaNumber = (int)Math.Round(Profiles.Sum(p => p.Value.Count) * vaPercent);
                    // orderedProfile runs from high price to low, so a smaller index means a
                    // higher row.
                    int initialProfileIndex = orderedProfile.IndexOf(orderedProfile.First(p => p.Key == POCLevel));
                    int pocCount = Profiles[POCLevel].Count;
                    int upProfileIndex = initialProfileIndex;
                    int downProfileIndex = initialProfileIndex;

                    // Grows the area outward from the POC, one row at a time, toward the neighbour
                    // row with more letters, taking both on a tie, until the target is met. Past
                    // the top or bottom edge a neighbour counts as 0. For example, POC 8, above 5,
                    // below 6, next below 2, with target 18: take below (14), then above (19), and
                    // stop.
                    while (pocCount < valueAreaNumber)
                    {
                        int upTPOCount = upProfileIndex > 0 ? orderedProfile[upProfileIndex - 1].Value.Count : 0;
                        int downTPOCount = downProfileIndex < orderedProfile.Count - 1 ? orderedProfile[downProfileIndex + 1].Value.Count : 0;

                        if (downTPOCount > upTPOCount)
                        {
                            pocCount += downTPOCount;
                            downProfileIndex++;
                        }
                        else if (upTPOCount > downTPOCount)
                        {
                            pocCount += upTPOCount;
                            upProfileIndex--;
                        }
                        else
                        {
                            pocCount += downTPOCount;
                            downProfileIndex++;
                            pocCount += upTPOCount;
                            upProfileIndex--;
                        }
                    }

                    VolumeAreaUpperPrice = orderedProfile[upProfileIndex].Key;
                    VolumeAreaDownPrice = orderedProfile[downProfileIndex].Key;
                    // Highest row minus lowest row, computed in decimal.
                    Profile_Range = (double)Decimal.Subtract((decimal)orderedProfile.First().Key, (decimal)orderedProfile.Last().Key);
                }
                else
                {
                    VolumeAreaDownPrice = 0;
                    VolumeAreaUpperPrice = 0;
                    Profile_Range = 0;
                }
            }
            catch
            {
                VolumeAreaDownPrice = 0;
                VolumeAreaUpperPrice = 0;
            }

            TPO = totalCnt;

            // Skipping the first in-session bar, each in-session bar adds one for a higher high
            // and one for a higher low than the previous in-session bar, and subtracts one for
            // each lower one. This gives -2 to +2 per bar. For example, previous high/low 10/8 and
            // current 11/8 give +1.
            var rf = 0;
            var prevHigh = 0.0;
            var prevLow = 0.0;
            for (int i = LeftIndex; i <= RightIndex; i++)
            {
                if (sessionsContainer != null && !sessionsContainer.Contains(data[i, SeekOriginHistory.Begin])) continue;

                var high = data[i, SeekOriginHistory.Begin][PriceType.High];
                var low = data[i, SeekOriginHistory.Begin][PriceType.Low];
                if (i != leftBarProfileIndex)
                {
                    if (high > prevHigh)
                        rf += 1;
                    else if (high < prevHigh)
                        rf -= 1;

                    if (low > prevLow)
                        rf += 1;
                    else if (low < prevLow)
                        rf -= 1;
                }

                prevHigh = high;
                prevLow = low;
            }

            RF = rf;

            // Letters on rows above and below the POC, with the POC row itself excluded from both.
            int tpoUp = 0;
            int tpoDown = 0;
            foreach (KeyValuePair<double, List<TPOChartLetter>> profile in Profiles)
            {
                if (profile.Key != POCLevel)
                {
                    if (profile.Key > POCLevel)
                        tpoUp += profile.Value.Count;
                    else
                        tpoDown += profile.Value.Count;
                }
            }
            TPO_Down = tpoDown;
            TPO_Up = tpoUp;
        }

        /// <summary>
        /// Among the rows with the most letters, picks the one nearest the midpoint, with the lower
        /// price winning ties; it returns 0 when there are no rows. For example, rows 100 and 104
        /// both holding 9 letters with midpoint 102 are each 2 away, so 100 is returned whatever
        /// the dictionary order.
        /// </summary>
        private double GetPOCLevel(double midPointLevel)
        {
            if (!Profiles.Any())
                return 0;

            var maxCount = Profiles.Values.Max(l => l.Count);
            var maxPrices = Profiles.Where(p => p.Value.Count == maxCount);
            if (!maxPrices.Any())
                return 0;

            var minDeviation = double.MaxValue;
            var closestProfile = 0.0;
            foreach (KeyValuePair<double, List<TPOChartLetter>> profile in maxPrices)
            {
                var deviation = Math.Abs(midPointLevel - profile.Key);
                if (deviation < minDeviation)
                {
                    minDeviation = deviation;
                    closestProfile = profile.Key;
                }
                else if (deviation == minDeviation && profile.Key < closestProfile)
                {
                    closestProfile = profile.Key;
                }
            }

            return closestProfile;
        }
        /// <summary>
        /// Moves LeftIndex and RightIndex inward to the first and last bars inside an active
        /// session, so the profile's open and close come from in-session bars. Without a container
        /// or active sessions, the range ends are returned unchanged.
        /// </summary>
        public (int leftBarProfileIndex, int rightBarProfileIndex) CalculateOpenCloseProfileIndex(HistoricalData data, ISessionsContainer sessionsContainer)
        {
            int leftBarProfileIndex = LeftIndex;
            int rightBarProfileIndex = RightIndex;
            if (sessionsContainer != null && sessionsContainer.ActiveSessions.Any())
            {
                // move right, if first bar not active in session
                while (!sessionsContainer.Contains(data[leftBarProfileIndex, SeekOriginHistory.Begin]))
                {
                    leftBarProfileIndex++;
                    // The left scan can run past RightIndex up to the end of the data. If no
                    // in-session bar is found, it falls back to LeftIndex.
                    if (leftBarProfileIndex > data.Count - 1)
                    {
                        leftBarProfileIndex = LeftIndex;
                        break;
                    }
                }
                // move left, if last bar not active in session
                while (!sessionsContainer.Contains(data[rightBarProfileIndex, SeekOriginHistory.Begin]))
                {
                    rightBarProfileIndex--;
                    // If no in-session bar is found scanning down to index 0, it falls back to
                    // RightIndex.
                    if (rightBarProfileIndex < 0)
                    {
                        rightBarProfileIndex = RightIndex;
                        break;
                    }
                }
            }

            return (leftBarProfileIndex, rightBarProfileIndex);
        }

        /// <summary>
        /// Built lazily by GetTPOChartItemVolumeInfo and dropped by ClearVolumeCache.
        /// </summary>
        private TPOChartItemVolumeInfo _chartItemVolumeInfo;

        /// <summary>
        /// Returns the cached info when one exists and either no field is requested or it was built
        /// for the same field. Otherwise it builds new info from the current range and value-area
        /// prices. It returns null while the data has no volume-analysis progress.
        /// </summary>
        public TPOChartItemVolumeInfo GetTPOChartItemVolumeInfo(HistoricalData data, ISessionsContainer sessionsContainer,
            VolumeAnalysisField? volumeAnalysisField = null, double valueAreaPercent = 0)
        {
            if (_chartItemVolumeInfo != null && (!volumeAnalysisField.HasValue || _chartItemVolumeInfo.POCField == volumeAnalysisField))
                return _chartItemVolumeInfo;

            if (data.VolumeAnalysisCalculationProgress == null)
                return null;

            var info = new TPOChartItemVolumeInfo(data, LeftIndex, RightIndex, sessionsContainer, VolumeAreaUpperPrice,
                VolumeAreaDownPrice, volumeAnalysisField, valueAreaPercent);

            // Stores the result only when ProgressBarIndex is at or below LeftIndex and RightTime
            // is already past in UTC. Items whose RightTime has not yet passed are rebuilt on
            // every call.
            if (data.VolumeAnalysisCalculationProgress.ProgressBarIndex <= LeftIndex &&
                RightTime < Core.Instance.TimeUtils.DateTimeUtcNow)
                _chartItemVolumeInfo = info;

            return info;
        }

        public void ClearVolumeCache()
        {
            // The next GetTPOChartItemVolumeInfo call builds fresh info.
            _chartItemVolumeInfo = null;
        }

        public override string ToString()
        {
            // Formats both ends of the time range with day-first dates and 24-hour times.
            return $"{LeftTime:dd.MM.yyyy HH:mm:ss} - {RightTime:dd.MM.yyyy HH:mm:ss}";
        }
    }
}
