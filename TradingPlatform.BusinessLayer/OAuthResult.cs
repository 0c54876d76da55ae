namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The value of a connection's OAuth setting: the access token a sign-in produced (056 reads it on Connect).
/// </summary>
public class OAuthResult
{
    public string AccessToken { get; set; }
}
