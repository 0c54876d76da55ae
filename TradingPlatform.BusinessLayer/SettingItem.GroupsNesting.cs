namespace TradingPlatform.BusinessLayer;

// A setting's place in the groups that hold it (046's settings screen hands a changed setting back inside its groups).
public abstract partial class SettingItem
{
    /// <summary>The group whose list holds this setting (set by the group).</summary>
    public SettingItemGroup OwnerGroup { get; internal set; }

    /// <summary>This setting inside copies of the groups that hold it, up to the top; each copy holds only the next one,
    /// so the owner's Settings setter sees just this setting where it stands.</summary>
    public SettingItem RestoreGroupsNesting()
    {
        SettingItem nested = this;
        for (var group = this.OwnerGroup; group != null; group = group.OwnerGroup)
            nested = group.CopyHolding(nested);
        return nested;
    }

    /// <summary>Runs the action with the value's changing reason set to the given one (the previous reason after it).</summary>
    public void InvokeActionWithReason(SettingItemValueChangingReason reason, Action action)
    {
        var previous = this.ValueChangingReason;
        this.ValueChangingReason = reason;
        try
        {
            action();
        }
        finally
        {
            this.ValueChangingReason = previous;
        }
    }
}

public partial class SettingItemGroup
{
    private void OwnItems()
    {
        foreach (var item in this.value)
            if (item != null)
                item.OwnerGroup = this;
    }

    /// <summary>A copy of this group holding only the given setting (the setting keeps its own group).</summary>
    internal SettingItemGroup CopyHolding(SettingItem item)
    {
        var copy = (SettingItemGroup)this.MemberwiseClone();
        copy.value = new List<SettingItem> { item };
        return copy;
    }
}
