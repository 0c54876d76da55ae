namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder PostfixHtmlTagNames (its texts are absent): each member is a marker made from its name.</summary>
    internal static class PostfixHtmlTagNames
    {
        public const string BUTTON = "{PostfixHtmlTagNames.BUTTON}";
        public const string CHECKBOX_IMG = "{PostfixHtmlTagNames.CHECKBOX_IMG}";
        public const string COMBOBOX = "{PostfixHtmlTagNames.COMBOBOX}";
        public const string EDITBOX_TEXT = "{PostfixHtmlTagNames.EDITBOX_TEXT}";
        public const string EDIT_BUTTON = "{PostfixHtmlTagNames.EDIT_BUTTON}";
        public const string LABEL_SPAN = "{PostfixHtmlTagNames.LABEL_SPAN}";
        public const string NUMERIC = "{PostfixHtmlTagNames.NUMERIC}";
    }
}
