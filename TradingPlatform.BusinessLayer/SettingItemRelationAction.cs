namespace TradingPlatform.BusinessLayer;

/// <summary>A relation that runs a callback per parent setting whenever that parent is applied.</summary>
public class SettingItemRelationAction : SettingItemRelation
{
    private readonly Dictionary<string, SettingItemRelationCallback> callbacks;

    public SettingItemRelationAction(Dictionary<string, SettingItemRelationCallback> callbacks)
        : base(callbacks.Keys.ToDictionary(k => k, _ => (IEnumerable<object>)Array.Empty<object>()))
    {
        this.callbacks = callbacks;
    }

    public override bool Apply(SettingItem dependentItem, IEnumerable<SettingItem> items, bool isPopulating = false)
    {
        bool handled = false;
        foreach (var (parentName, callback) in this.callbacks)
        {
            var parent = items.GetItemByName(parentName);
            if (parent != null && callback != null)
                handled |= callback(parent, dependentItem);
        }
        return handled;
    }
}
