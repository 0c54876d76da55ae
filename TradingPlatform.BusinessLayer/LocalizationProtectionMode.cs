namespace TradingPlatform.BusinessLayer
{
    /// <summary>Whether a text is to be translated, or is the user's own (a name the user gave) and kept as it is.</summary>
    public enum LocalizationProtectionMode
    {
        None,
        UserDefined,
    }
}
