namespace TradingPlatform.BusinessLayer.Utils;

public partial class Map<T1, T2>
{
    /// <summary>Empties both directions (051's OCO strategy clears its key map when disposed).</summary>
    public void Clear()
    {
        this.direct.Clear();
        this.reverse.Clear();
    }
}
