/*
 * Adds a free-text setting and a boolean flag setting to the settings of the emulator's limit,
 * market, stop and trailing stop order types. It also moves the flag between order request
 * parameters and the additional info items of an open-order message. The flag uses one name both
 * as the setting name and as the info item Id, and every reader and writer finds it by that name.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingEmulator.EmulatorApi
{
	internal static class OrderAdditionalSettings
	{
		/// <summary>
		/// FlagSettingName is matched against both SettingItem.Name and AdditionalInfoItem.Id, so
		/// changing it changes the lookup on both sides.
		/// </summary>
		private const string TextSettingName = "Text";
		private const string FlagSettingName = "Flag";
		private const string FlagNameKey = "Flag";
		private const string FlagText = "Flag";

		/// <summary>
		/// Returns a new list on every call, so each order type's settings get their own items; the
		/// text setting gets SortIndex 30.
		/// </summary>
		public static IList<SettingItem> CreateSettings()
		{
			var settings = new List<SettingItem>();
			settings.Add(new SettingItemString(TextSettingName, string.Empty, 0)
			{
				SortIndex = 30
			});
			settings.Add(new SettingItemBoolean(FlagSettingName, false, 40)
			{
				Text = loc._(FlagNameKey, (string)null, FlagText)
			});
			return settings;
		}

		/// <summary>
		/// False when the message has no info list or no flag item; a present item must hold a
		/// boxed bool, or the cast throws.
		/// </summary>
		public static bool GetFlag(this MessageOpenOrder order)
		{
			var item = order.AdditionalInfoItems?.FirstOrDefault(i => i.Id == FlagSettingName);
			return item != null && (bool)item.Value;
		}

		public static bool GetFlag(this OrderRequestParameters parameters)
		{
			// A setting with the flag name that is not a SettingItemBoolean is treated as absent,
			// which gives false.
			var setting = parameters.AdditionalParameters?.FirstOrDefault(s => s.Name == FlagSettingName) as SettingItemBoolean;
			return setting != null && (bool)setting.Value;
		}

		/// <summary>
		/// Creates the list when it is missing and adds the item only once, then overwrites its
		/// value, so repeated calls never duplicate it.
		/// </summary>
		public static void SetFlag(this MessageOpenOrder order, bool value)
		{
			if (order.AdditionalInfoItems == null)
				order.AdditionalInfoItems = new List<AdditionalInfoItem>();

			var item = order.AdditionalInfoItems.FirstOrDefault(i => i.Id == FlagSettingName);
			if (item == null)
			{
				item = new AdditionalInfoItem
				{
					Id = FlagSettingName,
					NameKey = loc.key(FlagNameKey),
					DataType = ComparingType.Boolean
				};
				order.AdditionalInfoItems.Add(item);
			}

			item.Value = value;
		}

		/// <summary>
		/// Replaces the whole info list and drops any items already there; settings without the
		/// flag name add nothing, so the list can end up empty.
		/// </summary>
		public static void SetFlag(this MessageOpenOrder order, IList<SettingItem> settings)
		{
			order.AdditionalInfoItems = new List<AdditionalInfoItem>();
			foreach (var setting in settings)
			{
				if (setting.Name == FlagSettingName)
				{
					order.AdditionalInfoItems.Add(new AdditionalInfoItem
					{
						Id = FlagSettingName,
						NameKey = loc.key(FlagNameKey),
						DataType = ComparingType.Boolean,
						Value = setting.GetValue<bool>()
					});
				}
			}
		}
	}

	/// <summary>
	/// Each of the four order types differs from its base type only in its Id and in appending the
	/// shared extra settings after the base settings.
	/// </summary>
	internal sealed class EmulatorLimitOrderType : LimitOrderType
	{
		public EmulatorLimitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
		}

		public override string Id => DataChangeUtilities.냬();

		public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
		{
			var settings = base.GetOrderSettings(parameters, formatSettings);
			settings.AddRange(OrderAdditionalSettings.CreateSettings());
			return settings;
		}
	}

	internal sealed class EmulatorMarketOrderType : MarketOrderType
	{
		public EmulatorMarketOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
		}

		public override string Id => DataChangeUtilities.낷();

		public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
		{
			var settings = base.GetOrderSettings(parameters, formatSettings);
			settings.AddRange(OrderAdditionalSettings.CreateSettings());
			return settings;
		}
	}

	internal sealed class EmulatorStopOrderType : StopOrderType
	{
		public EmulatorStopOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
		}

		public override string Id => DataChangeUtilities.냯();

		public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
		{
			var settings = base.GetOrderSettings(parameters, formatSettings);
			settings.AddRange(OrderAdditionalSettings.CreateSettings());
			return settings;
		}
	}

	internal sealed class EmulatorTrailingStopOrderType : TrailingStopOrderType
	{
		public EmulatorTrailingStopOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
		}

		public override string Id => DataChangeUtilities.납();

		public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
		{
			var settings = base.GetOrderSettings(parameters, formatSettings);
			settings.AddRange(OrderAdditionalSettings.CreateSettings());
			return settings;
		}
	}
}
