using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Threading;
using CoinbaseProVendor.API;
using CoinbaseProVendor.Base;
using CoinbaseProVendor.Models;

namespace CoinbaseProVendor
{
    /// <summary>
    /// The client CoinbaseProVendor drives: its handlers, connection, REST calls and subscriptions, served by the
    /// exchange client Net.Coinbase.
    /// </summary>
    internal class CoinbaseClient
    {
        private readonly Net.Coinbase coinbase;

        public CoinbaseClient(Net.Coinbase coinbase)
        {
            this.coinbase = coinbase;
        }

        public bool IsConnected => coinbase.IsConnected;

        public void AddQuote(Action<ICoinbaseDayBar, bool> handler) => coinbase.OnBar += handler;
        public void AddQuote(Action<ICoinbaseQuote> handler) => coinbase.OnQuote += handler;
        public void AddQuote(Action<ICoinbaseTrade> handler) => coinbase.OnTrade += handler;
        public void AddQuote(Action<CoinbaseLevel2Snaphot> handler) => coinbase.OnLevel2Snapshot += handler;
        public void AddQuote(Action<CoinbaseLevel2ChangeMessage> handler) => coinbase.OnLevel2 += handler;
        public void AddQuote(Action<string> handler) => coinbase.OnTerminalMessage += handler;

        public bool Connect(CancellationToken token) => coinbase.Connect(token);

        public void Disconnect() => coinbase.DisConnect();

        public PingReply Ping() => coinbase.Ping();

        public IList<CoinbaseProductDetails> GetSymbols(CancellationToken token, out CoinbaseServiceError error)
            => coinbase.GetProducts(token, out error);

        public IList<CoinbaseProduct> GetAssets(CancellationToken token, out CoinbaseServiceError error)
            => coinbase.GetCurrencies(token, out error);

        public IList<CoinbaseTrade> GetTrades(string symbol, CancellationToken token, out CoinbaseServiceError error, long before, long after, int count)
            => coinbase.GetTrades(symbol, token, out error, before, after, count);

        public IList<CoinbaseCandle> GetCandles(string symbol, DateTime from, DateTime to, long granularity, CancellationToken token, out CoinbaseServiceError error)
            => coinbase.GetCandles(symbol, from, to, granularity, token, out error);

        public void SubscribeQuotes(string symbolId, CancellationToken token) => coinbase.SubscribeLiveQuote(symbolId, token);
        public void SubscribeDOM(string symbolId, CancellationToken token) => coinbase.SubscribeLevel2(symbolId, token);
        public void SubscribeLast(string symbolId, CancellationToken token) => coinbase.SubscribeLast(symbolId, token);

        public void UnSubscribeQuotes(string symbolId, CancellationToken token) => coinbase.UnsubscribeLiveQuote(symbolId, token);
        public void UnSubscribeDOM(string symbolId, CancellationToken token) => coinbase.UnsubscribeLevel2(symbolId, token);
        public void UnSubscribeLast(string symbolId, CancellationToken token) => coinbase.UnsubscribeLast(symbolId, token);
    }
}
