namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A tab of a settings screen that settings are shown on (inside a parent tab, where it has one), with up to two action
/// buttons (e.g. add, duplicate) and how it opens.
/// </summary>
public partial class SettingItemVisualGroup : ISettingsGroup
{
    public string Text { get; set; }
    public int SortIndex { get; set; }
    public SettingItemVisualGroup Parent { get; set; }

    public GroupActionInfo FirstActionInfo { get; set; }
    public GroupActionInfo SecondActionInfo { get; set; }
    public SettingsGroupCollapseBehaviour CollapseBehaviour { get; set; }

    public SettingItemVisualGroup(string text, int sortIndex = 0, SettingItemVisualGroup parent = null)
    {
        this.Text = text;
        this.SortIndex = sortIndex;
        this.Parent = parent;
        parent?.AddChildGroup(this);
    }

    public override bool Equals(object obj) => obj is SettingItemVisualGroup other && other.Text == this.Text && Equals(other.Parent, this.Parent);
    public override int GetHashCode() => HashCode.Combine(this.Text, this.Parent);
    public override string ToString() => this.Text;
}

/// <summary>How a settings tab opens and closes.</summary>
public enum SettingsGroupCollapseBehaviour
{
    Default,
    AlwaysExpanded,
    AlwaysCollapsed,
    // 046's settings screen: a tab the icon click does not open/close; a tab shown closed in the two-column view
    NotAutoCollapse,
    TwoColumnCollapsed,
    // the option strategies screen: a group the icon click does not open/close
    MultipleMode = NotAutoCollapse,
    // the notification center's custom categories: a group drawn with an underline in its accent colour
    UnderlinedColor,
}

/// <summary>How a tab's action applies the user's edits: to the tab only, or copied to its items too.</summary>
public enum ManualChangesApplyingType
{
    None,
    MirrorToItems,
    MirrorToParents,
    // 046's settings screen: apply or drop the pending edits before the action runs (otherwise it asks)
    ApplyChanges,
    CancelChanges,
    // the notification center's new category: the whole settings tree is built again after the action
    Full,
}

/// <summary>The icon of a settings tab's action button.</summary>
public enum IconType
{
    None,
    Add,
    Copy,
    Document,
    Remove,
    // 046's settings screen's names
    Plus = Add,
    Trash = Remove,
    Dublicate = Copy,
    Duplicate = Copy, // the notification center's name
}

/// <summary>An action button of a settings tab: what it runs (given the action info itself), its tooltip, icon and tag.</summary>
public class GroupActionInfo
{
    /// <summary>Runs the action; its answer (e.g. the name of what it made) is what the screen opens next.</summary>
    public Func<object, string> Action { get; }
    public string Tooltip { get; set; }
    public string Icon { get; set; }
    public IconType IconType { get; set; }
    public object Tag { get; set; }

    /// <summary>Who the action belongs to (e.g. the plugin's id), so a screen routes it back.</summary>
    public string Marker { get; set; }

    /// <summary>Whether the user confirms the action first, with this text.</summary>
    public bool NeedActionConfirmation { get; set; }
    public string ConfirmationText { get; set; }
    public ManualChangesApplyingType ManualChangesApplyingType { get; set; }

    public GroupActionInfo(Action<object> action)
    {
        this.Action = action == null ? null : arg => { action(arg); return null; };
    }

    /// <summary>An action that answers with a text (e.g. the id of what it made).</summary>
    public GroupActionInfo(Func<object, string> action)
    {
        this.Action = action;
    }

    public void Execute() => this.Action?.Invoke(this);
}
