using System;
using System.Collections.Generic;
using LMAXVendor;

namespace Com.Lmax.Api
{
    /// <summary>
    /// One FIX session (trade or market data) as LmaxClient uses it: the part's LMAXFixClient under the names the
    /// client calls.
    /// </summary>
    internal sealed class LmaxFix : IDisposable
    {
        private readonly LMAXFixClient client;

        public LmaxFix(LmaxFixClientType type, string login, string password, bool isDemo)
        {
            client = new LMAXFixClient(type, login, password, isDemo);
        }

        /// <summary>Messages from the server (market data snapshots) go to the handler.</summary>
        public void MessageFromServerComming(Action<object> handler) => client.ReceiveMarketDataSnapshot += handler;

        public bool Connect() => client.Start();

        public void MarketDataSubsription(string instrument, bool enable) => client.Subscribe(instrument, enable);

        public List<LMAXFixTrade> GetTrades(DateTime start, DateTime end) => client.RequestTradeCapture(start, end);

        public void Dispose() => client.Dispose();
    }
}
