/*
 * Carries one pattern search result for the results table, plus a shared Empty value whose fields
 * are all none, zero, null or DateTime.MinValue.
 */
using TradingPlatform.BusinessLayer;

namespace PriceActionPlugin.Patterns
{
    public class PatternResult
    {
        /// <summary>
        /// Built once by the static constructor; its DateTime.MinValue and zero Age are what
        /// PriceActionTableItem renders as blank cells.
        /// </summary>
        public static PatternResult Empty;
        public Symbol Instrument { get; set; }
        public Period period { get; set; }
        public System.DateTime DateTime { get; set; }
        public int ControlPoints { get; set; }
        public ActionType ActionType { get; set; }
        public int PatternLength { get; set; }
        public int Age { get; set; }
        public int Probability { get; set; }

        public PatternType PatternType { get; set; }

        static PatternResult()
        {
            Empty = new PatternResult
            {
                ActionType = ActionType.None,
                Age = 0,
                ControlPoints = 0,
                DateTime = System.DateTime.MinValue,
                Instrument = null,
                PatternLength = 0,
                PatternType = PatternType.PricePivotZone,
                period = default,
                Probability = 0,
            };
        }
    }
}
