namespace TradingPlatform.BusinessLayer;

public abstract partial class HistoryItem
{
    private Dictionary<string, object> data;

    /// <summary>Stores a named value on the item (e.g. a processor's marks).</summary>
    public void SetData(string key, object value)
    {
        lock (this)
            (this.data ??= new Dictionary<string, object>())[key] = value;
    }

    /// <summary>Reads a named value stored by SetData, where it is of type T.</summary>
    public bool TryGetData<T>(string key, out T value)
    {
        lock (this)
        {
            if (this.data != null && this.data.TryGetValue(key, out var stored) && stored is T typed)
            {
                value = typed;
                return true;
            }
        }
        value = default;
        return false;
    }
}
