namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageAccountOperation
{
    /// <summary>The operation's name, as a form the user fills in (e.g. deposit).</summary>
    public string Name { get; set; }
    public string ButtonText { get; set; }

    /// <summary>The form's fields.</summary>
    public IList<SettingItem> Settings { get; set; }

    /// <summary>Runs the operation with the filled-in fields.</summary>
    public AccountOperationExecuteHandler ExecuteHandler { get; set; }
}
