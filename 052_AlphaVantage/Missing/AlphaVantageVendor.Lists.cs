using TradingPlatform.BusinessLayer;

namespace AlphaVantageVendor
{
    // The vendor's other partial (absent): the asset-list addresses and its logo.
    public sealed partial class AlphaVantageVendor
    {
        /// <summary>CSV lists (code, name) of the physical currencies and the digital currencies the service documents;
        /// static so a setting or test can point them at another server.</summary>
        internal static string CommodityList = "https://www.alphavantage.co/physical_currency_list.csv";
        internal static string Cryptocurrencies = "https://www.alphavantage.co/digital_currency_list.csv";

        /// <summary>The id of the time aggregation the history metadata offers.</summary>
        private const string HistoryAggregationTimeName = HistoryAggregationTime.StaticName;

        /// <summary>The logo image is not in the repository: no logo.</summary>
        private static string LogoBase64() => null;
    }
}
