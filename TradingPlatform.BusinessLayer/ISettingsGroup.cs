namespace TradingPlatform.BusinessLayer;

/// <summary>A named, ordered group settings are shown in.</summary>
public interface ISettingsGroup
{
    string Name { get; }
    int SortIndex { get; }
}
