using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using Newtonsoft.Json;

namespace KuCoinVendor.API.DerivativeExchange
{
    /// <summary>
    /// Wallet balance snapshot; each figure is null when absent from the message.
    /// </summary>
    internal class WSWalletBalance
    {
        /// <summary>Account equity = marginBalance + Unrealised PNL</summary>
		[JsonProperty("accountEquity")]
        public double? AccountEquity { get; set; }
        /// <summary>Margin balance = positionMargin + orderMargin + frozenFunds + availableBalance - unrealisedPNL</summary>
        [JsonProperty("marginBalance")]
        public double? MarginBalance { get; set; }
        /// <summary>Order margin of all active orders (including leverage)</summary>
        [JsonProperty("orderMargin")]
        public double? OrderMargin { get; set; }
        /// <summary>Frozen funds for withdrawal and out-transfer</summary>
        [JsonProperty("frozenFunds")]
        public double? FrozenFunds { get; set; }
        /// <summary>balance available to withdrawal and out-transfer</summary>
        [JsonProperty("availableBalance")]
        public double? AvailableBalance { get; set; }
        /// <summary>currency code</summary>
        [JsonProperty("currency")]
        public string Currency { get; set; }
    }
}
