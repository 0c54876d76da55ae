namespace TradingPlatform.BusinessLayer;

public partial class ReportCell
{
    /// <summary>The cell's text as the vendor gave or formatted it.</summary>
    public string Label => this.Text;

    /// <summary>The cell's formatting (the reports panel reformats through it, e.g. volumes in lots).</summary>
    public IFormattingDescription formattingDescription => this.FormattingDescription;
}
