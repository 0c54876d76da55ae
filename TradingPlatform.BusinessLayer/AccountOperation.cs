using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>An operation on accounts a connection's vendor offers (deposit, withdrawal, borrow…): a form of settings, a
/// button text, and the vendor's handlers that refresh the form, build the confirmation question and run it.</summary>
public class AccountOperation : IComparable
{
    private readonly MessageAccountOperation message;

    internal AccountOperation(MessageAccountOperation message) => this.message = message;

    public string Name => this.message.Name;
    public string ButtonText => this.message.ButtonText;

    /// <summary>The operation's own form; callers edit a copy and hand it to the methods below.</summary>
    public IList<SettingItem> Settings => this.message.Settings ?? new List<SettingItem>();

    /// <summary>The question to ask before running, or null when the operation runs without asking.</summary>
    public string BuildConfirmation(IList<SettingItem> settings) => this.message.BuildConfirmationHandler?.Invoke(settings);

    public void Execute(IList<SettingItem> settings) => this.message.ExecuteHandler?.Invoke(settings);

    /// <summary>Lets the vendor refresh the filled-in form (labels, limits) in place.</summary>
    public void Update(IList<SettingItem> settings) => this.message.UpdateHandler?.Invoke(settings);

    /// <summary>Operations order by name (a drop-down item holds the operation as its comparable value).</summary>
    public int CompareTo(object obj) => obj is AccountOperation other ? string.Compare(this.Name, other.Name, StringComparison.Ordinal) : 1;
}
