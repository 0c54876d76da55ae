namespace LMAXVendor
{
    /// <summary>
    /// Constants the part's toolkit reads from the vendor (statement patterns, currency and asset class names, the
    /// SL/TP id postfixes). They are not in the repository (the vendor reads such texts from its hidden table): each
    /// holds a marker made from its own name.
    /// </summary>
    public sealed partial class LMAXVendor
    {
        internal const string accessStrPattern = "{accessStrPattern}";
        internal const string administrationFeeStrPattern = "{administrationFeeStrPattern}";
        internal const string assetClassCrypto = "{assetClassCrypto}";
        internal const string buyLimitStrPattern = "{buyLimitStrPattern}";
        internal const string buyOCOStrPattern = "{buyOCOStrPattern}";
        internal const string buyStopStrPattern = "{buyStopStrPattern}";
        internal const string buyStrPattern = "{buyStrPattern}";
        internal const string currencyBCH = "{currencyBCH}";
        internal const string currencyBTC = "{currencyBTC}";
        internal const string currencyBTG = "{currencyBTG}";
        internal const string currencyETH = "{currencyETH}";
        internal const string currencyZEC = "{currencyZEC}";
        internal const string fixedCommissionInstrument = "{fixedCommissionInstrument}";
        internal const string lmaxCurrencyBCH = "{lmaxCurrencyBCH}";
        internal const string lmaxCurrencyBTC = "{lmaxCurrencyBTC}";
        internal const string lmaxCurrencyBTG = "{lmaxCurrencyBTG}";
        internal const string lmaxCurrencyETH = "{lmaxCurrencyETH}";
        internal const string phoneStrPattern = "{phoneStrPattern}";
        internal const string rolloverFeeStrPattern = "{rolloverFeeStrPattern}";
        internal const string sellLimitStrPattern = "{sellLimitStrPattern}";
        internal const string sellOCOStrPattern = "{sellOCOStrPattern}";
        internal const string sellStopStrPattern = "{sellStopStrPattern}";
        internal const string sellStrPattern = "{sellStrPattern}";
        internal const string stopLossPostfix = "{stopLossPostfix}";
        internal const string takeProfitPostfix = "{takeProfitPostfix}";
    }
}
