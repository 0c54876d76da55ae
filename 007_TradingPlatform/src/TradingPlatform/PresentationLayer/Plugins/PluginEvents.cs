/*
 * String names for plugin events, of the kind that IPluginEvents takes as eventName.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public static class PluginEvents
    {
        public const string POPUP_CLOSE = "PopupClose";
        public const string SELECTED_SYMBOL_CHANGED = "SelectedSymbolChanged";
        public const string SELECTED_ACCOUNT_CHANGED = "SelectedAccountChanged";
        public const string ORDER_PARAMETERS_CHANGED = "OrderParametersChanged";
    }
}
