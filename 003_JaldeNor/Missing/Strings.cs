// The part's hidden string accessor StringResources.Strings (its table is not in the repository). Nothing is decoded:
// each accessor returns a marker made from its own name.
namespace StringResources
{
    internal static class Strings
    {
        internal static string AskIdPrefix() => "{AskIdPrefix}";
        internal static string AssetId() => "{AssetId}";
        internal static string AssetName() => "{AssetName}";
        internal static string BidIdPrefix() => "{BidIdPrefix}";
        internal static string BookQuoteError() => "{BookQuoteError}";
        internal static string CacheFolderName() => "{CacheFolderName}";
        internal static string ConnectionDescription() => "{ConnectionDescription}";
        internal static string ConnectionPropertyKey() => "{ConnectionPropertyKey}";
        internal static string ConnectionPropertyValue() => "{ConnectionPropertyValue}";
        internal static string CurrentSessionKey() => "{CurrentSessionKey}";
        internal static string ExchangeAlias() => "{ExchangeAlias}";
        internal static string ExchangeReplacement() => "{ExchangeReplacement}";
        internal static string FallbackSessionKey() => "{FallbackSessionKey}";
        internal static string FirstAggregation() => "{FirstAggregation}";
        internal static string FirstRuleName() => "{FirstRuleName}";
        internal static string LinkText() => "{LinkText}";
        internal static string LinkUrl() => "{LinkUrl}";
        internal static string LoadInstrumentsError() => "{LoadInstrumentsError}";
        internal static string LocalizationGroup() => "{LocalizationGroup}";
        internal static string LoginGroupName() => "{LoginGroupName}";
        internal static string NoLoginMessage() => "{NoLoginMessage}";
        internal static string NoNetworkMessage() => "{NoNetworkMessage}";
        internal static string NoPasswordMessage() => "{NoPasswordMessage}";
        internal static string NoUserSettingsMessage() => "{NoUserSettingsMessage}";
        internal static string NoValue() => "{NoValue}";
        internal static string OptionCfi() => "{OptionCfi}";
        internal static string PingFailedMessage() => "{PingFailedMessage}";
        internal static string PingUrl() => "{PingUrl}";
        internal static string PutSuffix() => "{PutSuffix}";
        internal static string QuoteError() => "{QuoteError}";
        internal static string SecondAggregation() => "{SecondAggregation}";
        internal static string SecondRuleName() => "{SecondRuleName}";
        internal static string SwapExchange() => "{SwapExchange}";
        internal static string SymbolLimitMessage() => "{SymbolLimitMessage}";
        internal static string SymbolSeparator() => "{SymbolSeparator}";
        internal static string UpdateSymbolsError() => "{UpdateSymbolsError}";
        internal static string VendorName() => "{VendorName}";
    }
}
