namespace TradingPlatform.BusinessLayer;

/// <summary>An indicator class the registry found: its key, name, short name and the type to create.</summary>
public partial class IndicatorInfo : ScriptInfo
{
    public string ShortName { get; }

    public IndicatorInfo(Type type, string name, string shortName)
        : base(type, name)
    {
        this.ShortName = shortName ?? name;
    }
}
