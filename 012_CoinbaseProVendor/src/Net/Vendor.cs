using System;
using TradingPlatform.BusinessLayer.Integration;

namespace CoinbaseProVendor.Net
{
    /// <summary>
    /// The vendor the public CoinbaseVendor forwards to: the CoinbaseProVendor logic over this generation's client
    /// (Net.Coinbase, reached through CoinbaseClient). What it adds to the terminal comes out through OnMessageReceived.
    /// </summary>
    internal class Vendor : global::CoinbaseProVendor.CoinbaseProVendor
    {
        public Vendor(Coinbase coinbase)
            : base(new CoinbaseClient(coinbase))
        {
        }

        public event Action<Message> OnMessageReceived
        {
            add => MessageAdded += value;
            remove => MessageAdded -= value;
        }
    }
}
