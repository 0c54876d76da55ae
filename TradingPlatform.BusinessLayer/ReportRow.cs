namespace TradingPlatform.BusinessLayer;

/// <summary>A report row: one cell per column, in column order.</summary>
public class ReportRow
{
    public List<ReportCell> Cells { get; } = new();

    public void AddCell(object value, FormattingDescription formattingDescription = null) => this.Cells.Add(new ReportCell(value, formattingDescription));
}
