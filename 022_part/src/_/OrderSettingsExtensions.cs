/*
 * Builds and reads Binance order settings. Each Add method appends one localized setting item
 * under a fixed key and returns the same list, so calls can chain. The matching Get method reads
 * that key back with a fallback default. An Add and its Get must use the same key string, or the
 * read silently returns the fallback.
 */
using System.Collections.Generic;
using System.Linq;
using BinanceVendor.Misc;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace 낙;

internal static class OrderSettingsExtensions
{
	/// <summary>
	/// Group name passed to every loc._ call in this class.
	/// </summary>
	private const string LocalizationGroup = "Binance";

	public static IList<SettingItem> AddQuantityInUsdt(this IList<SettingItem> items, OrderRequestParameters order, int sortIndex)
	{
		Symbol symbol = order.Symbol;
		// Only contract symbols get this field. The symbol must exist, carry a "CONTRACT" info
		// item, and that item's string value must parse as true. A missing item, unparsable text
		// or false returns the list unchanged.
		if (symbol == null || !symbol.AdditionalInfo.TryGetItem("CONTRACT", out AdditionalInfoItem infoItem) || !bool.TryParse((string)((AdditionalInfoItemBasic)infoItem).Value, out bool isContract) || !isContract)
		{
			return items;
		}
		double lotStep = symbol.LotStep;
		int valuePrecision = CoreMath.GetValuePrecision((decimal)symbol.LotStep);
		// The value is bounded by the symbol's MaxLot and stepped by its LotStep, with decimal
		// places derived from that step. The unit falls back to "USDT" when the symbol has no
		// product.
		items.Add(new SettingItemDouble("1", 0.0, 0)
		{
			Text = loc._("Quantity in USDT", null, LocalizationGroup),
			SortIndex = sortIndex,
			Minimum = 0.0,
			Maximum = symbol.MaxLot,
			Increment = lotStep,
			DecimalPlaces = valuePrecision,
			Dimension = symbol.Product?.Name ?? "USDT"
		});
		return items;
	}

	/// <summary>
	/// Null when the item is absent, which is the case for every non-contract symbol.
	/// </summary>
	public static double? GetQuantityInUsdt(this IList<SettingItem> items)
	{
		return items.GetValueOrDefault(default(double?), "1");
	}

	public static IList<SettingItem> AddUseMargin(this IList<SettingItem> items, int sortIndex, bool value = false)
	{
		items.Add(new SettingItemBoolean("USE MARGIN", value, sortIndex)
		{
			Text = loc._("USE MARGIN", null, LocalizationGroup)
		});
		return items;
	}

	public static bool GetUseMargin(this IList<SettingItem> items)
	{
		return items.GetValueOrDefault(false, "USE MARGIN");
	}

	public static IList<SettingItem> AddReduceOnly(this IList<SettingItem> items, int sortIndex, ReduceOnlyMode mode = ReduceOnlyMode.낒냰낡)
	{
		List<SelectItem> list = new List<SelectItem>
		{
			new SelectItem(loc._("OPEN POSITION FOR", null, LocalizationGroup), 1),
			new SelectItem(loc._("CLOSE POSITIONS FOR", null, LocalizationGroup), 2)
		};
		BinanceReduceOnlyRelation relation = new BinanceReduceOnlyRelation();
		// Preselects the option whose int value equals the cast mode. A mode matching neither 1
		// nor 2 leaves the selection null.
		items.Add(new SettingItemRadioLocalized("2", list.FirstOrDefault(selectItem => selectItem.Value.CompareTo((int)mode) == 0), list, sortIndex)
		{
			Text = loc._("REDUCE ONLY", null, LocalizationGroup),
			Relation = relation
		});
		// Hidden flag that is true only for mode 낒냰낲. It shares the same relation instance as the
		// radio item above.
		items.Add(new SettingItemBoolean("3", mode == ReduceOnlyMode.낒냰낲, 0)
		{
			VisibilityMode = VisibilityMode.Hidden,
			Relation = relation
		});
		return items;
	}

	public static ReduceOnlyMode GetReduceOnly(this IList<SettingItem> items)
	{
		// The stored option value is cast back to the enum, giving 0 when the item is absent.
		return (ReduceOnlyMode)items.GetValueOrDefault(0, "2");
	}

	public static IList<SettingItem> AddTriggerPrice(this IList<SettingItem> items, int sortIndex, string triggerPrice = "CONTRACT_PRICE")
	{
		List<SelectItem> list = new List<SelectItem>
		{
			new SelectItem(loc._("last price", null, LocalizationGroup), "CONTRACT_PRICE"),
			new SelectItem(loc._("mark price", null, LocalizationGroup), "MARK_PRICE")
		};
		// Preselects the option equal to triggerPrice, so any other string leaves nothing
		// selected.
		items.Add(new SettingItemSelectorLocalized("4", list.FirstOrDefault(selectItem => selectItem.Value.CompareTo(triggerPrice) == 0), list, sortIndex)
		{
			Text = loc._("TRIGGER PRICE", null, LocalizationGroup)
		});
		return items;
	}

