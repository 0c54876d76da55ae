namespace TradingPlatform.BusinessLayer;

/// <summary>A report row: one cell per column, in column order.</summary>
public partial class ReportRow
{
    public List<ReportCell> Cells { get; } = new();

    public void AddCell(object value, FormattingDescription formattingDescription = null) => this.Cells.Add(new ReportCell(value, formattingDescription));

    /// <summary>A cell shown as the given text, sorted and compared by its value.</summary>
    public void AddCell(string text, object value, FormattingDescription formattingDescription) => this.Cells.Add(new ReportCell(value, formattingDescription) { GivenText = text });

    /// <summary>The same, with the formatting as the caller holds it (its interface).</summary>
    public void AddCell(string text, object value, IFormattingDescription formattingDescription) => this.AddCell(text, value, formattingDescription as FormattingDescription);
}
