namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The value of a connection's OAuth setting: the tokens a sign-in produced (miriNex and 056 read the access token on
/// Connect; the core's <see cref="OAuthSignIn"/> fills them).
/// </summary>
public class OAuthResult
{
    public string AccessToken { get; set; }

    public string RefreshToken { get; set; }

    /// <summary>Whether the connection signs in with the tokens saved from an earlier sign-in (007's OAuth row edits it).</summary>
    public bool UseSavedTokens { get; set; }
}
