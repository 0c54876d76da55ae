namespace TradingPlatform.BusinessLayer;

/// <summary>The synthetics' events and removal.</summary>
public sealed partial class Core
{
    public event Action<Synthetic> SyntheticAdded;
    public event Action<Synthetic> SyntheticRemoved;
    public event Action<Synthetic> SyntheticUpdated;

    /// <summary>Removes the synthetic (it stops listening to its legs) and raises SyntheticRemoved.</summary>
    public void RemoveSynthetic(Synthetic synthetic)
    {
        if (synthetic == null)
            return;
        bool removed;
        lock (this.synthetics)
            removed = this.synthetics.Remove(synthetic);
        if (!removed)
            return;
        synthetic.Release();
        this.SyntheticRemoved?.Invoke(synthetic);
    }

    /// <summary>Raises SyntheticUpdated for a held synthetic that changed.</summary>
    internal void OnSyntheticChanged(Synthetic synthetic)
    {
        bool held;
        lock (this.synthetics)
            held = this.synthetics.Contains(synthetic);
        if (held)
            this.SyntheticUpdated?.Invoke(synthetic);
    }
}
