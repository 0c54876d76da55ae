using DeribitVendor.API.Models;

namespace DeribitVendor
{
    partial class DeribitMarketDataVendor
    {
        /// <summary>The trading vendor's name for the currencies the market-data vendor loads (by currency code).</summary>
        protected Dictionary<string, DeribitCurrency> assets => this.currencies;
    }
}
