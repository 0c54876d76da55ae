namespace TradingPlatform.BusinessLayer;

public partial class ScriptInfo
{
    /// <summary>The script's settings as a new instance of it has them (none where it has no settings or can't be made).</summary>
    public IList<SettingItem> Settings
    {
        get
        {
            try
            {
                var instance = Activator.CreateInstance(this.Type, nonPublic: true);
                return this.Type.GetProperty("Settings")?.GetValue(instance) as IList<SettingItem> ?? new List<SettingItem>();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, $"Settings of {this.Name}");
                return new List<SettingItem>();
            }
        }
    }
}
