// Chart centre: stand-in for the hidden string holder StringsResources the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class StringsResources
{
    public const string APPLY_COLORING_FILTERS_FOR_ABBREVIATE_VALUES = "{StringsResources.APPLY_COLORING_FILTERS_FOR_ABBREVIATE_VALUES}";
    public const string BACKGROUND = "{StringsResources.BACKGROUND}";
    public const string BORDER_LINE_OPTIONS = "{StringsResources.BORDER_LINE_OPTIONS}";
    public const string COLOR = "{StringsResources.COLOR}";
    public const string COLORING_MODE = "{StringsResources.COLORING_MODE}";
    public const string DELTA_COLOR = "{StringsResources.DELTA_COLOR}";
    public const string ENABLED = "{StringsResources.ENABLED}";
    public const string ENABLED_SETTING_ITEM_TEXT = "{StringsResources.ENABLED_SETTING_ITEM_TEXT}";
    public const string GRID_LINE_OPTIONS = "{StringsResources.GRID_LINE_OPTIONS}";
    public const string HIGHTLIGHTMAXVALUE = "{StringsResources.HIGHTLIGHTMAXVALUE}";
    public const string HIGHTLIGHTMAXVALUE2 = "{StringsResources.HIGHTLIGHTMAXVALUE2}";
    public const string LEFT = "{StringsResources.LEFT}";
    public const string MAX_ALLOWED_DEVIATION_POC_PERCENT = "{StringsResources.MAX_ALLOWED_DEVIATION_POC_PERCENT}";
    public const string MAX_VALUE_FONT = "{StringsResources.MAX_VALUE_FONT}";
    public const string MIN_DEVIATION_POC_TICKS = "{StringsResources.MIN_DEVIATION_POC_TICKS}";
    public const string NEGATIVE_COLOR = "{StringsResources.NEGATIVE_COLOR}";
    public const string NONE = "{StringsResources.NONE}";
    public const string OTHER = "{StringsResources.OTHER}";
    public const string OUT_OF_VALUE_AREA_COLORING_MODE = "{StringsResources.OUT_OF_VALUE_AREA_COLORING_MODE}";
    public const string OUT_OF_VALUE_AREA_CUSTOM_COLORS = "{StringsResources.OUT_OF_VALUE_AREA_CUSTOM_COLORS}";
    public const string POC_BORDER_LINE_OPTIONS = "{StringsResources.POC_BORDER_LINE_OPTIONS}";
    public const string POC_BORDER_LINE_OPTIONS2 = "{StringsResources.POC_BORDER_LINE_OPTIONS2}";
    public const string POC_COLOR = "{StringsResources.POC_COLOR}";
    public const string POC_COLOR2 = "{StringsResources.POC_COLOR2}";
    public const string POSITIVE_COLOR = "{StringsResources.POSITIVE_COLOR}";
    public const string PRESELECTED = "{StringsResources.PRESELECTED}";
    public const string RIGHT = "{StringsResources.RIGHT}";
    public const string SHOW_SIDE_LINE = "{StringsResources.SHOW_SIDE_LINE}";
    public const string TEXT = "{StringsResources.TEXT}";
    public const string TOTAL_FONT = "{StringsResources.TOTAL_FONT}";
    public const string TRADE_COLOR = "{StringsResources.TRADE_COLOR}";
    public const string USER_DEFINED_DATA_TYPE = "{StringsResources.USER_DEFINED_DATA_TYPE}";
    public const string USER_DEFINED_DATA_VALUE_SHOW = "{StringsResources.USER_DEFINED_DATA_VALUE_SHOW}";
    public const string USER_DEFINED_DATA_VALUE_SHOW_TOTALINFO = "{StringsResources.USER_DEFINED_DATA_VALUE_SHOW_TOTALINFO}";
    public const string USER_DEFINED_DATA_VALUE_SHOW_TOTALINFO_NAME = "{StringsResources.USER_DEFINED_DATA_VALUE_SHOW_TOTALINFO_NAME}";
    public const string USER_DEFINED_MISC_COLORING = "{StringsResources.USER_DEFINED_MISC_COLORING}";
    public const string USER_DEFINED_MISC_LABEL = "{StringsResources.USER_DEFINED_MISC_LABEL}";
    public const string USER_DEFINED_MISC_POSITION = "{StringsResources.USER_DEFINED_MISC_POSITION}";
    public const string USER_DEFINED_MISC_SCALING_FONT = "{StringsResources.USER_DEFINED_MISC_SCALING_FONT}";
    public const string USER_DEFINED_VALENCE_VPOS = "{StringsResources.USER_DEFINED_VALENCE_VPOS}";
    public const string USER_DEFINED_VALUEAREA = "{StringsResources.USER_DEFINED_VALUEAREA}";
    public const string USER_DEFINED_VALUEAREA_SELECTOR = "{StringsResources.USER_DEFINED_VALUEAREA_SELECTOR}";
    public const string USE_CUSTOM_MAXIMUM_VALUE = "{StringsResources.USE_CUSTOM_MAXIMUM_VALUE}";
    public const string VALUE_ALIGNMENT = "{StringsResources.VALUE_ALIGNMENT}";
    public const string VALUE_AREA_VAH_LINE_OPTIONS = "{StringsResources.VALUE_AREA_VAH_LINE_OPTIONS}";
    public const string VALUE_AREA_VAL_LINE_OPTIONS = "{StringsResources.VALUE_AREA_VAL_LINE_OPTIONS}";
    public const string VALUE_COLOR = "{StringsResources.VALUE_COLOR}";
    public const string VALUE_FONT = "{StringsResources.VALUE_FONT}";
    public const string VISUALIZATION_FILL_TYPE = "{StringsResources.VISUALIZATION_FILL_TYPE}";
    public const string VISUALIZATION_MODE = "{StringsResources.VISUALIZATION_MODE}";
    public const string VOLUME_COLOR = "{StringsResources.VOLUME_COLOR}";
    public const string WIDTH_OF_HISTOGRAM_PERCENT = "{StringsResources.WIDTH_OF_HISTOGRAM_PERCENT}";
}
