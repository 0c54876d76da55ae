/*
 * Adds the same three margin fields as UsdtSwapMarginOrder, under the same JSON keys, to the shape
 * of DerivativeTriggerOrder, so a USDT swap trigger order deserializes with its inherited trigger,
 * price, status and timestamp data plus its margin asset, mode and account.
 */
namespace 낣
{
    using 낰;
    using HuobiGlobalFullVendor.API;
    using Newtonsoft.Json;

    internal class UsdtSwapTriggerOrder : DerivativeTriggerOrder
    {
        private string marginAsset;
        private HoubiGlobalDirevativeUsdtSwapMarginMode marginMode;
        private string marginAccount;

        public UsdtSwapTriggerOrder()
        {
        }

        [JsonProperty("margin_asset")]
        public string MarginAsset
        {
            get => 
                this.marginAsset;
            set => 
                this.marginAsset = value;
        }

        [JsonProperty("margin_mode")]
        public HoubiGlobalDirevativeUsdtSwapMarginMode MarginMode
        {
            get => 
                this.marginMode;
            set => 
                this.marginMode = value;
        }

        [JsonProperty("margin_account")]
        public string MarginAccount
        {
            get => 
                this.marginAccount;
            set => 
                this.marginAccount = value;
        }
    }
}
