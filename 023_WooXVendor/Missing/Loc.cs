using WooXVendor.API;

namespace WooXConnector.Localization
{
    /// <summary>
    /// The text keys of the order types' settings (src/WooXConnector/WooXTypes.cs). Their texts are hidden: each key is
    /// the trading vendor's name of the setting it reads back in PlaceOrder (WooXStrings, markers here), or a marker of
    /// its own name where the vendor reads none.
    /// </summary>
    internal static class Loc
    {
        internal static string Group => WooXStrings.LocalizationCategory();
        internal static string ReduceOnly => WooXStrings.ReduceOnly();
        internal static string ReduceOnlyText => WooXStrings.ReduceOnlyTitle();
        internal static string PostOnly => WooXStrings.PostOnly();
        internal static string PostOnlyText => "{PostOnlyText}";
        /// <summary>The hidden (iceberg) order's flag; its visible quantity goes with it.</summary>
        internal static string Hidden => WooXStrings.Iceberg();
        internal static string VisibleQuantity => WooXStrings.VisibleQuantity();
        /// <summary>The order's comment, sent as its order tag.</summary>
        internal static string Comment => WooXStrings.OrderTag();
        internal static string SetTriggerPrice => "{SetTriggerPrice}";
        /// <summary>The trailing stop's trigger price: the price that activates it.</summary>
        internal static string TriggerPrice => WooXStrings.ActivationPrice();
        internal static string TriggerPriceText => "{TriggerPriceText}";
    }
}
