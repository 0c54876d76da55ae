namespace TradingPlatform.BusinessLayer;

public sealed partial class TimeUtils
{
    /// <summary>The time of day with seconds, in the user's time format.</summary>
    public string GetFormatedLongTime(DateTime dateTime) => dateTime.ToString(this.TimeFormatPattern, this.CultureInfo);
}
