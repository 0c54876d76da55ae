namespace TradingPlatform.BusinessLayer
{
    public static partial class loc
    {
        /// <summary>Ends this overload as an (always empty) params list: a call that names none of its options
        /// binds to the other overloads first, as it did before.</summary>
        public readonly struct NamedOnly { }

        /// <summary>A text with the drawing tools' named options (default when missing, key prefix, localization
        /// group key, the negative-default marker, the localization provider, a suffix of the key (the DOM columns' header texts), the localization levels (the DOM volume-profile table)); shown as written (no tables here), like the other overloads.</summary>
        public static string _(string key, string defValue = null, string prefix = null, string locKey = null, string negative = null, string providerName = null, string suffix = null, string levels = null, params NamedOnly[] namedOnly) => key;

        /// <summary>The drawing tools' localization group of toolbar and hotkey texts (held hidden: a marker).</summary>
        public const string ToolbarAndHotkeysTranslationKey = "{loc.ToolbarAndHotkeysTranslationKey}";

        // The label settings' keys (callers take them by nameof; the texts are held hidden: markers).
        public const string SETTING_GROUP_LABEL = "{loc.SETTING_GROUP_LABEL}";
        public const string SHOW_LABEL = "{loc.SHOW_LABEL}";
        public const string FORMAT_DATA = "{loc.FORMAT_DATA}";
        public const string CUSTOM_TEXT = "{loc.CUSTOM_TEXT}";
        public const string LABEL_POSITION = "{loc.LABEL_POSITION}";
        public const string LABEL_POSITION_TOP_LEFT = "{loc.LABEL_POSITION_TOP_LEFT}";
        public const string LABEL_POSITION_TOP_CENTER = "{loc.LABEL_POSITION_TOP_CENTER}";
        public const string LABEL_POSITION_TOP_RIGHT = "{loc.LABEL_POSITION_TOP_RIGHT}";
        public const string LABEL_POSITION_MIDDLE_LEFT = "{loc.LABEL_POSITION_MIDDLE_LEFT}";
        public const string LABEL_POSITION_MIDDLE_CENTER = "{loc.LABEL_POSITION_MIDDLE_CENTER}";
        public const string LABEL_POSITION_MIDDLE_RIGHT = "{loc.LABEL_POSITION_MIDDLE_RIGHT}";
        public const string LABEL_POSITION_BOTTOM_LEFT = "{loc.LABEL_POSITION_BOTTOM_LEFT}";
        public const string LABEL_POSITION_BOTTOM_CENTER = "{loc.LABEL_POSITION_BOTTOM_CENTER}";
        public const string LABEL_POSITION_BOTTOM_RIGHT = "{loc.LABEL_POSITION_BOTTOM_RIGHT}";
        public const string LABEL_HORIZONTAL = "{loc.LABEL_HORIZONTAL}";
        public const string LABEL_VERTICAL = "{loc.LABEL_VERTICAL}";
        public const string LABEL_ROTATION = "{loc.LABEL_ROTATION}";
        public const string FONT = "{loc.FONT}";
        public const string COLOR = "{loc.COLOR}";
        public const string VALUE = "{loc.VALUE}";
    }
}
