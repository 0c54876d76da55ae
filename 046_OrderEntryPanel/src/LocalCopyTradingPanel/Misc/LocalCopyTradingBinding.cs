/*
 * Groups the copy-trading panel's string keys as constants: every name ending in COMMAND holds a
 * value ending in Command, and the other names hold plain keys.
 */
namespace LocalCopyTradingPanel.Misc;

/// <summary>
/// Static and const only, so there is nothing to construct or initialize.
/// </summary>
public static class LocalCopyTradingBinding
{
    public const string QUANTITY_MODE = "quantityMode";
    /// <summary>
    /// The value is isActiveCommand, not a spelling built from the constant name, so a key typed by
    /// hand must copy the value.
    /// </summary>
    public const string SET_ACTIVE_COMMAND = "isActiveCommand";
    public const string OPEN_OE_COMMAND = "openOeCommand";
    public const string SHOW_LOGS = "showLogs";
    public const string LOGS = "logs";
    public const string LOGS_RANGE = "logsRange";
    public const string ALLOWED_LOGS_RANGES = "allowedLogsRanges";
    public const string SET_CUSTOM_FROM_COMMAND = "setCustomFromCommand";
    public const string SET_CUSTOM_TO_COMMAND = "setCustomToCommand";
    public const string LOAD_LOGS_CUSTOM_RANGE_COMMAND = "loadLogsCustomRangeCommand";
    public const string CLEAR_LOGS_COMMAND = "clearLogsCommand";
    public const string OPEN_SYMBOLS_MAPPING_SCREEN_COMMAND = "openSymbolsMappingScreenCommand";
    public const string PARENT_SYMBOL = "parentSymbol";
    public const string CHILD_SYMBOL = "childSymbol";
    public const string MAPS = "maps";
    public const string DEPENDENCY_MAPS = "dependencyMaps";
    public const string MAPS_BUTTON_TEXT = "mapsButtonText";
    public const string BOT_NAME_ERROR = "botNameError";
    public const string IS_NOT_FOUND_VISIBLE = "isNotFoundVisible";
}
