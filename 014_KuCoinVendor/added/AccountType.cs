namespace KuCoinVendor.API.SpotExchange.Models
{
    /// <summary>The "type" of a KuCoin account row: main (funding), trade (spot) or margin.</summary>
    enum AccountType
    {
        Main,
        Trade,
        Margin
    }
}
