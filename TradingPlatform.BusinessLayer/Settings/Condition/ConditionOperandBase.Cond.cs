namespace TradingPlatform.BusinessLayer.Settings.Condition;

// 007's condition editors put operands into drop-down items, whose values are plain IComparable, and find the
// chosen second operand among them by its name.
public abstract partial class ConditionOperandBase : IComparable
{
    /// <summary>As <see cref="CompareTo(ConditionOperandBase)"/> for an operand; a name is compared with this operand's
    /// name; anything else is after it.</summary>
    int IComparable.CompareTo(object obj) => obj switch
    {
        ConditionOperandBase other => this.CompareTo(other),
        string name => string.CompareOrdinal(this.Name, name),
        _ => 1,
    };
}
