namespace TradingPlatform.BusinessLayer;

/// <summary>The user's risk plans and their assignments, kept as settings groups (one per plan) with the host's settings.</summary>
public sealed partial class RiskManager
{
    private readonly object locker = new();
    private List<SettingItem> plans = new();

    /// <summary>The plans were replaced.</summary>
    public event Action RiskPlansChanged;

    /// <summary>The risk plans as settings; setting them replaces the plans.</summary>
    public IList<SettingItem> Settings
    {
        get
        {
            lock (this.locker)
                return this.plans.ToList();
        }
        set
        {
            lock (this.locker)
                this.plans = value?.Where(i => i != null).ToList() ?? new List<SettingItem>();
            this.RiskPlansChanged?.Invoke();
        }
    }
}
