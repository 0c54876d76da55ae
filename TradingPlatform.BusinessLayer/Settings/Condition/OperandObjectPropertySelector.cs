namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>A property of the object tested that takes one of the listed values.</summary>
public class OperandObjectPropertySelector : ConditionOperandBase
{
    public OperandObjectPropertySelector(string name, List<SelectItem> items)
        : base(name, ConditionOperandBaseType.Selector)
    {
        this.Items = items ?? new List<SelectItem>();
    }

    public List<SelectItem> Items { get; }
}
