/*
 * Flags for loading user trade and order history, plus a derivative account name.
 */
namespace HuobiGlobalFullVendor.Settings {
    internal class HuobiVendorSettings {
        public bool LoadUserTradesHistory { get; set; }
        public bool LoadUserOrdersHistory { get; set; }
        public string DerivativeAccountName { get; internal set; }
    }
}
