using 냬;
using TradingPlatform.BusinessLayer.Utils;
using Newtonsoft.Json;

namespace KuCoinVendor.API.DerivativeExchange
{
    /// <summary>
    /// Wallet message; it exposes both the order margin and the available and hold balances.
    /// </summary>
    internal class WSWallet : IOrderMarginChange, IAvailableBalanceChange
    {
        /// <summary>Order margin of USDT-Margined Contracts / Order margin of Coin-Margined Contracts</summary>
        [JsonProperty("orderMargin")]
        public double? OrderMargin { get; set; }
        /// <summary>Available balance of contract wallet</summary>
        [JsonProperty("availableBalance")]
        public double? AvailableBalance { get; set; }
        /// <summary>Hold balance of contract wallet</summary>
        [JsonProperty("holdBalance")]
        public double? HoldBalance { get; set; }
        /// <summary>Cash to be withdrawn of contract wallet</summary>
        [JsonProperty("withdrawHold")]
        public double? WithdrawHold { get; set; }
        /// <summary>Margin currency, for example, XBT, USDT</summary>
        [JsonProperty("currency")]
        public string Currency { get; set; }
    }
}
