namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>A text the user typed.</summary>
public class OperandCustomString : ConditionOperandBase
{
    public OperandCustomString()
        : base("Custom value", ConditionOperandBaseType.String)
    { }

    public string Value { get; set; }

    protected override object OperandValue => this.Value;
}
