namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The value of a connection's OAuth setting: the access token a sign-in produced (056 reads it on Connect).
/// </summary>
public class OAuthResult
{
    public string AccessToken { get; set; }

    /// <summary>Whether the connection signs in with the tokens saved from an earlier sign-in (007's OAuth row edits it).</summary>
    public bool UseSavedTokens { get; set; }
}
