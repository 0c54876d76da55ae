namespace TradingPlatform.BusinessLayer;

public sealed partial class TimeUtils
{
    /// <summary>A date and its time to the minute, in the user's date pattern and hours format (046's time and sales
    /// shows its history range so).</summary>
    public string GetFormatedDateShortTime(DateTime dateTime)
        => dateTime.ToString(this.DateFormatPattern + " " + (this.TimeHoursFormat == TimeFormat.Standard ? "hh:mm tt" : "HH:mm"), this.CultureInfo);
}
