namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>A symbol the user picked.</summary>
public class OperandCustomSymbol : ConditionOperandBase
{
    public OperandCustomSymbol()
        : base("Custom symbol", ConditionOperandBaseType.Symbol)
    { }

    public Symbol Value { get; set; }

    protected override object OperandValue => this.Value;
}
