namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>A condition setting (its value a <see cref="ConditionData"/>) and the operands its editor offers.</summary>
public class SettingItemCondition : SettingItem
{
    public SettingItemCondition()
    { }

    public SettingItemCondition(string name, ConditionData value, List<ConditionOperandBase> availableOperands, int sortIndex = 0)
        : base(name, value, sortIndex)
    {
        this.AvailableOperands = availableOperands ?? new List<ConditionOperandBase>();
    }

    public List<ConditionOperandBase> AvailableOperands { get; set; } = new();

    public override SettingItemType Type => SettingItemType.Condition;

    protected override bool IsValueTypeValid(object value) => value is null or ConditionData;
}
