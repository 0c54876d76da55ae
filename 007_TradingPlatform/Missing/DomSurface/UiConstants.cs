// DOM surface: stand-ins for the hidden holders the book panel of the DOM surface reads (UiConstants,
// SettingsHolderKeys; their texts are absent): each member is a marker made from its own name, in brackets (braces would
// make the number format among them invalid); no text is guessed. Setting keys stay distinct, so settings round-trip.
namespace TradingPlatform.PresentationLayer.Renderers
{
    internal static class UiConstants
    {
        public const string ALIGN_LEFT = "[UiConstants.ALIGN_LEFT]";
        public const string ALIGN_RIGHT = "[UiConstants.ALIGN_RIGHT]";
        public const string BUY_TEXT = "[UiConstants.BUY_TEXT]";
        public const string CUMULATIVE = "[UiConstants.CUMULATIVE]";
        public const string DAY_VOLUME_TEXT = "[UiConstants.DAY_VOLUME_TEXT]";
        public const string DOM_METHOD = "[UiConstants.DOM_METHOD]";
        public const string FONT_SEGOE_UI_REGULAR = "[UiConstants.FONT_SEGOE_UI_REGULAR]";
        public const string HISTO_DIR = "[UiConstants.HISTO_DIR]";
        public const string INTEGER_FORMAT = "[UiConstants.INTEGER_FORMAT]";
        public const string LOCALIZATION_GROUP = "[UiConstants.LOCALIZATION_GROUP]";
        public const string POC = "[UiConstants.POC]";
        public const string SELL_TEXT = "[UiConstants.SELL_TEXT]";
        public const string SETTINGS_INDICATOR = "[UiConstants.SETTINGS_INDICATOR]";
        public const string SETTINGS_TEXT = "[UiConstants.SETTINGS_TEXT]";
        public const string TEXT_AND_BACK_COLOR_TEXT1 = "[UiConstants.TEXT_AND_BACK_COLOR_TEXT1]";
        public const string TEXT_AND_BACK_COLOR_TEXT2 = "[UiConstants.TEXT_AND_BACK_COLOR_TEXT2]";
        public const string VOLUME_FONT_TEXT = "[UiConstants.VOLUME_FONT_TEXT]";
        public const string VOLUME_TEXT_COLOR_TEXT = "[UiConstants.VOLUME_TEXT_COLOR_TEXT]";
    }

    internal static class SettingsHolderKeys
    {
        public const string ALIGNMENT_KEY = "[SettingsHolderKeys.ALIGNMENT_KEY]";
        public const string ALIGNMENT_TEXT = "[SettingsHolderKeys.ALIGNMENT_TEXT]";
        public const string ASK_COLOR_KEY = "[SettingsHolderKeys.ASK_COLOR_KEY]";
        public const string ASK_COLOR_TEXT = "[SettingsHolderKeys.ASK_COLOR_TEXT]";
        public const string ASK_KEY = "[SettingsHolderKeys.ASK_KEY]";
        public const string ASK_TEXT = "[SettingsHolderKeys.ASK_TEXT]";
        public const string BG_COLOR_KEY = "[SettingsHolderKeys.BG_COLOR_KEY]";
        public const string BG_COLOR_TEXT = "[SettingsHolderKeys.BG_COLOR_TEXT]";
        public const string BID_COLOR_KEY = "[SettingsHolderKeys.BID_COLOR_KEY]";
        public const string BID_COLOR_TEXT = "[SettingsHolderKeys.BID_COLOR_TEXT]";
        public const string BID_KEY = "[SettingsHolderKeys.BID_KEY]";
        public const string BID_TEXT = "[SettingsHolderKeys.BID_TEXT]";
        public const string CONTENT_ALIGNMENT_KEY = "[SettingsHolderKeys.CONTENT_ALIGNMENT_KEY]";
        public const string CONTENT_ALIGNMENT_TEXT = "[SettingsHolderKeys.CONTENT_ALIGNMENT_TEXT]";
        public const string DARK_MODE_KEY = "[SettingsHolderKeys.DARK_MODE_KEY]";
        public const string DARK_MODE_TEXT = "[SettingsHolderKeys.DARK_MODE_TEXT]";
        public const string DAY_VOLUME_KEY = "[SettingsHolderKeys.DAY_VOLUME_KEY]";
        public const string FONT_KEY = "[SettingsHolderKeys.FONT_KEY]";
        public const string VISIBLE_KEY = "[SettingsHolderKeys.VISIBLE_KEY]";
        public const string VOLUME_TEXT_COLOR_KEY = "[SettingsHolderKeys.VOLUME_TEXT_COLOR_KEY]";
        public const string WIDTH_KEY = "[SettingsHolderKeys.WIDTH_KEY]";
    }
}
