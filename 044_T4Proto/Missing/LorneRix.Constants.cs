namespace LorneRix;

/// <summary>
/// The other half of the partial vendor class (absent): its names, setting keys, asset, additional-info ids, futures
/// month codes and the symbol-id pattern, written from their uses in LorneRix.cs.
/// </summary>
public partial class LorneRix
{
    public const string VendorName = "LorneRix";
    public const string VendorIconPath = "";

    // Connection settings of the "server" group
    public const string PropertyPrefix = "Prefix";
    public const string PropertyUserName = "User name";
    public const string PropertyPassword = "Password";

    public const string AssetMarginId = "USD";

    // The three parts of a symbol id (exchange, contract, market), joined by MarketDefinition.BuildId.
    internal static readonly string[] CharsGetMessageSymbolInfo = { global::LorneRix.Common.Literals.IdSeparator() };

    // Futures month codes
    public const string MonthJan = "F";
    public const string MonthFeb = "G";
    public const string MonthMar = "H";
    public const string MonthApr = "J";
    public const string MonthMay = "K";
    public const string MonthJun = "M";
    public const string MonthJul = "N";
    public const string MonthAug = "Q";
    public const string MonthSep = "U";
    public const string MonthOct = "V";
    public const string MonthNov = "X";
    public const string MonthDec = "Z";

    /// <summary>Ids built by GetSymbols for a month relative to today (their market part ends ":{month}{yy}:S").</summary>
    public const string RegexIsContractFuture = @":[FGHJKMNQUVXZ]\d{1,2}:S$";

    public const string AdditionalParameterGroupInfo = "LorneRix";

    // Symbol additional info
    public const string AdditionalParameterIdLastUpdateTime = "Last update time";
    public const string AdditionalParameterIdDelistDate = "Delist date";
    public const string AdditionalParameterIdExchangeDelistDate = "Exchange delist date";
    public const string AdditionalParameterIdActivationDate = "Activation date";
    public const string AdditionalParameterIdNumerator = "Numerator";
    public const string AdditionalParameterIdDenominator = "Denominator";
    public const string AdditionalParameterIdPriceCode = "Price code";
    public const string AdditionalParameterIdRTSPriceCode = "RTS price code";
    public const string AdditionalParameterIdRTSNumerator = "RTS numerator";
    public const string AdditionalParameterIdRTSDenominator = "RTS denominator";
    public const string AdditionalParameterIdRTSTickValue = "RTS tick value";
    public const string AdditionalParameterIdMarketRef = "Market ref";
    public const string AdditionalParameterIdMarketRef2 = "Market ref 2";
    public const string AdditionalParameterIdRealDecimals = "Real decimals";
    public const string AdditionalParameterIdClearingDecimals = "Clearing decimals";
    public const string AdditionalParameterIdGroup = "Group";
    public const string AdditionalParameterIdVTT = "VTT";
    public const string AdditionalParameterIdSecurityGroup = "Security group";

    // Account additional info
    public const string AdditionalParameterIdAvailableBalance = "Available balance";
    public const string AdditionalParameterIdAlertingMargin = "Alerting margin";
    public const string AdditionalParameterIdAlertingTime = "Alerting time";
    public const string AdditionalParameterIdBaseMargin = "Base margin";
    public const string AdditionalParameterIdDayMargin = "Day margin";
    public const string AdditionalParameterIdFeesAndCommissions = "Fees and commissions";
    public const string AdditionalParameterIdFilledDelta = "Filled delta";
    public const string AdditionalParameterIdFullMargin = "Full margin";
    public const string AdditionalParameterIdImportedNetLiq = "Imported net liq";
    public const string AdditionalParameterIdImportedNetLiqDate = "Imported net liq date";
    public const string AdditionalParameterIdLongMp = "Long MP";
    public const string AdditionalParameterIdMargin = "Margin";
    public const string AdditionalParameterIdMarginTime = "Margin time";
    public const string AdditionalParameterIdMp = "MP";
    public const string AdditionalParameterIdOvernightUpl = "Overnight UPL";
    public const string AdditionalParameterIdPremium = "Premium";
    public const string AdditionalParameterIdPreTradeMargin = "Pre-trade margin";
    public const string AdditionalParameterIdPrevImportedNetLiq = "Previous imported net liq";
    public const string AdditionalParameterIdPrevImportedNetLiqDate = "Previous imported net liq date";
    public const string AdditionalParameterIdPrevMargin = "Previous margin";
    public const string AdditionalParameterIdUpl = "UPL";
    public const string AdditionalParameterIdRpl = "RPL";
    public const string AdditionalParameterIdShortMp = "Short MP";
    public const string AdditionalParameterIdStatus = "Status";
    public const string AdditionalParameterIdUsePlForMargin = "Use P/L for margin";
    public const string AdditionalParameterIdWideMarket = "Wide market";
    public const string AdditionalParameterIdActiveTimeStart = "Active time start";
    public const string AdditionalParameterIdActiveTimeStop = "Active time stop";
    public const string AdditionalParameterIdDayLossLimit = "Day loss limit";
    public const string AdditionalParameterIdDayLossLimitPc = "Day loss limit %";
    public const string AdditionalParameterIdDeleted = "Deleted";
    public const string AdditionalParameterIdDisplayName = "Display name";
    public const string AdditionalParameterIdEnabled = "Enabled";
    public const string AdditionalParameterIdFirm = "Firm";
    public const string AdditionalParameterIdFirmId = "Firm id";
    public const string AdditionalParameterIdGroupName = "Group name";
    public const string AdditionalParameterIdLossLimit = "Loss limit";
    public const string AdditionalParameterIdLossLimitPc = "Loss limit %";
    public const string AdditionalParameterIdMarginPc = "Margin %";
    public const string AdditionalParameterIdMarginType = "Margin type";
    public const string AdditionalParameterIdMaxAccountPosition = "Max account position";
    public const string AdditionalParameterIdMaxClipSize = "Max clip size";
    public const string AdditionalParameterIdMinBalance = "Min balance";
    public const string AdditionalParameterIdMode = "Mode";
    public const string AdditionalParameterIdOptionsSettlement = "Options settlement";
    public const string AdditionalParameterIdOrderRouting = "Order routing";
    public const string AdditionalParameterIdOvernightMarginPc = "Overnight margin %";
    public const string AdditionalParameterIdPlRollover = "P/L rollover";
    public const string AdditionalParameterIdPositionRollover = "Position rollover";
    public const string AdditionalParameterIdPreTradeDisabled = "Pre-trade disabled";
    public const string AdditionalParameterIdPriceBanding = "Price banding";
    public const string AdditionalParameterIdRiskDetails = "Risk details";
    public const string AdditionalParameterIdUsePremiumForMargin = "Use premium for margin";
    public const string AdditionalParameterIdWarningThresholdLossLimit = "Warning threshold loss limit";
    public const string AdditionalParameterIdWarningThresholdMargin = "Warning threshold margin";
    public const string AdditionalParameterIdWarningThresholdMinNetEquity = "Warning threshold min net equity";
    public const string AdditionalParameterIdWarningThresholdPl = "Warning threshold P/L";
}
