namespace TradingPlatform.PresentationLayer.Renderers.Table;

public partial class Table
{
    /// <summary>A table with no item: no columns, no rows (046's screener keeps such a hidden table only for the
    /// alerts it reads back when its watchlist has none).</summary>
    public void Initialize() => Initialize(null, null);
}
