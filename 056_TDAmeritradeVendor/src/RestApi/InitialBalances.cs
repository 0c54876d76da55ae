/*
 * Holds one snapshot of account balances read from JSON, reached through the initialBalances
 * property of SecuritiesAccount. Every member is a settable property named exactly as its JSON
 * key, so serialization and parsing use the same names. All amounts are doubles and one flag is a
 * bool; nothing is computed or checked here.
 */
using System.Text.Json.Serialization;

namespace TDAmeritradeVendor.RestApi
{
    public class InitialBalances
    {
        /// <summary>
        /// A key missing from the response leaves its property at 0, which can't be told apart from
        /// a reported zero.
        /// </summary>
        [JsonPropertyName("accruedInterest")]            public double accruedInterest            { get; set; }
        [JsonPropertyName("availableFundsNonMarginableTrade")]public double availableFundsNonMarginableTrade { get; set; }
        [JsonPropertyName("bondValue")]                  public double bondValue                  { get; set; }
        [JsonPropertyName("buyingPower")]                public double buyingPower                { get; set; }
        [JsonPropertyName("cashBalance")]                public double cashBalance                { get; set; }
        [JsonPropertyName("cashAvailableForTrading")]    public double cashAvailableForTrading    { get; set; }
        [JsonPropertyName("cashReceipts")]               public double cashReceipts               { get; set; }
        [JsonPropertyName("dayTradingBuyingPower")]      public double dayTradingBuyingPower      { get; set; }
        [JsonPropertyName("dayTradingBuyingPowerCall")]  public double dayTradingBuyingPowerCall  { get; set; }
        [JsonPropertyName("dayTradingEquityCall")]       public double dayTradingEquityCall       { get; set; }
        [JsonPropertyName("equity")]                     public double equity                     { get; set; }
        /// <summary>
        /// Stored exactly as received; no scaling is applied, so callers must know whether the
        /// server sends a fraction or a whole-number percentage.
        /// </summary>
        [JsonPropertyName("equityPercentage")]           public double equityPercentage           { get; set; }
        [JsonPropertyName("liquidationValue")]           public double liquidationValue           { get; set; }
        [JsonPropertyName("longMarginValue")]            public double longMarginValue            { get; set; }
        [JsonPropertyName("longOptionMarketValue")]      public double longOptionMarketValue      { get; set; }
        [JsonPropertyName("longStockValue")]             public double longStockValue             { get; set; }
        [JsonPropertyName("maintenanceCall")]            public double maintenanceCall            { get; set; }
        [JsonPropertyName("maintenanceRequirement")]     public double maintenanceRequirement     { get; set; }
        [JsonPropertyName("margin")]                     public double margin                     { get; set; }
        [JsonPropertyName("marginEquity")]               public double marginEquity               { get; set; }
        [JsonPropertyName("moneyMarketFund")]            public double moneyMarketFund            { get; set; }
        [JsonPropertyName("mutualFundValue")]            public double mutualFundValue            { get; set; }
        [JsonPropertyName("regTCall")]                   public double regTCall                   { get; set; }
        [JsonPropertyName("shortMarginValue")]           public double shortMarginValue           { get; set; }
        [JsonPropertyName("shortOptionMarketValue")]     public double shortOptionMarketValue     { get; set; }
        [JsonPropertyName("shortStockValue")]            public double shortStockValue            { get; set; }
        [JsonPropertyName("totalCash")]                  public double totalCash                  { get; set; }
        /// <summary>
        /// The only non-numeric member; an absent key reads as false, the same as an explicit
        /// false.
        /// </summary>
        [JsonPropertyName("isInCall")]                   public bool   isInCall                   { get; set; }
        [JsonPropertyName("unsettledCash")]              public double unsettledCash              { get; set; }
        [JsonPropertyName("pendingDeposits")]            public double pendingDeposits            { get; set; }
        [JsonPropertyName("marginBalance")]              public double marginBalance              { get; set; }
        [JsonPropertyName("shortBalance")]               public double shortBalance               { get; set; }
        /// <summary>
        /// Like the others, this is read only, never derived from the fields above; sums across
        /// fields are not checked to match it.
        /// </summary>
        [JsonPropertyName("accountValue")]               public double accountValue               { get; set; }
    }
}
