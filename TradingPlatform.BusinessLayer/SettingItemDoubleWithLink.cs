namespace TradingPlatform.BusinessLayer;

/// <summary>A number setting with a link beside it (e.g. "the most"): clicking the link runs its action with the setting.</summary>
public class SettingItemDoubleWithLink : SettingItemDouble
{
    public Action<object> LinkAction { get; set; }

    public string LinkText { get; set; }

    public override SettingItemType Type => SettingItemType.DoubleWithLink;

    public SettingItemDoubleWithLink(string name, double value, Action<object> linkAction, int sortIndex = 0)
        : base(name, value, sortIndex)
    {
        this.LinkAction = linkAction;
    }
}
