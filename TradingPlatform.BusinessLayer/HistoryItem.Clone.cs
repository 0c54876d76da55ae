namespace TradingPlatform.BusinessLayer;

public abstract partial class HistoryItem : ICloneable
{
    /// <summary>A copy of the item with its values and its own copy of the data stored by SetData.</summary>
    public virtual object Clone()
    {
        var copy = (HistoryItem)this.MemberwiseClone();
        lock (this)
            copy.data = this.data == null ? null : new Dictionary<string, object>(this.data);
        return copy;
    }
}
