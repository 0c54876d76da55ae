namespace TradingPlatform.BusinessLayer
{
    public partial class DateTimeRange
    {
        /// <summary>An empty custom range (from and to unset), to be set later.</summary>
        public DateTimeRange()
            : this(default(DateTime), default(DateTime))
        { }
    }
}
