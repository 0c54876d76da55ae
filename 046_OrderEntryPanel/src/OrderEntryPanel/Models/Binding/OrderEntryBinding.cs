/*
 * String keys for the order entry screen: a command for changed order settings, stop loss and take
 * profit lists, bracket and lot display options, and the placing strategy with its settings
 * wrapper. It also holds trading, lookup and label switches, margin info keys, and a few commands.
 */
namespace OrderEntryPanel.Models.Binding;

/// <summary>
/// Internal, so only code in the same assembly can use these keys.
/// </summary>
internal static class OrderEntryBinding
{
    public const string ADDITIONAL_PARAMETERS = "additionalParameters";

    public const string ORDER_SETTINGS_CHANGED_COMMAND = "orderSettingsChangedCommand";

    public const string STOP_LOSS_ITEMS = "stopLossItems";
    public const string TAKE_PROFIT_ITEMS = "takeProfitItems";

    public const string DISPLAY_QUANTITY_IN_LOTS = "displayQuantityInLots";
    /// <summary>
    /// The value is bracketMode, singular, though the constant name says BRACKETS.
    /// </summary>
    public const string BRACKETS_MODE = "bracketMode";

    public const string IS_MULTI_BRACKET_ALLOWED = "isMultiBracketAllowed";

    public const string ORDER_PLACING_STRATEGY = "orderPlacingStrategy";
    public const string ORDER_PLACING_STRATEGY_SETTINGS_WRAPPER = "orderPlacingStrategySettingsWrapper";

    public const string IS_TRADING_ENABLED = "isTradingEnabled";
    public const string SHOW_SYMBOL_LOOKUP = "showSymbolLookup";
    public const string SHOW_ACCOUNT_LOOKUP = "showAccountLookup";
    public const string IS_NO_LABELS_ENABLED = "isNoLabelsEnabled";
    public const string IS_SHOW_ORDER_PARAMETERS_ENABLED = "isShowOrderParametersEnabled";
    public const string QUICK_BUTTONS = "quickButtons";
    public const string ORDER_TYPES = "orderTypes";
    public const string SET_PRICE_COMMAND = "setPriceCommand";
    public const string SAVE_ACTION = "saveAction";
    public const string ALLOW_MODIFY_ORDER_TYPE = "allowModifyOrderType";
    public const string MARGIN_INFO_PARAMETERS = "marginInfoParameters";
    public const string MARGIN_INFO_VISIBLE = "marginInfoVisible";
    public const string ALLOW_CLOSE_POSITION_QUANTITY = "allowClosePositionQuantity";
    public const string RESET_QUANTITY = "resetQuantity";
    public const string IS_TRADING_LOCKED = "isTradingLocked";
    /// <summary>
    /// Holds tradingLockedText, whose word order differs from the constant name.
    /// </summary>
    public const string LOCK_TRADING_TEXT = "tradingLockedText";
    /// <summary>
    /// marginInfoVisible, showMarginInfo and marginInfoAllowed are three distinct strings, so none
    /// of them stands in for another.
    /// </summary>
    public const string SHOW_MARGIN_INFO = "showMarginInfo";
    public const string MARGIN_INFO_ALLOWED = "marginInfoAllowed";
    public const string IS_SWITCH_SIDES_ENABLED = "isSwitchSidesEnabled";
}
