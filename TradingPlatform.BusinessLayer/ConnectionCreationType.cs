namespace TradingPlatform.BusinessLayer;

/// <summary>Whether a listed connection comes from its vendor (Default) or the user made it (Custom).</summary>
public enum ConnectionCreationType
{
    Default,
    Custom,
}
