namespace TradingPlatform.BusinessLayer;

// What 046's settings screen reads of a group beyond its title: where it sits in the tree of tabs and its two action
// buttons. A group without them (a separator block) is a root without children or actions.
public partial interface ISettingsGroup
{
    ISettingsGroup ParentGroup => null;
    IList<ISettingsGroup> ChildGroups => Array.Empty<ISettingsGroup>();
    GroupActionInfo FirstActionInfo => null;
    GroupActionInfo SecondActionInfo => null;
}

/// <summary>A group that says how its tab opens and closes.</summary>
public interface ISettingsGroupCollapseBehaviour
{
    SettingsGroupCollapseBehaviour CollapseBehaviour { get; }
}
