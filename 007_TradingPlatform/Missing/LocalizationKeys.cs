// Chart centre: stand-in for the hidden string holder LocalizationKeys the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class LocalizationKeys
{
    public const string BACKGROUND = "{LocalizationKeys.BACKGROUND}";
    public const string BACKGROUND_BDR = "{LocalizationKeys.BACKGROUND_BDR}";
    public const string BKGRND_BDR = "{LocalizationKeys.BKGRND_BDR}";
    public const string BORDER = "{LocalizationKeys.BORDER}";
    public const string BRUSH = "{LocalizationKeys.BRUSH}";
    public const string COLOR = "{LocalizationKeys.COLOR}";
    public const string COLOR_ALTERNATIVE = "{LocalizationKeys.COLOR_ALTERNATIVE}";
    public const string COLOR_MAIN = "{LocalizationKeys.COLOR_MAIN}";
    public const string FONT = "{LocalizationKeys.FONT}";
    public const string GROUP_MOVED_BUTTON = "{LocalizationKeys.GROUP_MOVED_BUTTON}";
    public const string MOVE_TO_BEGIN = "{LocalizationKeys.MOVE_TO_BEGIN}";
    public const string OTHER_ICON_COLOR = "{LocalizationKeys.OTHER_ICON_COLOR}";
    public const string SETTINGS_FONT = "{LocalizationKeys.SETTINGS_FONT}";
    public const string SETTINGS_TEXT_COLOR = "{LocalizationKeys.SETTINGS_TEXT_COLOR}";
    public const string SHOW = "{LocalizationKeys.SHOW}";
    public const string SHOW_ITEM = "{LocalizationKeys.SHOW_ITEM}";
    public const string SHOW_ITEMS_GROUP = "{LocalizationKeys.SHOW_ITEMS_GROUP}";
    public const string VISIBLE = "{LocalizationKeys.VISIBLE}";
    public const string Volume = "{LocalizationKeys.Volume}";
    public const string X_POS = "{LocalizationKeys.X_POS}";
    public const string Y_POS = "{LocalizationKeys.Y_POS}";
}
