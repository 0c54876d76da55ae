namespace TradingPlatform.BusinessLayer;

public partial class ReportRow
{
    /// <summary>The cells' values in column order; setting them replaces the cells (one per value, no formatting).</summary>
    public object[] Values
    {
        get => this.Cells.Select(c => c.Value).ToArray();
        set
        {
            this.Cells.Clear();
            foreach (var v in value ?? Array.Empty<object>())
                this.AddCell(v);
        }
    }
}
