namespace CryptoComVendor
{
    /// <summary>
    /// The vendor's string table (setting names, texts, rule names). It is not in the repository and is not
    /// guessed: each accessor returns a marker made from its own name.
    /// </summary>
    internal static class VendorStrings
    {
        internal static string AccountAsset() => "{AccountAsset}";
        // The account the trading vendor stamps its balances, positions, orders and trades with (a.o.넊).
        internal static string AccountName() => a.o.넊();
        internal static string ApiKeySetting() => "{ApiKeySetting}";
        internal static string ApiKeyText() => "{ApiKeyText}";
        internal static string AuthenticationGroup() => "{AuthenticationGroup}";
        internal static string CancelOrderSymbolNotFound() => "{CancelOrderSymbolNotFound}";
        internal static string ClosePositionSymbolNotFound() => "{ClosePositionSymbolNotFound}";
        internal static string ConditionalOrderTypeId1() => "{ConditionalOrderTypeId1}";
        internal static string ConditionalOrderTypeId2() => "{ConditionalOrderTypeId2}";
        internal static string ConditionalOrderTypeId3() => "{ConditionalOrderTypeId3}";
        internal static string ConditionalOrderTypeId4() => "{ConditionalOrderTypeId4}";
        internal static string ConnectText() => "{ConnectText}";
        internal static string ConnectionLogo() => "{ConnectionLogo}";
        internal static string ConnectionNotSelectedMessage() => "{ConnectionNotSelectedMessage}";
        internal static string DefaultSecret() => "{DefaultSecret}";
        internal static string DerivativeExchange() => "{DerivativeExchange}";
        internal static string EmptyApiKeyMessage() => "{EmptyApiKeyMessage}";
        internal static string EmptySecretKeyMessage() => "{EmptySecretKeyMessage}";
        internal static string ExchangeGroup() => "{ExchangeGroup}";
        internal static string LinkText() => "{LinkText}";
        internal static string LinkUrl() => "{LinkUrl}";
        internal static string LiveEnvironment() => "{LiveEnvironment}";
        internal static string LocalizationGroup() => "{LocalizationGroup}";
        internal static string NetworkUnavailableMessage() => "{NetworkUnavailableMessage}";
        internal static string NoExchangeSelectedMessage() => "{NoExchangeSelectedMessage}";
        internal static string PlaceOrderSymbolNotFound() => "{PlaceOrderSymbolNotFound}";
        internal static string RuleAllowOrderCancel() => "{RuleAllowOrderCancel}";
        internal static string RuleCancelByInstrument() => "{RuleCancelByInstrument}";
        internal static string RuleCancelReplace() => "{RuleCancelReplace}";
        internal static string RuleConditionalTriggerLimit() => "{RuleConditionalTriggerLimit}";
        internal static string RuleOrderType() => "{RuleOrderType}";
        internal static string SecretKeySetting() => "{SecretKeySetting}";
        internal static string SecretKeyText() => "{SecretKeyText}";
        internal static string SimulateEnvironment() => "{SimulateEnvironment}";
        internal static string SpotExchange() => "{SpotExchange}";
        internal static string VendorName() => "{VendorName}";
        internal static string ConnectionFailed() => "{ConnectionFailed}";
        internal static string ConnectionSuccess() => "{ConnectionSuccess}";
        internal static string PairSeparator() => "{PairSeparator}";
        // The exchange the market clients list their symbols under (a.o.냇, as MarketDataClient names it).
        internal static string ExchangeId() => a.o.냇();
        internal static string FundingGroup() => "{FundingGroup}";
        internal static string FundingRateId() => "{FundingRateId}";
        internal static string FundingRateKey() => "{FundingRateKey}";
        internal static string FundingTimeId() => "{FundingTimeId}";
        internal static string FundingTimeKey() => "{FundingTimeKey}";
        internal static string IndexSymbolSuffix() => "{IndexSymbolSuffix}";
        // The instrument type of an index symbol: the part's CryptoComSymbol.IndexSymbolType (IsIndex compares it).
        internal static string IndexInstrumentType() => API.Objects.CryptoComSymbol.IndexSymbolType;
    }
}