	public static string GetTriggerPrice(this IList<SettingItem> items)
	{
		return items.GetValueOrDefault("CONTRACT_PRICE", "4");
	}

	public static IList<SettingItem> AddTimeInForce(this IList<SettingItem> items, int sortIndex)
	{
		List<SelectItem> list = new List<SelectItem>
		{
			new SelectItem(loc._("GOOD TILL CANCELED", null, LocalizationGroup), "GTC"),
			new SelectItem(loc._("IMMEDIATE OR CANCEL", null, LocalizationGroup), "IOC"),
			new SelectItem(loc._("GOOD TILL CROSSING", null, LocalizationGroup), "GTX")
		};
		// Always starts on the first option, GTC, which is also the read-back default.
		items.Add(new SettingItemSelectorLocalized("17", list[0], list, sortIndex)
		{
			Text = loc._("TIME IN FORCE", null, LocalizationGroup)
		});
		return items;
	}

	public static string GetTimeInForce(this IList<SettingItem> items)
	{
		return items.GetValueOrDefault("GTC", "17");
	}

	public static IList<SettingItem> AddProtectionPriceOffset(this IList<SettingItem> items, double increment, int decimalPlaces, int sortIndex, double value = 0.0)
	{
		items.Add(new SettingItemDouble("12", value, sortIndex)
		{
			Text = loc._("PROTECTION PRICE OFFSET", null, LocalizationGroup),
			Minimum = 0.0,
			Maximum = int.MaxValue,
			Increment = increment,
			DecimalPlaces = decimalPlaces
		});
		return items;
	}

	public static double GetProtectionPriceOffset(this IList<SettingItem> items)
	{
		// Tries key "12" first, then the value under key "8", then 0.0 when neither is present.
		if (!items.TryGetValue("12", out double value))
		{
			return items.GetValueOrDefault(0.0, "8");
		}
		return value;
	}

	public static IList<SettingItem> AddCallbackRate(this IList<SettingItem> items, int sortIndex, double value = 0.1)
	{
		// Percent input from 0.1 to 5.0 in 0.1 steps. The 0.1 default matches the read-back
		// fallback.
		items.Add(new SettingItemDouble("11", value, sortIndex)
		{
			Text = loc._("CALLBACK RATE", null, LocalizationGroup),
			Minimum = 0.1,
			Maximum = 5.0,
			Increment = 0.1,
			DecimalPlaces = 1,
			Dimension = "%"
		});
		return items;
	}

	public static double GetCallbackRate(this IList<SettingItem> items)
	{
		return items.GetValueOrDefault(0.1, "11");
	}

	public static IList<SettingItem> AddCustomId(this IList<SettingItem> items, int sortIndex)
	{
		items.Add(new SettingItemString("CUSTOM ID", string.Empty, sortIndex)
		{
			Text = loc._("CUSTOM ID", null, LocalizationGroup)
		});
		return items;
	}

	public static string GetCustomId(this IList<SettingItem> items)
	{
		return items.GetValueOrDefault(string.Empty, "CUSTOM ID");
	}

	public static IList<SettingItem> AddConversionPrice(this IList<SettingItem> items, int sortIndex, VisibilityMode visibilityMode)
	{
		// The default is given as the bare "MARK_PRICE" value, not a SelectItem. The option labels
		// skip loc._, unlike the title.
		items.Add(new SettingItemSelectorLocalized("6", (IComparable)"MARK_PRICE", new List<SelectItem>
		{
			new SelectItem("mark price", "MARK_PRICE"),
			new SelectItem("buyer price", "CONTRACT_PRICE")
		}, sortIndex)
		{
			Text = loc._("CONVERSION PRICE", null, LocalizationGroup),
			VisibilityMode = visibilityMode
		});
		return items;
	}

	public static string GetConversionPrice(this IList<SettingItem> items)
	{
		return items.GetValueOrDefault("MARK_PRICE", "6");
	}

	public static IList<SettingItem> AddPriceOffset(this IList<SettingItem> items, int sortIndex, double value = 0.0)
	{
		items.Add(new SettingItemDouble("15", value, sortIndex)
		{
			Text = loc._("PRICE OFFSET", null, LocalizationGroup),
			Minimum = 0.0,
			Maximum = 100.0,
			Increment = 0.1,
			DecimalPlaces = 1,
			Dimension = "%"
		});
		return items;
	}

	public static double GetPriceOffset(this IList<SettingItem> items)
	{
		return items.GetValueOrDefault(0.0, "15");
	}
}
