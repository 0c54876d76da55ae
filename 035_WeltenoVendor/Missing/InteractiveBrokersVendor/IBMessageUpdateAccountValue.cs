// One account value (key, value, currency) of an account, as the wrapper's updateAccountValue passes it.
namespace InteractiveBrokersVendor;

internal sealed class IBMessageUpdateAccountValue : IBMessage
{
    public readonly string AccountName;
    public readonly string Key;
    public readonly string Value;
    public readonly string Currency;

    public IBMessageUpdateAccountValue(string accountName, string key, string value, string currency)
    {
        AccountName = accountName;
        Key = key;
        Value = value;
        Currency = currency;
    }
}
