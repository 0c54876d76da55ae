using com.prideren.rapi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace WeltenoVendor
{
    // Members of the Welteno vendor that its partial files use and no file defines, written from their callers.
    public sealed partial class WeltenoVendor
    {
        /// <summary>The ids of the vendor's reports (GetReportsMetaData / GenerateReport).</summary>
        private static class ReportTypeId
        {
            public const int Trades = 1;
            public const int OrdersHistory = 2;
            public const int ProductRmsInfo = 3;
        }

        /// <summary>The state the orders-of-a-day request (RequestOrders) works with: the vendor, the account, the caller's token.</summary>
        private sealed partial class OrdersOfDayRequest
        {
            internal WeltenoVendor vendor;
            internal AccountInfo rAccount;
            internal CancellationToken cancellationToken;
        }
    }
}
