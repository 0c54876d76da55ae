namespace TradingPlatform.BusinessLayer;

/// <summary>The mail server the platform sends e-mail alerts through, kept with the host's settings.</summary>
public sealed class MailUtils
{
    private const string HostKey = "SmtpHost";
    private const string PortKey = "SmtpPort";
    private const string SslKey = "SmtpUseSsl";
    private const string LoginKey = "SmtpLogin";
    private const string PasswordKey = "SmtpPassword";
    private const string FromKey = "SmtpFrom";

    public string Host { get; set; }
    public int Port { get; set; } = 587;
    public bool UseSsl { get; set; } = true;
    public string Login { get; set; }
    public PasswordHolder Password { get; set; }
    public string From { get; set; }

    /// <summary>The mail server's settings; setting them back takes the values found by name.</summary>
    public IList<SettingItem> Settings
    {
        get => new List<SettingItem>
        {
            new SettingItemString(HostKey, this.Host),
            new SettingItemInteger(PortKey, this.Port),
            new SettingItemBoolean(SslKey, this.UseSsl),
            new SettingItemString(LoginKey, this.Login),
            new SettingItemPassword(PasswordKey, this.Password),
            new SettingItemString(FromKey, this.From),
        };
        set
        {
            if (value == null)
                return;
            this.Host = value.GetValueOrDefault(this.Host, HostKey);
            this.Port = value.GetValueOrDefault(this.Port, PortKey);
            this.UseSsl = value.GetValueOrDefault(this.UseSsl, SslKey);
            this.Login = value.GetValueOrDefault(this.Login, LoginKey);
            this.Password = value.GetValueOrDefault(this.Password, PasswordKey);
            this.From = value.GetValueOrDefault(this.From, FromKey);
        }
    }
}
