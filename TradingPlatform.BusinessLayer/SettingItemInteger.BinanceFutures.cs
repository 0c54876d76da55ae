namespace TradingPlatform.BusinessLayer;

public partial class SettingItemInteger
{
    /// <summary>
    /// An integer setting whose text follows a culture (022's futures leverage editor passes 0: the current one); the
    /// value is held as any integer setting's, and shown in the current culture as all numbers are.
    /// </summary>
    public SettingItemInteger(string name, int value, int culture, int sortIndex = 0)
        : this(name, value, sortIndex)
    {
    }
}
