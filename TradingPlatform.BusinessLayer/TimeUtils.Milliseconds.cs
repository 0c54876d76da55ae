namespace TradingPlatform.BusinessLayer
{
    public sealed partial class TimeUtils
    {
        /// <summary>The time of day with seconds and milliseconds, in the user's time format (tick scales).</summary>
        public string GetFormatedLongTimeWithMilliseconds(DateTime dateTime) =>
            dateTime.ToString(this.TimeHoursFormat == TimeFormat.Standard ? "hh:mm:ss.fff tt" : "HH:mm:ss.fff", this.CultureInfo);
    }
}
