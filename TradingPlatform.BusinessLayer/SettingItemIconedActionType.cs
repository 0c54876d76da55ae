namespace TradingPlatform.BusinessLayer;

/// <summary>The icon an action setting's button shows.</summary>
public enum SettingItemIconedActionType
{
    Settings,
    Remove,
    Open,
    Send,
    Cancel,
}
