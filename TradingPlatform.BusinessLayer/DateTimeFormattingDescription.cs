namespace TradingPlatform.BusinessLayer;

/// <summary>A UTC time shown to the millisecond.</summary>
public class DateTimeFormattingDescription : FormattingDescription
{
    public DateTimeFormattingDescription(DateTime dateTime) => this.DateTime = dateTime;

    public DateTime DateTime { get; }

    public override string Format(object value) => (value is DateTime d ? d : this.DateTime).ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture);
}
