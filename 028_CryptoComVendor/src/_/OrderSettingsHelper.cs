/*
 * Creates the extra order-form settings that the CryptoCom order types append, and reads whether a
 * symbol allows margin, which is the check that gates the trade-mode selector.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using CryptoComVendor.API.Enums;
using TradingPlatform.BusinessLayer.Utils;



namespace 넌
{
	class OrderSettingsHelper
	{
		internal const string TradeModeSettingName = "TradeMode";



		internal static void AddTradeModeSetting(IList<SettingItem> settings, CryptoComTradeMode tradeMode = CryptoComTradeMode.Spot, int sortIndex = 0)
		{
			IList<SettingItem> items = settings;
			// The selector's choices carry the Spot and Margin enum values as integers, and its
			// current value is the passed tradeMode cast the same way.
			SettingItemSelectorLocalized item = new SettingItemSelectorLocalized(a.o.냍(), new SelectItem(a.o.냵(), (int)tradeMode),
				new List<SelectItem>()
				{
					new SelectItem(loc._(a.o.냉(), a.o.냰()), (int)CryptoComTradeMode.Spot),
					new SelectItem(loc._(a.o.넆(), a.o.냰()), (int)CryptoComTradeMode.Margin)
				})
			{
				Text = loc._(a.o.냨(), a.o.냰()),
				SortIndex = sortIndex
			};
			items.Add(item);
		}

		internal static void AddBooleanSetting(IList<SettingItem> settings, bool value = false, int sortIndex = 0)
		{
			IList<SettingItem> items = settings;
			SettingItemBoolean item = new SettingItemBoolean(a.o.냺(), value, sortIndex)
			{
				Text = loc._(a.o.낳(), a.o.냰())
			};
			items.Add(item);
		}

		/// <summary>
		/// Returns false unless AdditionalInfo exists, holds the looked-up item, and that item's
		/// value is a bool. A non-bool value, such as a string, counts as disabled.
		/// </summary>
		internal static bool IsMarginTradingEnabled(Symbol symbol)
		{
			bool enabled = false;

			if (symbol.AdditionalInfo != null)
			{
				if (symbol.AdditionalInfo.TryGetItem(a.o.냈(), out AdditionalInfoItem infoItem))
				{
					if (infoItem.Value is bool value)
					{
						enabled = value;
					}
				}
			}

			return enabled;
		}
	}
}
