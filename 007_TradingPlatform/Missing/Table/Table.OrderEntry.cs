namespace TradingPlatform.PresentationLayer.Renderers.Table;

public partial class Table
{
    /// <summary>The Delete key was pressed while rows are selected (046's multiple order entry removes its saved orders).</summary>
    public event Action DeletePressed;
}
