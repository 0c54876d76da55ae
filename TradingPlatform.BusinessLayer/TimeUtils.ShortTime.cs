namespace TradingPlatform.BusinessLayer
{
    public sealed partial class TimeUtils
    {
        /// <summary>The time without seconds in the user's hours format (the TPO chart's time scale).</summary>
        public string ShortTimeFormatPattern => this.TimeHoursFormat == TimeFormat.Standard ? "hh:mm tt" : "HH:mm";

        public string GetFormatedShortTime(DateTime dateTime) => dateTime.ToString(this.ShortTimeFormatPattern, this.CultureInfo);

        public string GetFormatedDateShortTime(DateTime dateTime) => dateTime.ToString(this.DateFormatPattern + " " + this.ShortTimeFormatPattern, this.CultureInfo);
    }
}
