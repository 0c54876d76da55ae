namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// A rule that the user's licence decides: the vendor sets it on (true), and it holds only while the licence grants a
/// rule of the same name (Core.Instance.Licences). Where the licence does not, the rule is off.
/// </summary>
public class LicenceMessageRule : MessageRule
{
    public override object Value
    {
        get => base.Value is true && Core.Instance.Licences.GetLicenceRuleItem(this.Name) != null;
        set => base.Value = value;
    }
}
