namespace WooXVendor.API.Common
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using WooXVendor.API;
    using WooXVendor.Metadata;
    using WooXVendor.Strings;

    /// <summary>
    /// Utility class for handling vendor-specific data such as leverage and candle periods.
    /// </summary>
    internal class WooXUtility
	{
        /// <summary>
        /// Gets the mapper for candle periods.
        /// </summary>
        internal static Map<Period, WooXCandlePeriod> PeriodsMapper
        {
            get
            {
                // A new map is built on every get, so callers never share or alter a common
                // instance; cache the result if it is read in a loop.
                var lf = new Map<Period, WooXCandlePeriod>();

                lf.Add(Period.MIN1, WooXCandlePeriod.Min1);
                lf.Add(Period.MIN5, WooXCandlePeriod.Min5);
                lf.Add(Period.MIN15, WooXCandlePeriod.Min15);
                lf.Add(Period.MIN30, WooXCandlePeriod.Min30);
                lf.Add(Period.HOUR1, WooXCandlePeriod.Hour1);
                lf.Add(Period.HOUR4, WooXCandlePeriod.Hour4);
                lf.Add(Period.HOUR12, WooXCandlePeriod.Hour12);
                lf.Add(Period.DAY1, WooXCandlePeriod.Day1);
                lf.Add(Period.WEEK1, WooXCandlePeriod.Week1);
                lf.Add(Period.MONTH1, WooXCandlePeriod.Month1);

                return lf;
            }
        }

        /// <summary>
        /// Gets the mapper for spot leverage values.
        /// </summary>
        internal static Map<string, double> SpotLeverageMapper
        {
            get
            {
                var lf = new Map<string, double>();

                // Keys are the formatted text so a value shown in the UI can be looked up back to
                // its number; the formatted strings must stay distinct or adding them would
                // collide.
                lf.Add(Formatter.FormatLeverage(3d), 3);
                lf.Add(Formatter.FormatLeverage(4d), 4);
                lf.Add(Formatter.FormatLeverage(5d), 5);

                return lf;
            }
        }

        /// <summary>
        /// Gets the mapper for futures leverage values.
        /// </summary>
        internal static Map<string, double> FuturesLeverageMapper
        {
            get
            {
                var lf = new Map<string, double>();

                // Futures allow 1 to 5 in single steps, then only 10, 15 and 20; anything between,
                // such as 7, has no entry.
                lf.Add(Formatter.FormatLeverage(1d), 1);
                lf.Add(Formatter.FormatLeverage(2d), 2);
                lf.Add(Formatter.FormatLeverage(3d), 3);
                lf.Add(Formatter.FormatLeverage(4d), 4);
                lf.Add(Formatter.FormatLeverage(5d), 5);
                lf.Add(Formatter.FormatLeverage(10d), 10);
                lf.Add(Formatter.FormatLeverage(15d), 15);
                lf.Add(Formatter.FormatLeverage(20d), 20);

                return lf;
            }
        }

        /// <summary>
        /// Gets the list of allowed formatted spot leverage values.
        /// </summary>
        internal static IEnumerable<string> GetAllowedFormattedSpotLeverage
        {
            get
            {
                // Enumeration runs lazily, so every pass rebuilds the spot map through its getter.
                foreach (var lf in SpotLeverageMapper) yield return lf.Key;
            }
        }

        /// <summary>
        /// Gets the list of allowed formatted futures leverage values.
        /// </summary>
        internal static IEnumerable<string> GetAllowedFormattedFuturesLeverage
        {
            get
            {
                foreach (var lf in FuturesLeverageMapper) yield return lf.Key;
            }
        }

        /// <summary>
        /// Gets the list of allowed candle periods.
        /// </summary>
        internal static IEnumerable<Period> GetAllowedCandlePeriods
        {
            get
            {
                // Only periods with an entry in the map are offered, so supporting a new interval
                // means adding it to the map above.
                foreach (var lf in PeriodsMapper) yield return lf.Key;
            }
        }

        /// <summary>
        /// Creates a metadata item for the given key.
        /// </summary>
        /// <param name="key">key of the item</param>
        /// <param name="description">description</param>
        /// <param name="url">url</param>
        /// <param name="image">image</param>
        /// <returns></returns>
        internal static MetadataItem CreateMetadataItem(string key, string description = null, string url = null, string image = null)
		{
			// Both texts reuse the key with different prefixes, so the key should already be
			// readable on its own.
			string firstText = StringTable.FirstPrefix() + key;
			string secondText = StringTable.SecondPrefix() + key;

			return new MetadataItem(StringTable.VendorName(), StringTable.Category(), key, firstText, secondText, description, url, image);
		}

		/// <summary>
		/// Gets the descriptions of all values of the enum. Returns true if any were found.
		/// </summary>
		/// <typeparam name="TEnum"></typeparam>
		/// <param name="descriptions"></param>
		/// <returns></returns>
		internal static bool TryGetEnumDescriptions<TEnum>(out List<string> descriptions) where TEnum : Enum
		{
			descriptions = new List<string>();

			try
			{
				// An enum with no members leaves the list empty and the method returns false
				// without logging.
				foreach (TEnum slItem in Enum.GetValues(typeof(TEnum)).Cast<TEnum>())
				{
					descriptions.Add(slItem.GetDescription());
				}
			}
			catch (Exception ex)
			{
				// Whatever descriptions were added before the failure stay in the out list, but
				// the false result tells callers not to rely on it.
				Core.Instance.Loggers.Log(ex, StringTable.LogSource(), LoggingLevel.Error, StringTable.EnumValuesError());
				return false;
			}

			return descriptions.Count > 0;
		}
	}
}
