namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A link shown with a connection (the vendor's site, sign-up page...).</summary>
public partial class ConnectionInfoLink
{
    public string Text { get; set; }
    public string URL { get; set; }
}
