/*
 * Holds the last trade as price, size, trade type as side, and time. It uses double where the
 * gateway trade model uses decimal.
 */
using System;
using System.Reflection;

namespace ProjectXVendor.API.RTD.Models
{
    [Obfuscation(Exclude = true)]
    class ProjectXLastItem
    {
        public double Price
        {
            get;
            set;
        }

        public double Size
        {
            get;
            set;
        }

        public ProjectXGatewayTradeType Side
        {
            get;
            set;
        }

        public DateTime Time
        {
            get;
            set;
        }
    }
}
