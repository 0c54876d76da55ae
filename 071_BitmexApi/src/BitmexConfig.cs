/*
 * Holds the addresses, API version and credentials that BitmexClient reads once at construction.
 * Testnet and Real return a new instance on every access, with only the URLs and IsReal filled in,
 * so keys must be set afterwards. The constructor defaults Version to 1.
 */
using System;

namespace Bitmex.Api
{
    public class BitmexConfig
    {
        public string BaseRestUrl { get; set; }

        public string BaseSocketUrl { get; set; }

        public int Version { get; set; }

        public string ApiKey { get; set; }

        public string ApiSecret { get; set; }

        public bool IsReal { get; private set; }

        public static BitmexConfig Testnet => new()
        {
            BaseRestUrl = "https://testnet.bitmex.com",
            BaseSocketUrl = "wss://testnet.bitmex.com/realtime",
            IsReal = false
        };

        public static BitmexConfig Real => new()
        {
            BaseRestUrl = "https://www.bitmex.com",
            BaseSocketUrl = "wss://www.bitmex.com/realtime",
            IsReal = true
        };

        public BitmexConfig()
        {
            this.Version = 1;
        }
    }
}
