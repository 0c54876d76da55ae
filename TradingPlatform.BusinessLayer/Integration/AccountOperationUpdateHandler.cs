namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>Refreshes an account operation's filled-in fields in place.</summary>
public delegate void AccountOperationUpdateHandler(IList<SettingItem> settings);
