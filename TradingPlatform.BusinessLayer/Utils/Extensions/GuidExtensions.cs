namespace TradingPlatform.BusinessLayer.Utils.Extensions;

public static class GuidExtensions
{
    /// <summary>The Guid as 22 URL-safe characters (its 16 bytes in base 64, without padding).</summary>
    public static string ToShortString(this Guid guid)
        => Convert.ToBase64String(guid.ToByteArray()).TrimEnd('=').Replace('+', '-').Replace('/', '_');
}
