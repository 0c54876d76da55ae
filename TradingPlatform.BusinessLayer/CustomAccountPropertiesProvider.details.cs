namespace TradingPlatform.BusinessLayer;

public sealed partial class CustomAccountPropertiesProvider
{
    public const string CUSTOM_NAME = "CustomName";
    public const string LOCKED = "Locked";

    /// <summary>A user's property of the account by name: "CustomName" (the user's name), "Locked" (locked for trading).</summary>
    public object GetProperty(Account account, string name)
    {
        if (account == null)
            return null;
        return name switch
        {
            CUSTOM_NAME => this.GetCustomName(account),
            LOCKED => account.IsLocked(),
            _ => null,
        };
    }

    /// <summary>Sets a user's property of the account: "CustomName" (string) or "Locked" (bool, or its text).</summary>
    public void SetProperty(Account account, string name, object value)
    {
        if (account == null)
            return;
        switch (name)
        {
            case CUSTOM_NAME:
                this.SetCustomName(account, value as string);
                break;
            case LOCKED:
                account.LockedForTrading = value is bool b ? b : bool.TryParse(value as string, out var parsed) && parsed;
                this.ParametersChanged?.Invoke();
                break;
        }
    }
}
