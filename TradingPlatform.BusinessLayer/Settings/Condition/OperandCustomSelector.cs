namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>One of a selector property's values, picked by the user.</summary>
public class OperandCustomSelector : ConditionOperandBase
{
    public OperandCustomSelector()
        : base("Custom value", ConditionOperandBaseType.Selector)
    { }

    public SelectItem SelectedItem { get; set; }

    protected override object OperandValue => this.SelectedItem?.Value;
}
