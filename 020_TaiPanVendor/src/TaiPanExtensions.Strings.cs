namespace TaiPanVendor;

/// <summary>
/// The names, keys and captions the vendor reads from TaiPanExtensions (setting names and groups, additional-info
/// fields, deal-ticket texts), written from their member names and the vendor's use of them.
/// </summary>
public static partial class TaiPanExtensions
{
    public const string VendorName = TaiPanConsts.VENDOR_NAME;
    public const string TaiPanIcon = "Vendors/TaiPanVendor/TaiPanVendor/Resources/Images/taipan.png";

    // connection settings
    public const string TaiPanClientConnectionGroupName = "TAI-PAN RTD";
    public const string TaiPanClientHost = "TaiPan RTD TCP/IP Adress";
    public const string TaiPanClientHostKey = "TaiPan RTD TCP/IP Adress";
    public const string TaiPanClientPassword = TaiPanConsts.SETTINGITEM_USER_PASSWORD;
    public const string TaiPanOptions = "Options";
    public const string TaiPanSimulationMode = "Simulation mode";
    public const string TaiPanSimulationModeKey = "Simulation mode";
    public const string TaiPanNonFixedList = TaiPanConsts.SETTINGITEM_LOAD_DEFAULT_SYMBOLS;

    // rules and messages
    public const string NonFixedListKey = "NonFixedList";
    public const string DealTicketTitle = "TAI-PAN symbol search";
    public const string DealTicketMessage = "A search across all exchanges is not supported: please select the exchanges to search.";

    // level 2 ids
    public const string TaiPanUnderScore = "_";
    public const string TaiPanAsk = "Ask";
    public const string TaiPanBid = "Bid";

    // additional info of accounts and symbols
    public const string TaiPanAdditionalInfoGroup = TaiPanConsts.INFO_GROUP;
    public const string TaiPanAdditionalInfoEmail = "E-mail";
    public const string TaiPanAdditionalInfoPhone = "Mobile phone";
    public const string TaiPanAdditionalInfoUseMail = "Use e-mail";
    public const string TaiPanAdditionalInfoUseSMS = "Use SMS";
    public const string TaiPanFieldAGMDate = "AGM date";
    public const string TaiPanFieldBondBranch = "Bond branch";
    public const string TaiPanFieldBondBranchInfo = "Bond branch info";
    public const string TaiPanFieldBondInterestRate = "Bond interest rate";
    public const string TaiPanFieldBondMaturity = "Bond maturity";
    public const string TaiPanFieldBonusLevel = "Bonus level";
    public const string TaiPanFieldCap = "Cap";
    public const string TaiPanFieldCashFlow = "Cash flow";
    public const string TaiPanFieldConversionRatio1 = "Conversion ratio 1";
    public const string TaiPanFieldConversionRatio2 = "Conversion ratio 2";
    public const string TaiPanFieldCountry = "Country";
    public const string TaiPanFieldDivident = "Dividend";
    public const string TaiPanFieldEDV = "EDV";
    public const string TaiPanFieldEarning = "Earning";
    public const string TaiPanFieldFundSegment = "Fund segment";
    public const string TaiPanFieldISIN = "ISIN";
    public const string TaiPanFieldInsertDatum = "Insert date";
    public const string TaiPanFieldInterestSector = "Interest sector";
    public const string TaiPanFieldInvestmentCompany = "Investment company";
    public const string TaiPanFieldIssuer = "Issuer";
    public const string TaiPanFieldKnockOutValue = "Knock-out value";
    public const string TaiPanFieldLastTradingDay = "Last trading day";
    public const string TaiPanFieldMarketCap = "Market cap";
    public const string TaiPanFieldSecurityLevel = "Security level";
    public const string TaiPanFieldSecurityLevelHitDate = "Security level hit date";
    public const string TaiPanFieldStopPrice = "Stop price";
    public const string TaiPanFieldStopPriceAltertStatus = "Stop price alert status";
    public const string TaiPanFieldSubscriptionPrice = "Subscription price";
    public const string TaiPanFieldTargetPrice = "Target price";
    public const string TaiPanFieldTargetPriceAlertStatus = "Target price alert status";
    public const string TaiPanFieldTrmEndTrading = "End of trading";
    public const string TaiPanFieldUPC = "UPC";
    public const string TaiPanFieldUnderlyingSecurityType = "Underlying security type";
    public const string TaiPanFieldUnderlyingSymbolNo = "Underlying symbol no.";
    public const string TaiPanFieldUnderlyingWPK = "Underlying WPK";
    public const string TaiPanFieldWKN = "WKN";
    public const string TaiPanFieldWarrentType = "Warrant type";
}
