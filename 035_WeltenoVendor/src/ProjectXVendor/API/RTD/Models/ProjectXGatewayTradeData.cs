/*
 * Holds one trade print from the market stream: symbol id, price, time, trade type and volume.
 * None of the numeric or time values is nullable, so missing keys leave them at their defaults.
 */
using System;
using System.Reflection;

namespace ProjectXVendor.API.RTD.Models
{
    [Obfuscation(Exclude = true)]
    class ProjectXGatewayTradeData
    {
        public string SymbolId
        {
            get;
            set;
        }

        public decimal Price
        {
            get;
            set;
        }

        public DateTimeOffset Timestamp
        {
            get;
            set;
        }

        public ProjectXGatewayTradeType Type
        {
            get;
            set;
        }

        public decimal Volume
        {
            get;
            set;
        }
    }
}
