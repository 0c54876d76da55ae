/*
 * Holds one account's balance record read from JSON, optionally with nested margin info, and
 * compares two records field by field to tell whether the balances changed.
 */
#nullable enable
using Newtonsoft.Json;

namespace 낭;

internal class AccountState
{
    [JsonProperty("ACCOUNT")]
    public required string Account { get; set; }
    [JsonProperty("CURRENCY_CODE")]
    public required string Currency { get; set; }
    [JsonProperty("REG_CODE")]
    public string? RegCode { get; set; }
    [JsonProperty("CASH_BALANCE")]
    public double? CashBalance { get; set; }
    [JsonProperty("OPEN_TRADE_EQUITY")]
    public double? OpenTradeEquity { get; set; }
    [JsonProperty("TOTAL_EQUITY")]
    public double? TotalEquity { get; set; }
    [JsonProperty("NET_LIQUIDITY")]
    public double? NetLiquidity { get; set; }
    [JsonProperty("COMMISSIONS")]
    public double? Commissions { get; set; }
    [JsonProperty("FEES")]
    public double? Fees { get; set; }
    [JsonProperty("DAYS_ON_CALL")]
    public int? DaysOnCall { get; set; }
    [JsonProperty("MARGIN_INFO")]
    public AccountMargin? MarginInfo { get; set; }

    public string AccountId => Account;
    /// <summary>
    /// Joins Account and Currency with the string from a.v.내() between them.
    /// </summary>
    public string AccountName => Account + a.v.내() + Currency;

    /// <summary>
    /// Returns true only when cash, total equity, net liquidity, commissions, fees and days on call
    /// all match and the accounts are the same. OpenTradeEquity, RegCode, Currency and MarginInfo
    /// are not compared, so a change in only those still reports equal balances.
    /// </summary>
    internal bool HasSameBalances(AccountState other)
    {
        // Lifted nullable comparisons treat two nulls as equal and a null against a value as
        // different. Doubles are compared exactly, so even a tiny rounding difference counts as a
        // change.
        if (CashBalance == other.CashBalance && TotalEquity == other.TotalEquity && NetLiquidity == other.NetLiquidity &&
            Commissions == other.Commissions && DaysOnCall == other.DaysOnCall && Fees == other.Fees)
        {
            return Account == other.Account;
        }

        return false;
    }
}
