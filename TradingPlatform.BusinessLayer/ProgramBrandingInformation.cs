using System.Reflection;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The branding where no branding part is in the program's folder: the program's own names from its assemblies
/// (product, copyright, the started program's name). It names no web addresses (no update, help or chat server) and
/// hides nothing.
/// </summary>
public sealed class ProgramBrandingInformation : IBrandingInformation
{
    private static readonly Assembly program = Assembly.GetEntryAssembly() ?? typeof(Core).Assembly;

    public string ApplicationName => typeof(Core).Assembly.GetCustomAttribute<AssemblyProductAttribute>()?.Product ?? program.GetName().Name;
    public string ApplicationID => program.GetName().Name;
    public string CopyrightDetails => typeof(Core).Assembly.GetCustomAttribute<AssemblyCopyrightAttribute>()?.Copyright ?? string.Empty;
    public string PrivacePolicyUrl => string.Empty;
    public string TermsOfUseUrl => string.Empty;
    public string OfficialWebSite => string.Empty;
    public string LiveChatUrl => string.Empty;
    public string UpdateUrl => string.Empty;
    public string PricingPageUrl => string.Empty;
    public string AccountDashboardUrl => string.Empty;
    public string WelcomeScreenText => string.Empty;
    public string HelpCustomURL => string.Empty;
    public string GitCustomURL => string.Empty;
    public string ReleaseNotesURL => string.Empty;
    public bool IsGrayLabel => false;
    public BrandingInformationHelpLink[] HelpLinks => Array.Empty<BrandingInformationHelpLink>();

    public string[] GetResourceNames() => Array.Empty<string>();

    public Stream GetResource(string resourceName) => null;
}
