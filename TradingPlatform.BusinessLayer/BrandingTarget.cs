namespace TradingPlatform.BusinessLayer;

/// <summary>Names of the panels the branding supplies (live chat, RSS). Their texts are not in the repository, so each
/// is a marker made from its name.</summary>
public static class BrandingTarget
{
    public const string LIVE_CHAT_PLUGIN_NAME = "{BrandingTarget.LIVE_CHAT_PLUGIN_NAME}";
    public const string RSS_PLUGIN_NAME = "{BrandingTarget.RSS_PLUGIN_NAME}";
}
