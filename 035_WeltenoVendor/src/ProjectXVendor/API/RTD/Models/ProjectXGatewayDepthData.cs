/*
 * Holds one depth update from the market stream: timestamp, depth type, price, volume and a
 * current volume. Volume is a decimal, while CurrentVolume is an int.
 */
using System;
using System.Reflection;

namespace ProjectXVendor.API.RTD.Models
{
    [Obfuscation(Exclude = true)]
    class ProjectXGatewayDepthData
    {
        public DateTimeOffset Timestamp
        {
            get;
            set;
        }

        public GatewayDepthType Type
        {
            get;
            set;
        }

        public decimal Price
        {
            get;
            set;
        }

        public decimal Volume
        {
            get;
            set;
        }

        public int CurrentVolume
        {
            get;
            set;
        }
    }
}
