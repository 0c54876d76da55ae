namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

// Other forms the plugin code creates or calls these view controllers in.

public abstract partial class SettingItemViewController
{
    /// <summary>An editor whose template is the one of its setting kind.</summary>
    protected SettingItemViewController(IHtmlBindable bindedObject, SettingItem settingItem, SettingItemType settingItemType, string parentId = null)
        : this(bindedObject, settingItem, GetTemplateId(settingItemType.ToString()), parentId)
    { }
}

public partial class SettingItemNumberViewController<T>
{
    /// <summary>A number editor whose template is the one of its setting kind (e.g. the number with a link).</summary>
    protected SettingItemNumberViewController(IHtmlBindable bindedObject, SettingItem settingItem, SettingItemType settingItemType, string parentId = null)
        : this(bindedObject, settingItem, GetTemplateId(settingItemType.ToString()), parentId)
    { }
}

public partial class DropDownViewController
{
    /// <summary>Localizes the items with the program's own texts (no plugin folder).</summary>
    public void Localize() => this.Localize(null);
}
