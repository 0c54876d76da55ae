namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>A custom action kept as its settings (its kind is the ActionCode setting), as alerts store their actions.</summary>
public class ActionWrapper
{
    public IList<SettingItem> Settings { get; set; } // set: the advanced alert editor copies an edited action back

    public ActionWrapper(IList<SettingItem> settings)
    {
        this.Settings = settings ?? new List<SettingItem>();
    }

    /// <summary>The kind of the action its settings describe.</summary>
    public CustomActionType ActionType => (CustomActionType)this.Settings.GetValue<int>(CustomAction.TYPE_SETTING_NAME);

    public override string ToString() => this.ActionType.ToString();
}
