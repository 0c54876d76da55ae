// The EasyRTD subscriptions' texts and account field names (Strings, DataType.Account; absent from the repository,
// like the part's other hidden string tables). Their texts are not known here: each is a marker made from its own
// name (so a history period can't be parsed: an empty period, one-minute bars, still serves).
namespace EasyRTD.Servers.DataType;

internal static class Strings
{
    public const string ConnectionNotFoundPrefix = "{ConnectionNotFoundPrefix}";
    public const string ConnectionNotFoundSuffix = "{ConnectionNotFoundSuffix}";
    public const string AccountNotFoundPrefix = "{AccountNotFoundPrefix}";
    public const string NotSupportedDataTypePrefix = "{NotSupportedDataTypePrefix}";
    public const string NotSupportedDataTypeSuffix = "{NotSupportedDataTypeSuffix}";
    public const string RealDataSeparator = "{RealDataSeparator}";
    public const string StringRegexPeriod = "{StringRegexPeriod}";
    public const string SymbolNotFoundPrefix = "{SymbolNotFoundPrefix}";
    public const string SymbolNotFoundSuffix = "{SymbolNotFoundSuffix}";
    public const string StringIntervalParameterName = "{StringIntervalParameterName}";
    public const string InvalidHistoryTypePrefix = "{InvalidHistoryTypePrefix}";
    public const string InvalidHistoryTypeSuffix = "{InvalidHistoryTypeSuffix}";
    public const string StringFromParameterName = "{StringFromParameterName}";
    public const string InvalidIndexPrefix = "{InvalidIndexPrefix}";
    public const string OutOfBound = "{OutOfBound}";
    public const string StringParameterPeriodDecription = "{StringParameterPeriodDecription}";
    public const string StringPeriodDescriptionFormat = "{StringPeriodDescriptionFormat}";
    public const string StringPeriodGroupName = "{StringPeriodGroupName}";
    public const string StringPeriodTypeName = "{StringPeriodTypeName}";
    public const string ArrayPrefix = "{ArrayPrefix}";
    public const string ArraySuffix = "{ArraySuffix}";
    public const string DataSeparatorSemicolon = "{DataSeparatorSemicolon}";
    public const string SeparatorColumns = "{SeparatorColumns}";
    public const string SeparatorRows = "{SeparatorRows}";
}

internal static class DataType
{
    internal static class Account
    {
        public const string ID = "{ID}";
        public const string NAME = "{NAME}";
        public const string CONNECTION = "{CONNECTION}";
        public const string BALANCE = "{BALANCE}";
        public const string NETTING_TYPE = "{NETTING_TYPE}";
        public const string CURRENCY = "{CURRENCY}";
        public const string IS_LOCKED = "{IS_LOCKED}";
        public const string PROPERTIES = "{PROPERTIES}";
    }
}
