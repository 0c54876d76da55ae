/*
 * Reads USDT-swap account and position records from JSON, adding the margin asset, mode and
 * account to the shared account and position types. Account records can nest per-contract details
 * of the same type in ContractDetail.
 */
using HuobiGlobalFullVendor.API;
using HuobiGlobalFullVendor.Derivatives;
using Newtonsoft.Json;
using Info = 낰.AccountInfo;

namespace HuobiGlobalFullVendor.UsdtSwaps {
    internal class UsdtSwapAccountInfo : Info {
        [JsonProperty("margin_asset")]
        public string MarginAsset { get; set; }

        [JsonProperty("margin_mode")]
        public HoubiGlobalDirevativeUsdtSwapMarginMode MarginMode { get; set; }

        [JsonProperty("margin_account")]
        public string MarginAccount { get; set; }

        [JsonProperty("contract_code")]
        public string ContractCode { get; set; }

        [JsonProperty("contract_detail")]
        public UsdtSwapAccountInfo[] ContractDetail {
            get; set;
        }

        /// <summary>
        /// Uses the inherited Symbol when it is present and falls back to MarginAsset when Symbol
        /// is null.
        /// </summary>
        public override string Currency => Symbol ?? MarginAsset;
    }

    internal class UsdtSwapPosition : DerivativePosition {
        [JsonProperty("margin_asset")]
        public string MarginAsset { get; set; }

        [JsonProperty("margin_mode")]
        public HoubiGlobalDirevativeUsdtSwapMarginMode MarginMode { get; set; }

        [JsonProperty("margin_account")]
        public string MarginAccount { get; set; }

        /// <summary>
        /// Appends "_" and the text GetEnumMember returns for MarginMode to the base key. Positions
        /// with the same contract and side but different margin modes therefore get distinct ids.
        /// </summary>
        public override string Id => base.Id + "_" + TradingPlatform.BusinessLayer.Utils.EnumExtensions.GetEnumMember(MarginMode);
    }
}
