namespace TradingPlatform.BusinessLayer;

/// <summary>Date and date-time texts in the user's date pattern and hours format.</summary>
public sealed partial class TimeUtils
{
    /// <summary>The time-of-day pattern of the chosen hours format (24-hour, or 12-hour with AM/PM).</summary>
    public string TimeFormatPattern => this.TimeHoursFormat == TimeFormat.Standard ? "hh:mm:ss tt" : "HH:mm:ss";

    public string GetFormatedDate(DateTime dateTime) => dateTime.ToString(this.DateFormatPattern, this.CultureInfo);

    public string GetFormatedDateTime(DateTime dateTime) => dateTime.ToString(this.DateFormatPattern + " " + this.TimeFormatPattern, this.CultureInfo);
}
