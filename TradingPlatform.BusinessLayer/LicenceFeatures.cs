namespace TradingPlatform.BusinessLayer
{
    /// <summary>
    /// Keys of the licence features the chart checks (indicator limits, regular access). The licence server's key texts
    /// are not in the repository: each key is a marker made from its name (the licence stand-in grants none).
    /// </summary>
    public static class LicenceFeatures
    {
        public const string RegularAccess = "{LicenceFeatures.RegularAccess}";
        public const string LimitedIndicators = "{LicenceFeatures.LimitedIndicators}";
        public const string LimitedIndicators_V2 = "{LicenceFeatures.LimitedIndicators_V2}";
        public const string LimitedIndicators_V5 = "{LicenceFeatures.LimitedIndicators_V5}";
        public const string RemoveLimitsForIndicators = "{LicenceFeatures.RemoveLimitsForIndicators}";
        public const string RemoveLimitsForIndicators_V2 = "{LicenceFeatures.RemoveLimitsForIndicators_V2}";
    }
}
