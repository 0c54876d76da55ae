using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Threading;
using Com.Lmax.Api;
using Com.Lmax.Api.OrderBook;
using Com.Lmax.Api.Position;
using LMAXVendor;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

// The vendor names the part's classes under obfuscated names (namespace 낗). Each type here joins such a name to the
// readable class the part holds (derived, or forwarding to it), with the members under the names the vendor calls.
namespace 낗
{
    /// <summary>The signature guard: the part's DigitalSignatureVerify.</summary>
    internal static class 낗내
    {
        internal static void 낿(string filePath) => LmaxVendor.DigitalSignatureVerify.Verify(filePath);
    }

    /// <summary>The product/version guard: the part's MainFormVerificationHelper.</summary>
    internal static class 낗낹
    {
        internal static void 낿(Assembly first, Assembly second) => LmaxVendor.MainFormVerificationHelper.Verify(first, second);
    }

    /// <summary>Sign-in details of the browser accounts (their ConnectionParameters).</summary>
    internal sealed class BrowserSignIn
    {
        public BrowserSignIn(string userName, string password, bool isDemo)
        {
            UserName = userName;
            Password = password;
            IsDemo = isDemo;
        }

        public string UserName { get; }
        public string Password { get; }
        public bool IsDemo { get; }
    }

    /// <summary>An open position read from the web trading site (PositionRecord).</summary>
    internal sealed class WebPositionRecord
    {
        public WebPositionRecord(string positionId, string symbol, double qty, DateTime openTime, double openPrice)
        {
            PositionId = positionId;
            Symbol = symbol;
            Qty = qty;
            OpenTime = openTime;
            OpenPrice = openPrice;
        }

        public string PositionId { get; }
        public string Symbol { get; }
        public double Qty { get; }
        public DateTime OpenTime { get; }
        public double OpenPrice { get; }
    }

    /// <summary>
    /// The trading site's browser account (WebSiteHelper); its page read is virtual (the tests, which have no browser
    /// window, give the broker's exports here).
    /// </summary>
    internal class TradingSiteAccount : LmaxVendor.WebSiteHelper
    {
        internal virtual string ReadReportPage(ReportRequestParameters parameters, string address) => GetResponseForRequest(parameters, address);
    }

    /// <summary>
    /// The account site's browser account (LmaxFxAccount); its statement read is virtual (the tests, which have no
    /// browser window, give the broker's records here).
    /// </summary>
    internal class AccountSiteAccount : LmaxFxAccount
    {
        internal virtual List<string[]> ReadAccountStatement(ReportRequestParameters parameters, out string error) => GetAccountStatement(parameters, out error);
    }

    /// <summary>A symbol's quote subscription state (OrderBookEventState): level one, all levels, the last book event.</summary>
    internal sealed class QuoteSubscriptionState
    {
        private readonly OrderBookEventState state = new OrderBookEventState();

        internal bool IsLevelOneSubscribed { get => state.IsFirstSet; set => state.IsFirstSet = value; }

        internal bool IsAllLevelsSubscribed { get => state.IsSecondSet; set => state.IsSecondSet = value; }

        internal OrderBookEvent LastBookEvent { get => state.Event; set => state.Event = value; }
    }

    /// <summary>A position's stop-loss and take-profit offsets (PricePair: first the stop-loss, second the take-profit).</summary>
    internal sealed class SlTpOffsets : PricePair
    {
        public SlTpOffsets(decimal? stopLossOffset, decimal? takeProfitOffset) : base(stopLossOffset, takeProfitOffset) { }

        internal decimal? StopLossOffset { get => FirstPrice; set => FirstPrice = value; }

        internal decimal? TakeProfitOffset { get => SecondPrice; set => SecondPrice = value; }
    }

    /// <summary>An entry of a price pair; nothing in the part reads its members.</summary>
    internal sealed class PricePairEntry { }

    /// <summary>The time zone lookup (TimeZoneUtility): a zone name to the system's zone, null when unknown.</summary>
    internal static class TimeZoneLookup
    {
        internal static TimeZoneInfo Find(string timeZoneId)
        {
            if (timeZoneId == null)
                return null;
            try
            {
                return TimeZoneInfo.FindSystemTimeZoneById(timeZoneId);
            }
            catch
            {
                return null;
            }
        }
    }

    /// <summary>The statement language of the account site's statement.</summary>
    internal enum StatementLanguage { 낒낼낟, 낒낼남, 낒낼냆, 낒낼냘, 낒낼낺, 낒낼날 }

    /// <summary>The toolkit's crypto lists the vendor reads (LMAXToolKit).</summary>
    internal static class VendorToolKit
    {
        /// <summary>Currency pairs that are crypto.</summary>
        internal static IEnumerable<string> CryptoCurrencies => LMAXToolKit.cryptoCurrencies;

        /// <summary>
        /// Crypto instruments of the second crypto group. The names are in the part's hidden table, which is not in
        /// the repository, so the set is empty.
        /// </summary>
        internal static readonly HashSet<string> SecondGroupCryptoInstruments = new HashSet<string>();
    }
}
