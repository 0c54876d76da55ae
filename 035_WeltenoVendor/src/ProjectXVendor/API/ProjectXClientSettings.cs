/*
 * Holds the three endpoint addresses the client connects to: one REST base address and two
 * real-time data addresses, one for market data and one for user data.
 */
using System.Reflection;
using TradingPlatform.BusinessLayer;

namespace ProjectXVendor.API
{
    [Obfuscation(Exclude = true)]
    class ProjectXClientSettings
    {
        public string RestEndPoint
        {
            get;
            private set;
        }

        public string MarketRTDEndPoint
        {
            get;
            private set;
        }

        public string UserRTDEndPoint
        {
            get;
            private set;
        }

        /// <summary>
        /// Values are stored exactly as given; null or empty strings are not rejected.
        /// </summary>
        public ProjectXClientSettings(string restEndPoint, string marketRTDEndPoint, string userRTDEndPoint)
        {
            this.RestEndPoint = restEndPoint;
            this.MarketRTDEndPoint = marketRTDEndPoint;
            this.UserRTDEndPoint = userRTDEndPoint;
        }
    }
}
