namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>A property of the object tested, by name (the tester reads its value).</summary>
public class OperandObjectProperty : ConditionOperandBase
{
    public OperandObjectProperty(string name, ConditionOperandBaseType valueType)
        : base(name, valueType)
    { }
}
