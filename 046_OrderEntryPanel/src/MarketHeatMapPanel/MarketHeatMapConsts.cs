/*
 * Setting names for the heat map panel as constants. The text can differ from the constant's name;
 * for example, SOURCE_TYPE_SETTING_NAME holds "Compare Mode".
 */
namespace MarketHeatMapPanel;

internal static class MarketHeatMapConsts
{
    public const string VIEW_MODE_SETTING_NAME = "View Mode";
    public const string DATA_MODE_SETTING_NAME = "Data Mode";
    public const string SELECTED_DATE_SETTING_NAME = "Selected date";
    public const string SOURCE_TYPE_SETTING_NAME = "Compare Mode";
    public const string SHOW_TOOLBAR_SETTING_NAME = "ShowToolbar";
    public const string VIEW_RENDERERS_SETTING_NAME = "ViewRenderersGroup";
    public const string SYMBOLS_SETTING_NAME = "CurrentSymbols";
}
