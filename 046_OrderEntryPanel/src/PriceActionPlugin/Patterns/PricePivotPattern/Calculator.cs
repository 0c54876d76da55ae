/*
 * Tests a bar's open and close against price zones, each with a Price, a Top and a Bottom. The
 * single-zone tests are combined with OR into one entry test, and the list overloads return true
 * when any zone passes. The stop/target checks place two borders at zone.Price plus and minus a
 * distance SlTp, computed in decimal, and report which border a price has crossed; a NaN distance
 * always yields None.
 */
using System.Collections.Generic;
using System.Linq;

namespace PriceActionPlugin.Patterns.PricePivotPattern
{
    static class  Calculator
    {
        /// <summary>
        /// True when the bar opens above the zone's Price and closes at or below it; for example,
        /// with Price 100, open 101 and close 99.5 match.
        /// </summary>
        public static bool IsClosePriceIntersectZoneBottom(double open, double close, Zone zone)
        {
            return (open > zone.Price) && (close <= zone.Price);
        }

        public static bool IsClosePriceIntercesctZoneTop(double open, double close, Zone zone)
        {
            return (open < zone.Price) && (close >= zone.Top);
        }

        /// <summary>
        /// Both bounds are strict, so a close exactly on Top or Bottom does not count as inside.
        /// </summary>
        public static bool IsClosePriceWithinZone(double close, Zone zone)
        {
            return close > zone.Bottom && close < zone.Top;
        }

        public static bool IsCloseWithinOrIntersectZone(double open, double close, Zone zone)
        {
            return IsClosePriceWithinZone(close, zone) ||
                IsClosePriceIntercesctZoneTop(open, close, zone) ||
                IsClosePriceIntersectZoneBottom(open, close, zone);
        }

        public static bool IsCloseWithinOrIntersectZone(double open, double close, List<Zone> zones)
        {
            // An empty list gives false.
            return zones.Any(z => IsCloseWithinOrIntersectZone(open, close, z));
        }

        /// <summary>
        /// Used for downward breaks, so the target lies below Price and the stop above it. With
        /// Price 100 and SlTp 2, close 97.9 gives TpIntersected, close 102.1 gives SlIntersected,
        /// and any close from 98 to 102 inclusive gives None.
        /// </summary>
        public static SlTpIntersection CheckProbabilityTargetClose(double close, Zone zone, double SlTp)
        {
            if (double.IsNaN(SlTp))
                return SlTpIntersection.None;

            var slBorder = (decimal)zone.Price + (decimal)SlTp;
            var tpBorder = (decimal)zone.Price - (decimal)SlTp;

            if ((decimal)close < tpBorder)
            {
                return SlTpIntersection.TpIntersected;
            }
            else if ((decimal)close > slBorder)
            {
                return SlTpIntersection.SlIntersected;
            }

            return SlTpIntersection.None;
        }

        /// <summary>
        /// Mirror of the close check for upward breaks, testing the open price. With Price 100 and
        /// SlTp 2, open 102.5 gives TpIntersected, open 97 gives SlIntersected, and 98 to 102
        /// inclusive gives None.
        /// </summary>
        public static SlTpIntersection CheckProbabilitytTargetOpen(double open, Zone zone, double SlTp)
        {
            if (double.IsNaN(SlTp))
                return SlTpIntersection.None;

            var slBorder = (decimal)zone.Price - (decimal)SlTp;
            var tpBorder = (decimal)zone.Price + (decimal)SlTp;

            if ((decimal)open > tpBorder)
            {
                return SlTpIntersection.TpIntersected;
            }
            else if ((decimal)open < slBorder)
            {
                return SlTpIntersection.SlIntersected;
            }

            return SlTpIntersection.None;
        }

        /// <summary>
        /// True if any zone yields a stop or target hit; an empty list or a NaN distance gives
        /// false.
        /// </summary>
        public static bool CheckProbabilityTargetOpen(double open, List<Zone> zones, double SlTp)
        {
            return zones.Any(z => CheckProbabilitytTargetOpen(open, z, SlTp) != SlTpIntersection.None);
        }

        public static bool CheckProbabilityTargetClose(double close, List<Zone> zones, double SlTp)
        {
            return zones.Any(z => CheckProbabilityTargetClose(close, z, SlTp) != SlTpIntersection.None);
        }
    }
}
