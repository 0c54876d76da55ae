using System.Globalization;

namespace TradingPlatform.BusinessLayer;

/// <summary>The platform's clock (UTC, corrected by the server's offset) and the selected time zone's conversions.</summary>
public sealed partial class TimeUtils
{
    public TimeZone SelectedTimeZone { get; set; } = TimeZone.Local;

    /// <summary>Difference between the servers' clock and this machine's.</summary>
    public TimeSpan ServerTimeOffset { get; set; }

    public DateTime DateTimeUtcNow => DateTime.UtcNow + this.ServerTimeOffset;

    public CultureInfo CultureInfo { get; set; } = CultureInfo.InvariantCulture;

    public DateTime ConvertFromUTCToSelectedTimeZone(DateTime utc) => this.ConvertFromUTCToTimeZone(utc, this.SelectedTimeZone);

    public DateTime ConvertFromSelectedTimeZoneToUTC(DateTime time) => this.ConvertFromTimeZoneToUTC(time, this.SelectedTimeZone);

    public DateTime ConvertFromUTCToTimeZone(DateTime utc, TimeZone timeZone) => (timeZone ?? TimeZone.Utc).ConvertFromUTC(utc);

    public DateTime ConvertFromTimeZoneToUTC(DateTime time, TimeZone timeZone) => (timeZone ?? TimeZone.Utc).ConvertToUTC(time);
}
