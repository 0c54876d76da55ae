namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A connection setting that holds the result of an OAuth sign-in (an <see cref="OAuthResult"/>) together with the
/// client options the sign-in uses (035's miriNex vendor passes an OIDC client's options; 007 shows it).
/// </summary>
public class SettingItemOAuth : SettingItemObject
{
    /// <summary>The sign-in client's options, as the vendor gave them.</summary>
    public object Options { get; }

    /// <summary>The OAuth row of the connection settings edits it (007's SettingItemOAuthViewController).</summary>
    public override SettingItemType Type => SettingItemType.OAuthButton;

    public SettingItemOAuth()
    { }

    public SettingItemOAuth(string name, OAuthResult value, object options, int sortIndex = 0)
        : base(name, value, sortIndex)
    {
        this.Options = options;
    }
}
