namespace TradingPlatform.BusinessLayer;

/// <summary>Updates the dependent setting when the parent setting changes; true when it changed something.</summary>
public delegate bool SettingItemRelationCallback(SettingItem parent, SettingItem dependent);
