namespace TradingPlatform.BusinessLayer;

public partial class ColumnBaseInformation
{
    /// <summary>The column's header key (what a table alert's condition names its column by).</summary>
    public string ColumnHeaderName => this.Key;
}
