namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>A date and time the user picked (held in UTC).</summary>
public class OperandCustomDate : ConditionOperandBase
{
    public OperandCustomDate()
        : base("Custom date", ConditionOperandBaseType.DateTime)
    { }

    public DateTime Value { get; set; }

    protected override object OperandValue => this.Value;
}
