namespace TradingPlatform.BusinessLayer;

/// <summary>A report cell: its value and how it is shown.</summary>
public partial class ReportCell
{
    public ReportCell(object value, FormattingDescription formattingDescription)
    {
        this.Value = value;
        this.FormattingDescription = formattingDescription;
    }

    public object Value { get; }

    /// <summary>The text shown for the value, where the vendor gives one (null: shown through the formatting).</summary>
    public string GivenText { get; init; }

    public FormattingDescription FormattingDescription { get; }

    public string Text => this.GivenText ?? this.FormattingDescription?.Format(this.Value) ?? Convert.ToString(this.Value, System.Globalization.CultureInfo.InvariantCulture);
}
