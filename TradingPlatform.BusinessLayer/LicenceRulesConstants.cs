namespace TradingPlatform.BusinessLayer
{
    /// <summary>
    /// Keys of the licence plans the chart checks (e.g. for the number of detached overlays). The key texts are not in
    /// the repository: each is a marker made from its name (the licence stand-in grants none).
    /// </summary>
    public static class LicenceRulesConstants
    {
        public const string Basic = "{LicenceRulesConstants.Basic}";
        public const string Builder = "{LicenceRulesConstants.Builder}";
        public const string Mobile = "{LicenceRulesConstants.Mobile}";
        public const string Multidevice = "{LicenceRulesConstants.Multidevice}";
        public const string AdvancedChart = "{LicenceRulesConstants.AdvancedChart}";
    }
}
