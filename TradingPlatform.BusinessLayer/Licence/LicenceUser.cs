namespace TradingPlatform.BusinessLayer.Licence;

/// <summary>The user signed in to the licence server (Core.Instance.Licences.CurrentUser).</summary>
public class LicenceUser
{
    public string Login { get; set; }
    public string Email { get; set; }

    /// <summary>The name the user signed in with (the control center's account screen shows it).</summary>
    public string Name => this.Login;
}
