namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>The kind of value a condition's operand stands for (it picks the comparisons and the value editor).</summary>
public enum ConditionOperandBaseType
{
    String,
    Number,
    DateTime,
    Boolean,
    Symbol,
    Account,
    Selector,
    Object,
}
