namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder Constants (its texts are absent): each member is a marker made from its name.</summary>
    internal static partial class Constants
    {
        public const string ACCOUNT_NAME = "{Constants.ACCOUNT_NAME}";
        public const string CHOOSE_ACCOUNT_TEXT = "{Constants.CHOOSE_ACCOUNT_TEXT}";
        public const string CHOOSE_SYMBOL_TEXT = "{Constants.CHOOSE_SYMBOL_TEXT}";
        public const string CONDITION_NAME = "{Constants.CONDITION_NAME}";
        public const string CONDITION_TEXT = "{Constants.CONDITION_TEXT}";
        public const string CUSTOM_EVENT = "{Constants.CUSTOM_EVENT}";
        public const string ENTITY_FIELD_NAME = "{Constants.ENTITY_FIELD_NAME}";
        public const string ENTITY_FIELD_TEXT = "{Constants.ENTITY_FIELD_TEXT}";
        public const string NotificationBasePositionParameter = "{Constants.NotificationBasePositionParameter}";
        public const string PRICE_NAME = "{Constants.PRICE_NAME}";
        public const string PRICE_TEXT = "{Constants.PRICE_TEXT}";
        public const string SYMBOL_NAME = "{Constants.SYMBOL_NAME}";
        public const string SYMBOL_TEXT = "{Constants.SYMBOL_TEXT}";
        public const string SettingItemType = TradingPlatform.BusinessLayer.Serialization.Constants.SettingItemType;
        public const string THE_PLUGIN_NAME = "{Constants.THE_PLUGIN_NAME}";
        public const string TradingError_Notifications_Errors = "{Constants.TradingError_Notifications_Errors}";
        public const string VALUE_NAME = "{Constants.VALUE_NAME}";
        public const string VALUE_TEXT = "{Constants.VALUE_TEXT}";
    }
}
