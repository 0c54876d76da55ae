namespace TradingPlatform.BusinessLayer;

/// <summary>What a button setting runs; its argument and result are the caller's (the editors pass null).</summary>
public delegate object SettingItemActionDelegate(object parameter);

/// <summary>
/// A setting shown as a button (with an optional caption label beside it) that runs its action; the value is the
/// action itself, so there is nothing to store. Its editor comes from the host's factory (kind Custom).
/// </summary>
public class SettingItemAction : SettingItem
{
    public SettingItemAction()
    { }

    public SettingItemAction(string name, SettingItemActionDelegate action, int sortIndex = 0)
        : base(name, action, sortIndex)
    { }

    /// <summary>The caption shown beside the button; empty hides it.</summary>
    public string LabelText { get; set; }

    public override SettingItemType Type => SettingItemType.Custom;

    protected override bool IsValueTypeValid(object value) => value is null or SettingItemActionDelegate;
}
