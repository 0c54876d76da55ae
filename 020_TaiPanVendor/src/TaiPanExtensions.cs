/*
 * Maps TAI-PAN numeric security types to platform symbol types, and converts times between UTC and
 * the Europe/Berlin zone. The connection uses these for filtering searches, building history
 * requests and stamping incoming ticks.
 */
using System;
using TPRAccess;
using TradingPlatform.BusinessLayer;

namespace TaiPanVendor;


    public static partial class TaiPanExtensions
    {
        public static SymbolType GetSymbolType(this int securityType)
        {
            var tSymbolType = MapTPRSymbolType(securityType);

            return tSymbolType switch
            {
                TaiPanSymbolType.Futures => SymbolType.Futures,
                TaiPanSymbolType.Options => SymbolType.Options,
                TaiPanSymbolType.Bonds => SymbolType.Bonds,
                TaiPanSymbolType.Warrants => SymbolType.Warrants,
                TaiPanSymbolType.Stocks => SymbolType.Equities,
                TaiPanSymbolType.Unknown => SymbolType.Unknown,
                _ => SymbolType.Unknown
            };
        }

        /// <summary>
        /// Any integer not defined in TaiPanSymbolType becomes Unknown, which GetSymbolType then
        /// maps to SymbolType.Unknown.
        /// </summary>
        public static TaiPanSymbolType MapTPRSymbolType(this int securityType)
        {
            if(Enum.IsDefined(typeof(TaiPanSymbolType), securityType)) 
                return (TaiPanSymbolType)securityType;
    
            return TaiPanSymbolType.Unknown;
        }

		/// <summary>
		/// Reads the input as Europe/Berlin wall-clock time and expects a DateTime of Unspecified
		/// kind. The zone is looked up again on each call.
		/// </summary>
		public static DateTime ConvertTimeToUTC(this DateTime time)
		{
            var localServerTimeZone = TimeZoneInfo.FindSystemTimeZoneById("Europe/Berlin");
		
            return TimeZoneInfo.ConvertTimeToUtc(time, localServerTimeZone);
        }

		/// <summary>
		/// Reads Unspecified-kind input as UTC and returns the matching Europe/Berlin wall-clock
		/// time, which the server requests expect.
		/// </summary>
		public static DateTime ConvertTimeToLocalServerTime(this DateTime time)
		{
			var localServerTimeZone = TimeZoneInfo.FindSystemTimeZoneById("Europe/Berlin");
			return TimeZoneInfo.ConvertTimeFromUtc(time, localServerTimeZone);
		}
	}
