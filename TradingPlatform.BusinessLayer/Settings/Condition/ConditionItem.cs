namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>One row of a condition: the first operand compared with the second.</summary>
public class ConditionItem
{
    public ConditionOperandBase Operand1 { get; set; }
    public ConditionOperandBase Operand2 { get; set; }
    public TableConditionType ConditionType { get; set; }

    public ConditionItem()
    { }

    public ConditionItem(ConditionItem item)
    {
        this.Operand1 = item.Operand1;
        this.Operand2 = item.Operand2;
        this.ConditionType = item.ConditionType;
    }
}
