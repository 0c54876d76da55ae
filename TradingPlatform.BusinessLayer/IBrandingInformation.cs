namespace TradingPlatform.BusinessLayer;

/// <summary>The program's branding: names, addresses, help links, hidden items and resource files.</summary>
public interface IBrandingInformation
{
    string ApplicationName { get; }
    string ApplicationID { get; }
    string CopyrightDetails { get; }
    string PrivacePolicyUrl { get; }
    string TermsOfUseUrl { get; }
    string OfficialWebSite { get; }
    string LiveChatUrl { get; }
    string UpdateUrl { get; }
    string PricingPageUrl { get; }
    string AccountDashboardUrl { get; }
    string WelcomeScreenText { get; }
    string HelpCustomURL { get; }
    string GitCustomURL { get; }
    string ReleaseNotesURL { get; }
    bool IsGrayLabel { get; }
    BrandingInformationHelpLink[] HelpLinks { get; }

    /// <summary>The default name of a new panel alert (none unless the branding gives one).</summary>
    string AlertSettingsDefaultName => null;

    /// <summary>Whether the branding hides an item (none unless the branding says so).</summary>
    bool IsItemHidden(object itemType, string itemName) => false;

    string[] GetResourceNames();
    Stream GetResource(string resourceName);
}
