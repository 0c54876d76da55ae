namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>An account the user picked.</summary>
public class OperandCustomAccount : ConditionOperandBase
{
    public OperandCustomAccount()
        : base("Custom account", ConditionOperandBaseType.Account)
    { }

    public Account Value { get; set; }

    protected override object OperandValue => this.Value;
}
