namespace TradingPlatform.BusinessLayer;

/// <summary>A titled, ordered group settings are shown in (a block or a tab).</summary>
public partial interface ISettingsGroup
{
    string Text { get; }
    int SortIndex { get; }
}
