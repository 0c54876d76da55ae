/*
 * Extends NativeDerivativeOrder, referenced through the alias 낰넀, with the margin asset, margin
 * mode and margin account that Newtonsoft.Json reads from the "margin_asset", "margin_mode" and
 * "margin_account" keys, so one object carries both the inherited order data and these margin
 * settings of a USDT swap order.
 */
namespace 낣
{
    using 낰;
    using HuobiGlobalFullVendor.API;
    using Newtonsoft.Json;
    using 낰넀 = HuobiGlobalFullVendor.API.Models.NativeDerivativeOrder;

    internal class UsdtSwapMarginOrder : 낰넀
    {
        private string marginAsset;
        private HoubiGlobalDirevativeUsdtSwapMarginMode marginMode;
        private string marginAccount;

        public UsdtSwapMarginOrder()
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
