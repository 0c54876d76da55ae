namespace TradingPlatform.BusinessLayer
{
    public abstract partial class Indicator
    {
        /// <summary>Where the indicator's help is (the chart's indicator menu opens it; none where empty).</summary>
        public string HelpLink { get; set; }

        /// <summary>Where the indicator's source code is (the chart's indicator menu opens it; none where empty).</summary>
        public string SourceCodeLink { get; set; }
    }
}
