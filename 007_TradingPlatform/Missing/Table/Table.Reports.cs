namespace TradingPlatform.PresentationLayer.Renderers.Table;

public partial class Table
{
    /// <summary>Refreshes the shown rows from their items (a panel's timer calls it) and redraws the grid.</summary>
    public void UpdateDisplayedRows() => this.UpdateAllItems();
}
