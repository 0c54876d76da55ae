namespace TradingPlatform.BusinessLayer;

/// <summary>The named group a synthetic is shown under.</summary>
public class SyntheticGroup
{
    public string GroupName { get; }

    public SyntheticGroup(string groupName) => this.GroupName = groupName;

    public override string ToString() => this.GroupName;
}
