namespace TradingPlatform.BusinessLayer.Licence;

public partial class LicencesManager
{
    private const string LoginKey = "Login";
    private const string RememberKey = "RememberLogin";

    /// <summary>The login the user signs in to the licence server with.</summary>
    public string Login { get; set; }

    /// <summary>Whether the login is kept between runs.</summary>
    public bool RememberLogin { get; set; } = true;

    /// <summary>The sign-in settings the host saves (the login only where it is to be kept); set back by name.</summary>
    public IList<SettingItem> Settings
    {
        get => new List<SettingItem>
        {
            new SettingItemString(LoginKey, this.RememberLogin ? this.Login : null),
            new SettingItemBoolean(RememberKey, this.RememberLogin),
        };
        set
        {
            if (value == null)
                return;
            this.RememberLogin = value.GetValueOrDefault(this.RememberLogin, RememberKey);
            this.Login = value.GetValueOrDefault(this.Login, LoginKey);
        }
    }
}
