/*
 * Supplies the time frames, history ranges and algorithms the panel offers, and limits which
 * ranges may be chosen for each time frame. The lists are built from shortest to longest, and the
 * relations table gives each time frame an inclusive minimum and maximum range. Lookups by Period
 * compare values rather than references, so a Period built elsewhere still finds its entry.
 */
namespace StatMatrixPanel.PeriodManager
{
    using TradingPlatform.BusinessLayer;

    using System.Collections.Generic;
    using System.Linq;

    internal sealed class PeriodManager
    {
        private readonly Dictionary<TimeFrame, Relation<Range>> relations;

        public List<TimeFrame> AvailableTFs { get; private set; }
        public List<Range> AvailableRange { get; private set; }
        public List<Algorithm> AvailableAlgorithms { get; private set; }

        public PeriodManager()
        {
            this.AvailableTFs = new List<TimeFrame>()
            {
                TimeFrame.MIN1,
                TimeFrame.MIN5,
                TimeFrame.MIN15,
                TimeFrame.MIN30,
                TimeFrame.HOUR1,
                TimeFrame.HOUR4,
                TimeFrame.DAY1
            };

            this.AvailableRange = new List<Range>()
            {
                Range.Min30,
                Range.Hour1,
                Range.Hour2,
                Range.Hour4,
                Range.Hour6,
                Range.Hour12,
                Range.Day1,
                Range.Day3,
                Range.Day5,
                Range.Day10,
                Range.Day20,
                Range.Month1,
                Range.Month3,
                Range.Month6,
                Range.Year1,
                Range.Year3,
                Range.Year5
            };

            this.AvailableAlgorithms = new List<Algorithm>()
            {
                Algorithm.Correlation,
                Algorithm.Rsquare
            };

            // Every time frame in AvailableTFs has an entry here; GetAllowedRanges throws
            // KeyNotFoundException for any TimeFrame that is missing.
            this.relations = new Dictionary<TimeFrame, Relation<Range>>()
            {
                {TimeFrame.MIN1, new Relation<Range>(Range.Min30, Range.Month3) },

                {TimeFrame.MIN5, new Relation<Range>(Range.Hour1, Range.Month6) },

                {TimeFrame.MIN15, new Relation<Range>(Range.Hour1, Range.Year1) },

                {TimeFrame.MIN30, new Relation<Range>(Range.Hour2, Range.Year1) },

                {TimeFrame.HOUR1, new Relation<Range>(Range.Hour4, Range.Year3) },

                {TimeFrame.HOUR4, new Relation<Range>(Range.Day1, Range.Year5) },

                {TimeFrame.DAY1, new Relation<Range>(Range.Day5, Range.Year5) },
            };
        }

        /// <summary>
        /// Gets range by its value.
        /// </summary>
        internal Range GetRangeByValue(Period value)
        {
            // Returns null when no range has an equal Period; GetTfByValue behaves the same way
            // for time frames.
            return this.AvailableRange.FirstOrDefault(r => r.Value.CompareTo(value) == 0);
        }

        /// <summary>
        /// Gets tf by its value.
        /// </summary>
        internal TimeFrame GetTfByValue(Period value)
        {
            return this.AvailableTFs.FirstOrDefault(tf => tf.Value.CompareTo(value) == 0);
        }

        /// <summary>
        /// Gets the range according to the <see cref="TimeFrame">.
        /// </summary>
        internal IEnumerable<Range> GetAllowedRanges(TimeFrame tf)
        {
            // Ranges are kept when their tick length lies between the bounds' tick lengths,
            // inclusive at both ends, and the result follows AvailableRange order. For HOUR1, that
            // means every range whose ticks fall between those of Hour4 and Year3.
            Relation<Range> relation = this.relations[tf];
            List<Range> availableRanges = new List<Range>();
            foreach (var range in this.AvailableRange)
            {
                if (range.Value.Ticks >= relation.MinRange.Value.Ticks && range.Value.Ticks <= relation.MaxRange.Value.Ticks)
                {
                    availableRanges.Add(range);
                }
            }

            return availableRanges;
        }
    }
}
