namespace TradingPlatform.BusinessLayer
{
    // The chart's texts that may be the user's own.
    public static partial class loc
    {
        /// <summary>The text of a key; a user-defined text is kept as the user wrote it.</summary>
        public static string _(string key, LocalizationProtectionMode protectionMode) =>
            protectionMode == LocalizationProtectionMode.UserDefined ? key : _(key);
    }
}
