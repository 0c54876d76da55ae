/*
 * Holds the vendor name, the keys for its user settings and the chart periods the vendor offers.
 */
using TradingPlatform.BusinessLayer;
using TaiPanVendor.Settings;
using System.Net.NetworkInformation;
using TaiPanVendor.RTD.Models;
using TPRAccess;
using System.Collections.Concurrent;
using System.Text.Json;
using TaiPanVendor.RTD;

namespace TaiPanVendor
{
	public static class TaiPanConsts
	{
		public const string VENDOR_NAME = "TAI-PAN Data Feed";

		public const string SETTINGITEM_USER_ID = "UserID";
		public const string SETTINGITEM_USER_PASSWORD = "Password";

		public const string SETTINGITEM_DISPLAY_EXPIRED_FUTURE_CONTRACTS = "Display expired future contracts";
		public const string SETTINGITEM_LOAD_DEFAULT_SYMBOLS = "Load default symbols";

		public const string INFO_GROUP = "Additional info";

		/// <summary>
		/// Builds a new array on each access. The base periods here are minute, hour, day, week and
		/// year, and GetServerPeriod converts each of them to minutes.
		/// </summary>
		public static Period[] AllowedPeriods => new[]
		{
			Period.MIN1,
			Period.MIN5,
			Period.MIN15,
			Period.HOUR1,
			Period.WEEK1,
			Period.DAY1,
			Period.YEAR1
		};
	}
}
