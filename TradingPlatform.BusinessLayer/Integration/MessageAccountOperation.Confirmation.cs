namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageAccountOperation
{
    /// <summary>Refreshes the filled-in fields in place (e.g. available amounts).</summary>
    public AccountOperationUpdateHandler UpdateHandler { get; set; }

    /// <summary>The question to confirm before running with the filled-in fields; null runs without asking.</summary>
    public AccountOperationConfirmationHandler BuildConfirmationHandler { get; set; }
}
