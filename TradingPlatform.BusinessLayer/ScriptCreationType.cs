namespace TradingPlatform.BusinessLayer;

/// <summary>How a script came to be: none told, a new one, a user's custom one, or one made for diagnostics.</summary>
public enum ScriptCreationType
{
    None,
    New,
    Custom,
    Diagnostics,
}
