namespace OptionAnalyticsPanel.AdditionalScreens.Strategies
{
    internal abstract partial class OptionAnalyticsStrategyBase
    {
        /// <summary>The strategies' picture folder (the one the first strategies name in full).</summary>
        public const string RELATIVE_IMAGE_BASE_PATH = "images/opStrategyImages/";

        /// <summary>
        /// A leg's distance from the at-the-money strike in strikes (ATMPriceOffset is an index step in the strike list):
        /// the adjacent strike, so a leg stays inside a short (licence-capped) strike list.
        /// </summary>
        public const int Offset = 1;
    }
}
