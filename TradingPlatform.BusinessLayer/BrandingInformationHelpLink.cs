namespace TradingPlatform.BusinessLayer;

/// <summary>A help link of the branding: its text and address, or a separator between links.</summary>
public class BrandingInformationHelpLink
{
    public string Text { get; set; }
    public string URL { get; set; }
    public bool Separator { get; set; }
}
