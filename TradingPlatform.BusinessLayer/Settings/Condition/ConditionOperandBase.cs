namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>
/// One side of a condition: a property of the object tested (by name) or a value the user typed. Two operands compare
/// equal when they are of one kind, with one name and one value.
/// </summary>
public abstract partial class ConditionOperandBase : IComparable<ConditionOperandBase>
{
    protected ConditionOperandBase(string name, ConditionOperandBaseType valueType)
    {
        this.Name = name;
        this.ValueType = valueType;
    }

    public string Name { get; }

    public ConditionOperandBaseType ValueType { get; }

    /// <summary>The operand's value (null for a property, which takes its value from the object tested).</summary>
    protected virtual object OperandValue => null;

    public int CompareTo(ConditionOperandBase other)
    {
        if (other is null)
            return 1;
        if (ReferenceEquals(this, other))
            return 0;
        if (this.GetType() != other.GetType())
            return string.CompareOrdinal(this.GetType().Name, other.GetType().Name);
        int byName = string.CompareOrdinal(this.Name, other.Name);
        if (byName != 0)
            return byName;
        return Equals(this.OperandValue, other.OperandValue) ? 0 : 1;
    }

    public override string ToString() => this.Name;
}
