namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>Builds the question to confirm before an account operation runs; null runs it without asking.</summary>
public delegate string AccountOperationConfirmationHandler(IList<SettingItem> settings);
