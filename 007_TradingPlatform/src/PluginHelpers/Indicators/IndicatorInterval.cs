using TradingPlatform.BusinessLayer;

namespace PluginHelpers.Indicators
{
    /// <summary>
    /// Represents Indicator interval
    /// </summary>
    internal class IndicatorInterval : PluginHelpers.TimeInterval
    {
        /// <summary>
        /// Range index of Indicator interval
        /// </summary>
        public readonly int RangeIndex;

        /// <summary>
        /// First, last and linked intervals start null and are filled in by callers; code reading
        /// them must allow for null.
        /// </summary>
        public PluginHelpers.TimeInterval FirstInterval;

        public PluginHelpers.TimeInterval LastInterval;

        public PluginHelpers.TimeInterval LinkedInterval;

        private bool isLimited;

        /// <summary>
        /// Plain wrapper over isLimited; the setter has no side effects.
        /// </summary>
        public bool IsLimited
        {
            get => isLimited;
            set
            {
                isLimited = value;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="IndicatorInterval"/> class by the given Indicator interval index.
        /// </summary>
        /// <param name="rangeIndex">Range index of Indicator interval</param>
        public IndicatorInterval(int rangeIndex) => RangeIndex = rangeIndex;
    }
}
