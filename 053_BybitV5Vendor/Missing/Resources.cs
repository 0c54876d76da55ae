namespace BybitV5Vendor;

/// <summary>
/// The vendor's resource texts (setting names, selector values, labels). The resource file is not in the repository:
/// each text is a marker made from its own name, except those the part also names in BybitV5Consts.
/// </summary>
internal static class Resources
{
    public const string VendorName = BybitV5Consts.VendorName;
    public const string apiKey = BybitV5Consts.ApiKey;
    public const string arbitrage = "{arbitrage}";
    public const string auto = "{auto}";
    public const string autoDemo = "{autoDemo}";
    public const string category = "{category}";
    public const string categoryCross = "{categoryCross}";
    public const string categoryFullPortfolioMargin = "{categoryFullPortfolioMargin}";
    public const string categoryFullPortfolioMarginValue = "{categoryFullPortfolioMarginValue}";
    public const string categoryIsolated = "{categoryIsolated}";
    public const string categoryIsolatedValue = "{categoryIsolatedValue}";
    public const string category_USDT = "{category_USDT}";
    public const string category_spot = "{category_spot}";
    public const string classic = "{classic}";
    public const string connection = "{connection}";
    public const string cross = "{cross}";
    public const string crossArbitrage = "{crossArbitrage}";
    public const string crossClassic = "{crossClassic}";
    public const string crossDefault = "{crossDefault}";
    public const string demo = "{demo}";
    public const string demoAccount = "{demoAccount}";
    public const string demoArbitrage = "{demoArbitrage}";
    public const string deposite = "{deposite}";
    public const string deposite_interval = "{deposite_interval}";
    public const string dot1 = "{dot1}";
    public const string dot10 = "{dot10}";
    public const string dot100 = "{dot100}";
    public const string dot1_ = "{dot1_}";
    public const string dot2 = "{dot2}";
    public const string dot20 = "{dot20}";
    public const string dot200 = "{dot200}";
    public const string dot5 = "{dot5}";
    public const string dot50 = "{dot50}";
    public const string dot500 = "{dot500}";
    public const string environment = "{environment}";
    public const string intervalKey = "{intervalKey}";
    public const string inverseTrading = "{inverseTrading}";
    public const string isolated = "{isolated}";
    public const string linearTrading = "{linearTrading}";
    public const string linearTradingText = "{linearTradingText}";
    public const string loadOpenInterestKey = "{loadOpenInterestKey}";
    public const string loadUserOrdersHistory = "{loadUserOrdersHistory}";
    public const string loadUserTradesHistory = "{loadUserTradesHistory}";
    public const string local = "{local}";
    public const string market = "{market}";
    public const string optionsTrading = "{optionsTrading}";
    public const string product = "{product}";
    public const string productKey = "{productKey}";
    public const string productRelativePathKey = "{productRelativePathKey}";
    public const string realAccount = "{realAccount}";
    public const string realDemoAccount = "{realDemoAccount}";
    public const string secretKey = BybitV5Consts.SecretKey;
    public const string spotTrading = "{spotTrading}";
    public const string spot_margin_mode = "{spot_margin_mode}";
    public const string trading = "{trading}";
}
