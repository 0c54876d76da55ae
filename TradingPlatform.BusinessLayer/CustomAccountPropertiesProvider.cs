namespace TradingPlatform.BusinessLayer;

/// <summary>The user's own names for accounts (by connection and account id); saved with the settings.</summary>
public sealed partial class CustomAccountPropertiesProvider : ICustomizable
{
    private const string CUSTOM_NAMES = "CustomAccountNames";
    private readonly Dictionary<string, string> names = new();

    public event Action ParametersChanged;

    private static string KeyOf(Account account) => $"{account.ConnectionId}|{account.Id}";

    public string GetCustomName(Account account)
    {
        if (account == null)
            return null;
        lock (this.names)
            return this.names.TryGetValue(KeyOf(account), out var name) ? name : null;
    }

    /// <summary>Sets (or, with an empty name, clears) the user's name for the account.</summary>
    public void SetCustomName(Account account, string name)
    {
        lock (this.names)
        {
            if (string.IsNullOrEmpty(name))
                this.names.Remove(KeyOf(account));
            else
                this.names[KeyOf(account)] = name;
        }
        this.ParametersChanged?.Invoke();
    }

    public IList<SettingItem> Settings
    {
        get
        {
            lock (this.names)
                return new List<SettingItem>
                {
                    new SettingItemGroup(CUSTOM_NAMES, this.names.Select(p => (SettingItem)new SettingItemString(p.Key, p.Value)).ToList()),
                };
        }
        set
        {
            if (value.GetItemByName(CUSTOM_NAMES) is not SettingItemGroup group || group.Value is not IList<SettingItem> items)
                return;
            lock (this.names)
            {
                this.names.Clear();
                foreach (var item in items)
                    if (item?.Value is string name)
                        this.names[item.Name] = name;
            }
            this.ParametersChanged?.Invoke();
        }
    }
}
