using System.Globalization;

namespace TradingPlatform.BusinessLayer;

public sealed partial class TimeUtils
{
    /// <summary>How times of day are shown: 12-hour (AM/PM) or 24-hour.</summary>
    public enum TimeFormat
    {
        Standard,
        MilitaryOrInternationalStandard,
    }

    /// <summary>The date patterns the user can choose from.</summary>
    public static readonly string[] AvailableDateFormats = { "dd/MM/yyyy", "MM/dd/yyyy", "yyyy/MM/dd", "dd.MM.yyyy", "yyyy-MM-dd" };

    /// <summary>The date pattern dates are shown with (one of <see cref="AvailableDateFormats"/>).</summary>
    public string DateFormatPattern { get; set; } = AvailableDateFormats[0];

    public TimeFormat TimeHoursFormat { get; set; } = TimeFormat.MilitaryOrInternationalStandard;

    /// <summary>Whether numbers and dates follow the user interface's culture (else the invariant one).</summary>
    public bool UseUICultureInfo { get; set; }

    /// <summary>Takes the culture the settings ask for: the user interface's culture or the invariant one.</summary>
    public void UpdateCurrentUICultureInfo()
    {
        this.CultureInfo = this.UseUICultureInfo ? CultureInfo.CurrentUICulture : CultureInfo.InvariantCulture;
    }
}
