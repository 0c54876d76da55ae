namespace TradingPlatform.BusinessLayer
{
    public partial class DateTimeRange
    {
        /// <summary>The range's start as it stands now (the chart's range menu).</summary>
        public DateTime Start => this.From;

        /// <summary>The range's end as it stands now.</summary>
        public DateTime End => this.To;
    }
}
