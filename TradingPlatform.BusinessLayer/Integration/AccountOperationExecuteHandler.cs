namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>Runs an account operation with the filled-in fields.</summary>
public delegate void AccountOperationExecuteHandler(IList<SettingItem> settings);
