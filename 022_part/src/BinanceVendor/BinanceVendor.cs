/*
 * Describes a trading-platform vendor in two phases. The static GetVendorMetaData builds the
 * connection settings form and five preset connections from one shared set of select items. At
 * connect time, Connect parses the chosen settings into a bundle of components through
 * ConnectionComponentsFactory, registers whichever sub-vendors the bundle contains, and subscribes
 * to its two API limiters. It also hands every registered BinanceVendorBase one shared
 * ActionRepeater and puts a cancellation token on the shared context. Disconnect undoes this in a
 * fixed order, and Ping combines the sub-vendors' state, a timed connectivity request and a
 * separate ping measurement.
 */
namespace BinanceVendor;

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;

using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.QueryParams;

using global::BinanceVendor.Configuration;
using global::BinanceVendor.Infrastructure;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

using DateTimeExtensions = TradingPlatform.BusinessLayer.DateTimeExtensions;

/// <summary>
/// Fields below stay unset until Connect runs; Disconnect checks the limiters, repeater,
/// cancellation source and context for null because it may run after a Connect that failed early.
/// </summary>
public class BinanceVendor : MultiVendor
{
	/// <summary>
	/// The select items are created once per call and shared by the settings form and all five
	/// presets, so a relation or default in one preset refers to the same SelectItem instance that
	/// appears in that preset's option list.
	/// </summary>
	public static VendorMetaData GetVendorMetaData()
	{
		// Each of these two items uses one string for both its text and its value; the radio
		// button, its option list and TradingConnectionRelation all reuse these same two
		// instances.
		var externalAllowItem = new SelectItem(a.co.냤(), a.co.냤());
		var externalDenyItem = new SelectItem(a.co.냡(), a.co.냡());

		// Stored values don't follow list order: PeriodicallyItem is 0, RealtimeItem 1 and
		// ByTimerItem 2, while TradesStreamItem is 0, ExternalServerItem 1 and CandlesStreamItem
		// 2, so any code reading a saved choice must compare values, not positions.
		var items = new ConnectionSelectItems
		{
			TradingConnectionRelation = new SettingItemRelationEnability(Vendor.CONNECTION, externalDenyItem),
			SlTpTriggerPriceItems = new List<SelectItem>
			{
				new(loc._(a.co.낙(), null, a.co.낗()), 2),
				new(loc._(a.co.냕(), null, a.co.낗()), 1),
			},
			OpenInterestModeItems = new List<SelectItem>
			{
				new(loc._(a.co.냀(), null, a.co.낗()), 0),
				new(loc._(a.co.냞(), null, a.co.낗()), 1),
				new(loc._(a.co.냼(), null, a.co.낗()), 2),
			},
			OpenInterestUpdatePeriodItems = new List<SelectItem>
			{
				new(loc._(a.co.넄(), null, a.co.낗()), (int)TimeSpan.FromMinutes(1).TotalMilliseconds),
				new(loc._(a.co.냮(), null, a.co.낗()), (int)TimeSpan.FromMinutes(2).TotalMilliseconds),
				new(loc._(a.co.냴(), null, a.co.낗()), (int)TimeSpan.FromMinutes(3).TotalMilliseconds),
				new(loc._(a.co.냖(), null, a.co.낗()), (int)TimeSpan.FromMinutes(5).TotalMilliseconds),
				new(loc._(a.co.냄(), null, a.co.낗()), (int)TimeSpan.FromMinutes(15).TotalMilliseconds),
				new(loc._(a.co.냋(), null, a.co.낗()), (int)TimeSpan.FromMinutes(30).TotalMilliseconds),
				new(loc._(a.co.낟(), null, a.co.낗()), (int)TimeSpan.FromMinutes(60).TotalMilliseconds),
			},
			PnlCalculationBasisItems = new List<SelectItem>
			{
				new(loc._(a.co.냆(), null, a.co.낗()), 1),
				new(loc._(a.co.냘(), null, a.co.낗()), 2),
			},
			PnlCalculationFormulaItems = new List<SelectItem>
			{
				new(loc._(a.co.날(), null, a.co.낗()), 0),
				new(loc._(a.co.남(), null, a.co.낗()), 1),
			},
			ConnectionItems = new List<SelectItem>
			{
				new(a.co.낺(), a.co.낺()),
				new(a.co.낚(), a.co.낚()),
				new(a.co.냸(), a.co.냸()),
			},
			ByTimerItem = new SelectItem(loc._(a.co.낸(), null, a.co.낗()), 2),
			PeriodicallyItem = new SelectItem(loc._(a.co.낦(), null, a.co.낗()), 0),
			RealtimeItem = new SelectItem(loc._(a.co.냞(), null, a.co.낗()), 1),
			TradesStreamItem = new SelectItem(loc._(a.co.낽(), null, a.co.낗()), 0),
			CandlesStreamItem = new SelectItem(loc._(a.co.냵(), null, a.co.낗()), 2),
			ExternalServerItem = new SelectItem(loc._(a.co.냚(), null, a.co.낗()), 1),
		};

		// Up to five connections may be in the connecting process at once, per
		// SimultaneousConnectingProcessLimit.
		return new VendorMetaData
		{
			VendorName = a.co.냇(),
			SimultaneousConnectingProcessLimit = 5,
			GetConnectionParameters = () =>
			{
				// Built inside the lambda, so each request for connection parameters gets new
				// instances; the first entry, with value 1, is used as the default below.
				var tradingModeItems = new List<SelectItem>
				{
					new(loc._(a.co.넌넋(), null, a.co.낗()), 1),
					new(loc._(a.co.넌냍(), null, a.co.낗()), 0),
				};

				// The form has two groups: one holds the CONNECTION radio plus a string and a
				// password field, and the other holds the remaining options, ordered by SortIndex.
				var connectionSettings = new List<SettingItem>();

				// The radio defaults to the allow item; the string and password items both carry
				// TradingConnectionRelation, so their enabled state follows the CONNECTION choice
				// relative to the deny item.
				connectionSettings.Add(
					new SettingItemGroup(
						a.co.냧(),
						new List<SettingItem>
						{
							new SettingItemRadioLocalized(
								Vendor.CONNECTION,
								externalAllowItem,
								new List<SelectItem>
								{
									externalAllowItem,
									externalDenyItem,
								},
								0),
							new SettingItemString(
								a.co.넌냉(),
								string.Empty,
								0)
							{
								Text = loc.key(a.co.넌냰()),
								Relation = items.TradingConnectionRelation,
							},
							new SettingItemPassword(
								a.co.넌넆(),
								new PasswordHolder(a.co.낰(), true, a.co.낰()),
								0)
							{
								// The password holder is built with the same string as its first
								// and third arguments and true as its second.
								Text = loc.key(a.co.넌냨()),
								Relation = items.TradingConnectionRelation,
							},
						},
						0));

				connectionSettings.Add(
					new SettingItemGroup(
						a.co.넑(),
						new List<SettingItem>
						{
							new SettingItemString(
								a.co.넌냺(),
								string.Empty,
								0)
							{
								// SortIndex values from 10 up to 200 set display order within this
								// group regardless of list order.
								Text = loc._(a.co.넌낳(), null, a.co.낗()),
								SortIndex = 10,
							},
							new SettingItemInteger(
								a.co.넌냈(),
								15,
								0)
							{
								Text = loc.key(a.co.넌낛()),
								Minimum = 10,
								Maximum = int.MaxValue,
								SortIndex = 50,
							},
							new SettingItemSelectorLocalized(
								a.co.냜(),
								items.TradesStreamItem,
								new List<SelectItem>
								{
									items.TradesStreamItem,
									items.CandlesStreamItem,
									items.ExternalServerItem,
								},
								0)
							{
								// This selector is the only one offering ExternalServerItem; the
								// preset connections offer just the trades and candles options.
								Text = loc._(a.co.냻(), null, a.co.낗()),
								SortIndex = 140,
							},
							new SettingItemSelectorLocalized(
								a.co.넌냫(),
								tradingModeItems[0],
								tradingModeItems,
								0)
							{
								Text = loc._(a.co.넌넀(), null, a.co.낗()),
								SortIndex = 150,
							},
							new SettingItemBoolean(
								a.co.넌냹(),
								false,
								0)
							{
								Text = loc.key(a.co.넌넉()),
								SortIndex = 160,
							},
							new SettingItemBoolean(
								a.co.넌낥(),
								false,
								0)
							{
								Text = loc.key(a.co.넌낼()),
								SortIndex = 200,
							},
						},
						0));

				// A new list is returned on every call, so changes made to one form's items never
				// leak into another.
				return connectionSettings;
			},
			GetDefaultConnections = () => new List<ConnectionInfo>
			{
				CreateBasicConnectionInfo(items),
				CreateMinimalConnectionInfo(items),
				CreateStandardConnectionInfo(items),
				CreateTradingConnectionInfo(items),
				CreateFullConnectionInfo(items),
			},
		};
	}

	/// <summary>
	/// The basic preset has a connection selector defaulting to ConnectionItems[1]. Its option list
	/// drops any entry whose value equals the third ConnectionItems value, so that option is absent
	/// here, while the Standard, Trading and Full presets list all three.
	/// </summary>
	private static ConnectionInfo CreateBasicConnectionInfo(ConnectionSelectItems items)
	{
		var connectionSettings = new List<SettingItem>
		{
			new SettingItemGroup(
				a.co.냧(),
				new List<SettingItem>
				{
					new SettingItemSelectorLocalized(
						a.co.냪(),
						items.ConnectionItems[1],
						items.ConnectionItems.Where(x => !x.Value.Equals(a.co.냸())).ToList(),
						0)
					{
						// No Relation is set here, unlike the Trading and Full presets, so this
						// selector's enabled state is not tied to the CONNECTION choice.
						Text = loc._(a.co.냟(), null, a.co.낗()),
					},
				},
				0),
			new SettingItemGroup(
				a.co.넑(),
				new List<SettingItem>
				{
					new SettingItemBoolean(
						a.co.낵(),
						true,
						0)
					{
						// Both booleans default to true and sit at SortIndex 20 and 22, ahead of
						// the string selector at 25.
						Text = loc.key(a.co.났()),
						SortIndex = 20,
					},
					new SettingItemBoolean(
						a.co.낡(),
						true,
						0)
					{
						Text = loc.key(a.co.낲()),
						SortIndex = 22,
					},
					new SettingItemSelector(
						a.co.낕(),
						a.co.낢(),
						new[] { a.co.낢(), a.co.낶(), a.co.낾(), a.co.낓() },
						0)
					{
						// The plain string selector defaults to its first option; it appears only
						// in the Basic and Standard presets.
						Text = loc._(a.co.낻(), null, a.co.낗()),
						SortIndex = 25,
					},
					new SettingItemSelectorLocalized(
						a.co.냐(),
						items.PeriodicallyItem,
						new List<SelectItem>
						{
							items.PeriodicallyItem,
							items.RealtimeItem,
						},
						0)
					{
						// Only the periodic and realtime modes are offered, with periodic as the
						// default; the by-timer mode exists only in the Trading and Full presets.
						Text = loc._(a.co.냝(), null, a.co.낗()),
						SortIndex = 30,
					},
					new SettingItemSelectorLocalized(
						a.co.냜(),
						items.TradesStreamItem,
						new List<SelectItem>
						{
							items.TradesStreamItem,
							items.CandlesStreamItem,
						},
						0)
					{
						// Defaults to the trades stream; the candles stream is the only
						// alternative in this preset.
						Text = loc._(a.co.냻(), null, a.co.낗()),
						SortIndex = 90,
					},
				},
				0),
		};

		// Each preset passes the same string as its second and fifth arguments, starts
		// Disconnected, and here supplies one link built from a text and URL pair.
		return Vendor.CreateDefaultConnectionInfo(
			typeof(BinanceVendor).Assembly,
			a.co.넁(),
			a.co.냇(),
			a.co.넏(),
			a.co.넁(),
			true,
			ConnectionState.Disconnected,
			connectionSettings,
			new List<ConnectionInfoLink>
			{
				new ConnectionInfoLink { Text = a.co.냁(), URL = a.co.냱() },
			},
			null);
	}

	/// <summary>
	/// The minimal preset has no connection group and no string selector, and passes null instead
	/// of a link list.
	/// </summary>
	private static ConnectionInfo CreateMinimalConnectionInfo(ConnectionSelectItems items)
	{
		var connectionSettings = new List<SettingItem>
		{
			new SettingItemGroup(
				a.co.넑(),
				new List<SettingItem>
				{
					new SettingItemBoolean(
						a.co.낵(),
						true,
						0)
					{
						// Same two default-true booleans as the other presets that include them,
						// keeping the same sort positions.
						Text = loc.key(a.co.났()),
						SortIndex = 20,
					},
					new SettingItemBoolean(
						a.co.낡(),
						true,
						0)
					{
						Text = loc.key(a.co.낲()),
						SortIndex = 22,
					},
					new SettingItemSelectorLocalized(
						a.co.냐(),
						items.PeriodicallyItem,
						new List<SelectItem>
						{
							items.PeriodicallyItem,
							items.RealtimeItem,
						},
						0)
					{
						// Identical update-mode selector to the Basic preset: periodic by default,
						// realtime as the alternative.
						Text = loc._(a.co.냝(), null, a.co.낗()),
						SortIndex = 30,
					},
					new SettingItemSelectorLocalized(
						a.co.냜(),
						items.TradesStreamItem,
						new List<SelectItem>
						{
							items.TradesStreamItem,
							items.CandlesStreamItem,
						},
						0)
					{
						// Same trades-or-candles choice at SortIndex 90 as in Basic and Standard.
						Text = loc._(a.co.냻(), null, a.co.낗()),
						SortIndex = 90,
					},
				},
				0),
		};

		// This preset passes null for both the link list and the final argument.
		return Vendor.CreateDefaultConnectionInfo(
			typeof(BinanceVendor).Assembly,
			a.co.냠(),
			a.co.냇(),
			a.co.낔(),
			a.co.냠(),
			true,
			ConnectionState.Disconnected,
			connectionSettings,
			null,
			null);
	}

	/// <summary>
	/// The standard preset matches Basic except that all three connection options are offered and
	/// an extra boolean, default false, is added at SortIndex 170.
	/// </summary>
	private static ConnectionInfo CreateStandardConnectionInfo(ConnectionSelectItems items)
	{
		var connectionSettings = new List<SettingItem>
		{
			new SettingItemGroup(
				a.co.냧(),
				new List<SettingItem>
				{
					new SettingItemSelectorLocalized(
						a.co.냪(),
						items.ConnectionItems[1],
						items.ConnectionItems,
						0)
					{
						// As in Basic, no Relation is set on the connection selector.
						Text = loc._(a.co.냟(), null, a.co.낗()),
					},
				},
				0),
			new SettingItemGroup(
				a.co.넑(),
				new List<SettingItem>
				{
					new SettingItemBoolean(
						a.co.낵(),
						true,
						0)
					{
						// Unchanged from Basic: both booleans default to true.
						Text = loc.key(a.co.났()),
						SortIndex = 20,
					},
					new SettingItemBoolean(
						a.co.낡(),
						true,
						0)
					{
						Text = loc.key(a.co.낲()),
						SortIndex = 22,
					},
					new SettingItemSelector(
						a.co.낕(),
						a.co.낢(),
						new[] { a.co.낢(), a.co.낶(), a.co.낾(), a.co.낓() },
						0)
					{
						// Same four-option string selector as Basic, defaulting to its first
						// option.
						Text = loc._(a.co.낻(), null, a.co.낗()),
						SortIndex = 25,
					},
					new SettingItemSelectorLocalized(
						a.co.냐(),
						items.PeriodicallyItem,
						new List<SelectItem>
						{
							items.PeriodicallyItem,
							items.RealtimeItem,
						},
						0)
					{
						// Periodic stays the default update mode here.
						Text = loc._(a.co.냝(), null, a.co.낗()),
						SortIndex = 30,
					},
					new SettingItemSelectorLocalized(
						a.co.냜(),
						items.TradesStreamItem,
						new List<SelectItem>
						{
							items.TradesStreamItem,
							items.CandlesStreamItem,
						},
						0)
					{
						// The stream selector sits at SortIndex 90, before the extra boolean at
						// 170.
						Text = loc._(a.co.냻(), null, a.co.낗()),
						SortIndex = 90,
					},
					new SettingItemBoolean(
						a.co.냗(),
						false,
						0)
					{
						Text = loc._(a.co.냿(), null, a.co.낗()),
						SortIndex = 170,
					},
				},
				0),
		};

		// Registered with the same link as Basic; the fourth argument matches Basic's.
		return Vendor.CreateDefaultConnectionInfo(
			typeof(BinanceVendor).Assembly,
			a.co.냩(),
			a.co.냇(),
			a.co.넏(),
			a.co.냩(),
			true,
			ConnectionState.Disconnected,
			connectionSettings,
			new List<ConnectionInfoLink>
			{
				new ConnectionInfoLink { Text = a.co.냁(), URL = a.co.냱() },
			},
			null);
	}

	/// <summary>
	/// The trading preset drops the two leading booleans, the string selector and the stream
	/// selector. It adds the timer, trigger-price, open-interest and PnL options, several of them
	/// shown only under conditions set by relations.
	/// </summary>
	private static ConnectionInfo CreateTradingConnectionInfo(ConnectionSelectItems items)
	{
		var connectionSettings = new List<SettingItem>
		{
			new SettingItemGroup(
				a.co.냧(),
				new List<SettingItem>
				{
					new SettingItemSelectorLocalized(
						a.co.냪(),
						items.ConnectionItems[1],
						items.ConnectionItems,
						0)
					{
						// Unlike Basic and Standard, this selector carries
						// TradingConnectionRelation, so its enabled state follows the CONNECTION
						// choice.
						Text = loc._(a.co.냟(), null, a.co.낗()),
						Relation = items.TradingConnectionRelation,
					},
				},
				0),
			new SettingItemGroup(
				a.co.넑(),
				new List<SettingItem>
				{
					new SettingItemSelectorLocalized(
						a.co.냐(),
						items.ByTimerItem,
						new List<SelectItem>
						{
							items.ByTimerItem,
							items.PeriodicallyItem,
							items.RealtimeItem,
						},
						0)
					{
						// Defaults to ByTimerItem (value 2), which makes the interval setting
						// below visible from the start.
						Text = loc._(a.co.냝(), null, a.co.낗()),
						SortIndex = 30,
					},
					new SettingItemInteger(
						a.co.냃(),
						3,
						0)
					{
						Text = loc.key(a.co.냒()),
						Minimum = 1,
						Maximum = int.MaxValue,
						SortIndex = 35,
						Relation = new SettingItemRelationVisibility(
							a.co.냐(),
							items.ByTimerItem),
					},
					new SettingItemSelectorLocalized(
						a.co.넇(),
						items.SlTpTriggerPriceItems.First(),
						items.SlTpTriggerPriceItems,
						0)
					{
						Text = loc._(a.co.냾(), null, a.co.낗()),
						SortIndex = 40,
					},
					new SettingItemSelectorLocalized(
						a.co.낖(),
						items.OpenInterestModeItems[0],
						items.OpenInterestModeItems,
						0)
					{
						Text = loc._(a.co.넃(), null, a.co.낗()),
						SortIndex = 50,
					},
					new SettingItemSelectorLocalized(
						a.co.냔(),
						items.OpenInterestUpdatePeriodItems[1],
						items.OpenInterestUpdatePeriodItems,
						0)
					{
						Text = loc._(a.co.냦(), null, a.co.낗()),
						SortIndex = 60,
						Relation = new SettingItemRelationVisibility(
							a.co.낖(),
							items.OpenInterestModeItems[1],
							items.OpenInterestModeItems[2]),
					},
					new SettingItemBoolean(
						a.co.냳(),
						true,
						0)
					{
						Text = loc._(a.co.넋(), null, a.co.낗()),
						SortIndex = 70,
					},
					new SettingItemSelectorLocalized(
						a.co.냍(),
						items.PnlCalculationBasisItems[0],
						items.PnlCalculationBasisItems,
						0)
					{
						Text = loc._(a.co.냉(), null, a.co.낗()),
						SortIndex = 80,
						Relation = new SettingItemRelationVisibility(
							a.co.냳(),
							true),
					},
					new SettingItemSelectorLocalized(
						a.co.냰(),
						items.PnlCalculationFormulaItems[0],
						items.PnlCalculationFormulaItems,
						0)
					{
						Text = loc._(a.co.넆(), null, a.co.낗()),
						SortIndex = 85,
						Relation = new SettingItemRelationVisibility(
							a.co.냳(),
							true),
					},
					new SettingItemBoolean(
						a.co.냨(),
						true,
						0)
					{
						Text = loc._(a.co.냺(), null, a.co.낗()),
						SortIndex = 100,
					},
					new SettingItemBoolean(
						a.co.낳(),
						false,
						0)
					{
						Text = loc._(a.co.냈(), null, a.co.낗()),
						SortIndex = 210,
					},
				},
				0),
		};

		// Uses its own fourth argument, different from the Basic and Standard presets, and the
		// same link.
		return Vendor.CreateDefaultConnectionInfo(
			typeof(BinanceVendor).Assembly,
			a.co.낫(),
			a.co.냇(),
			a.co.넊(),
			a.co.낫(),
			true,
			ConnectionState.Disconnected,
			connectionSettings,
			new List<ConnectionInfoLink>
			{
				new ConnectionInfoLink { Text = a.co.냁(), URL = a.co.냱() },
			},
			null);
	}

	/// <summary>
	/// The full preset is the Trading preset plus the two leading booleans from Basic and the
	/// trades-or-candles stream selector, placed at SortIndex 110 instead of 90.
	/// </summary>
	private static ConnectionInfo CreateFullConnectionInfo(ConnectionSelectItems items)
	{
		var connectionSettings = new List<SettingItem>
		{
			new SettingItemGroup(
				a.co.냧(),
				new List<SettingItem>
				{
					new SettingItemSelectorLocalized(
						a.co.냪(),
						items.ConnectionItems[1],
						items.ConnectionItems,
						0)
					{
						// Like the Trading preset, the connection selector follows
						// TradingConnectionRelation.
						Text = loc._(a.co.냟(), null, a.co.낗()),
						Relation = items.TradingConnectionRelation,
					},
				},
				0),
			new SettingItemGroup(
				a.co.넑(),
				new List<SettingItem>
				{
					new SettingItemBoolean(
						a.co.낵(),
						true,
						0)
					{
						// The two default-true booleans keep SortIndex 20 and 22, so they appear
						// above the update-mode selector.
						Text = loc.key(a.co.났()),
						SortIndex = 20,
					},
					new SettingItemBoolean(
						a.co.낡(),
						true,
						0)
					{
						Text = loc.key(a.co.낲()),
						SortIndex = 22,
					},
					new SettingItemSelectorLocalized(
						a.co.냐(),
						items.ByTimerItem,
						new List<SelectItem>
						{
							items.ByTimerItem,
							items.PeriodicallyItem,
							items.RealtimeItem,
						},
						0)
					{
						// ByTimerItem is the default here too, keeping the interval setting
						// visible initially.
						Text = loc._(a.co.냝(), null, a.co.낗()),
						SortIndex = 30,
					},
					new SettingItemInteger(
						a.co.냃(),
						3,
						0)
					{
						Text = loc.key(a.co.냒()),
						Minimum = 1,
						Maximum = int.MaxValue,
						SortIndex = 35,
						Relation = new SettingItemRelationVisibility(
							a.co.냐(),
							items.ByTimerItem),
					},
					new SettingItemSelectorLocalized(
						a.co.넇(),
						items.SlTpTriggerPriceItems.First(),
						items.SlTpTriggerPriceItems,
						0)
					{
						Text = loc._(a.co.냾(), null, a.co.낗()),
						SortIndex = 40,
					},
					new SettingItemSelectorLocalized(
						a.co.낖(),
						items.OpenInterestModeItems[0],
						items.OpenInterestModeItems,
						0)
					{
						Text = loc._(a.co.넃(), null, a.co.낗()),
						SortIndex = 50,
					},
					new SettingItemSelectorLocalized(
						a.co.냔(),
						items.OpenInterestUpdatePeriodItems[1],
						items.OpenInterestUpdatePeriodItems,
						0)
					{
						Text = loc._(a.co.냦(), null, a.co.낗()),
						SortIndex = 60,
						Relation = new SettingItemRelationVisibility(
							a.co.낖(),
							items.OpenInterestModeItems[1],
							items.OpenInterestModeItems[2]),
					},
					new SettingItemBoolean(
						a.co.냳(),
						true,
						0)
					{
						Text = loc._(a.co.넋(), null, a.co.낗()),
						SortIndex = 70,
					},
					new SettingItemSelectorLocalized(
						a.co.냍(),
						items.PnlCalculationBasisItems[0],
						items.PnlCalculationBasisItems,
						0)
					{
						Text = loc._(a.co.냉(), null, a.co.낗()),
						SortIndex = 80,
						Relation = new SettingItemRelationVisibility(
							a.co.냳(),
							true),
					},
					new SettingItemSelectorLocalized(
						a.co.냰(),
						items.PnlCalculationFormulaItems[0],
						items.PnlCalculationFormulaItems,
						0)
					{
						Text = loc._(a.co.넆(), null, a.co.낗()),
						SortIndex = 85,
						Relation = new SettingItemRelationVisibility(
							a.co.냳(),
							true),
					},
					new SettingItemBoolean(
						a.co.냨(),
						true,
						0)
					{
						Text = loc._(a.co.냺(), null, a.co.낗()),
						SortIndex = 100,
					},
					new SettingItemSelectorLocalized(
						a.co.냜(),
						items.TradesStreamItem,
						new List<SelectItem>
						{
							items.TradesStreamItem,
							items.CandlesStreamItem,
						},
						0)
					{
						// SortIndex 110 places the stream choice after the boolean at 100 and
						// before the one at 210.
						Text = loc._(a.co.냻(), null, a.co.낗()),
						SortIndex = 110,
					},
					new SettingItemBoolean(
						a.co.낳(),
						false,
						0)
					{
						Text = loc._(a.co.냈(), null, a.co.낗()),
						SortIndex = 210,
					},
				},
				0),
		};

		// Registered with the same link as the other non-minimal presets.
		return Vendor.CreateDefaultConnectionInfo(
			typeof(BinanceVendor).Assembly,
			a.co.낛(),
			a.co.냇(),
			a.co.냫(),
			a.co.낛(),
			true,
			ConnectionState.Disconnected,
			connectionSettings,
			new List<ConnectionInfoLink>
			{
				new ConnectionInfoLink { Text = a.co.냁(), URL = a.co.냱() },
			},
			null);
	}

	/// <summary>
	/// Both limiters come from the connection bundle; Connect subscribes OnApiLimiterNotification
	/// to each, and Disconnect unsubscribes before anything else is torn down.
	/// </summary>
	private BinanceApiLimiter marketDataApiLimiter;
	private BinanceApiLimiter tradingApiLimiter;
	/// <summary>
	/// Taken from the market data client if it supports connectivity tests, otherwise from the
	/// trading client; stays null when neither does, and Ping then skips the round-trip test.
	/// </summary>
	private IBinanceTestConnectivityClient? testConnectivityClient;

	private 낙.VendorContext context;
	/// <summary>
	/// A snapshot of the registered sub-vendors taken after registration in Connect; Ping reads it
	/// to detect a disconnected sub-vendor.
	/// </summary>
	private BinanceVendorBase[] vendors;
	/// <summary>
	/// Its token is placed on the context in Connect, and Disconnect cancels it before the repeater
	/// and base vendor are torn down.
	/// </summary>
	private CancellationTokenSource? connectionCancellationSource;

	/// <summary>
	/// One instance is shared by every sub-vendor in the vendors array and disposed on Disconnect.
	/// </summary>
	private ActionRepeater? actionRepeater;
	private PingMeter pingMeter;


	/// <summary>
	/// Ignores vendorKey and returns the local id as the global id; GetSymbolVendorKey does the
	/// inverse identity mapping, so the two stay consistent only while both return their input
	/// unchanged.
	/// </summary>
	protected override string CreateGlobalId(
		string vendorKey,
		string localId)
	{
		return localId;
	}

	protected override string GetSymbolVendorKey(
		string globalSymbolId)
	{
		return globalSymbolId;
	}

	/// <summary>
	/// Runs once before the type is first used, so assembly resolution and the timestamp source are
	/// in place before any connection is created.
	/// </summary>
	static BinanceVendor()
	{
		AssemblyResolver.Initialize(typeof(Core).Assembly.Location);
		AssemblyResolver.Initialize(typeof(BinanceVendor).Assembly.Location);

		CompanyAssemblyResolver.Initialize(
			typeof(Core).Assembly,
			typeof(BinanceVendor).Assembly);

		// Request timestamps come from the platform's UTC clock converted to Unix milliseconds
		// rather than from DateTime directly.
		BinanceQueryParams.GetTimestampFunc =
					() => DateTimeExtensions.ToUnixMilliseconds(Core.Instance.TimeUtils.DateTimeUtcNow);
	}

	/// <summary>
	/// Returns a failure result without touching any state when no network interface is available,
	/// and also fails when the settings can't be parsed or the factory yields nothing. Otherwise
	/// the order matters: the context must be stored before the ping meter and cancellation token
	/// are set, and sub-vendors must be registered before the vendors snapshot and repeater
	/// assignment.
	/// </summary>
	public override ConnectionResult Connect(
		ConnectRequestParameters parameters)
	{
		if (!NetworkInterface.GetIsNetworkAvailable())
		{
			return ConnectionResult.CreateFail(
				loc._(a.co.넀(), null, a.co.낗()),
				null);
		}

		this.connectionCancellationSource = new CancellationTokenSource();

		// A null parse result short-circuits the factory call below and ends in the generic
		// failure result.
		var connectionParameters =
			CompanyApi.ParseConnectionSettings(
				parameters.ConnectionId,
				parameters.ConnectionSettings);

		var connectionSettings = connectionParameters == null
			? null
			: ConnectionComponentsFactory.Create(connectionParameters);

		if (connectionSettings == null)
		{
			return ConnectionResult.CreateFail(
				a.co.냹(),
				null);
		}

		// Both limiters share one handler, so a notification from either goes through the same
		// deal-ticket and logging logic.
		this.marketDataApiLimiter = connectionSettings.MarketDataApiLimiter;
		this.marketDataApiLimiter.Notification += this.OnApiLimiterNotification;

		this.tradingApiLimiter = connectionSettings.TradingApiLimiter;
		this.tradingApiLimiter.Notification += this.OnApiLimiterNotification;

		this.testConnectivityClient = connectionSettings.MarketDataApiClient as IBinanceTestConnectivityClient
					 ?? connectionSettings.TradingApiClient as IBinanceTestConnectivityClient;

		// The ping meter below reads VendorName from this context, so the assignment has to come
		// first.
		this.context = connectionSettings.Context;

		this.pingMeter = new PingMeter(this.context.VendorName, connectionSettings.ConnectionSettings.PingEndpoint);

		this.context.ConnectionCancellation = this.connectionCancellationSource?.Token ?? CancellationToken.None;

		// Each sub-vendor is registered only if the bundle provides it, so a connection can run
		// with any subset, for example market data without trading.
		if (connectionSettings.SymbolVendor != null)
		{
			this.RegisterSymbolVendor(connectionSettings.SymbolVendor);
		}

		if (connectionSettings.QuoteVendor != null)
		{
			this.RegisterQuoteVendor(connectionSettings.QuoteVendor);
		}

		if (connectionSettings.HistoryVendor != null)
		{
			this.RegisterHistoryVendor(connectionSettings.HistoryVendor);
		}

		if (connectionSettings.VolumeAnalysisVendor != null)
		{
			this.RegisterVolumeAnalysisVendor(connectionSettings.VolumeAnalysisVendor);
		}

		if (connectionSettings.TradingVendor != null)
		{
			this.RegisterTradingVendor(connectionSettings.TradingVendor);
		}

		// Only registered vendors that are BinanceVendorBase are kept; any other registered vendor
		// receives no repeater and is ignored by Ping.
		this.vendors = this.AllVendors.OfType<BinanceVendorBase>().ToArray();

		this.actionRepeater = new ActionRepeater();

		foreach (var vendor in this.vendors)
		{
			vendor.ActionRepeater = this.actionRepeater;
		}

		// base.Connect runs last, after all sub-vendors are registered and share the repeater.
		return base.Connect(parameters);
	}

	/// <summary>
	/// Unsubscribes first so no limiter notification reaches a half-torn-down vendor. It then
	/// cancels the connection token so work watching it stops, disposes the repeater, runs
	/// base.Disconnect, and disposes the context last so it is still available during
	/// base.Disconnect.
	/// </summary>
	public override void Disconnect()
	{
		if (this.marketDataApiLimiter != null)
		{
			this.marketDataApiLimiter.Notification -= this.OnApiLimiterNotification;
		}

		if (this.tradingApiLimiter != null)
		{
			this.tradingApiLimiter.Notification -= this.OnApiLimiterNotification;
		}

		this.connectionCancellationSource?.Cancel();

		this.actionRepeater?.Dispose();

		base.Disconnect();

		this.context?.Dispose();
	}

	/// <summary>
	/// Reports Disconnected as soon as any sub-vendor says it is disconnected. Otherwise it times a
	/// connectivity request, and an error from that request also yields Disconnected. Without a
	/// connectivity client it reports Connected with no round-trip time, and PingTime falls back to
	/// zero when no ping meter exists.
	/// </summary>
	public override PingResult Ping()
	{
		if (this.vendors.Any(vendor => vendor.Disconnected))
		{
			return PingResult.Disconnected();
		}

		var result = new PingResult
		{
			State = PingEnum.Disconnected,
		};

		if (this.testConnectivityClient != null)
		{
			var timer = Stopwatch.StartNew();

			// The request is made at RealTimeOrder priority with the connection token, and the
			// stopwatch spans the call plus the result extraction.
			낙.BinanceResponseExtensions.GetResult<object>(
				this.testConnectivityClient.TestConnectivityAsync(
					BinanceRequestPriority.RealTimeOrder,
					this.context.ConnectionCancellation),
				out var error);

			timer.Stop();

			if (error != null)
			{
				return result;
			}

			// RoundTripTime is only set after a successful request; PingTime is measured
			// separately by the ping meter.
			result.RoundTripTime = timer.Elapsed;
		}

		result.State = PingEnum.Connected;
		result.PingTime = this.pingMeter?.MeasurePing() ?? TimeSpan.Zero;

		return result;
	}

	/// <summary>
	/// A refuse deal ticket is shown for every Exceeded notification, and for Accepted ones only
	/// when they carry RealTimeOrder priority; for example an Accepted notification at any other
	/// priority is only logged. Every notification is logged at Trading level under the vendor
	/// name.
	/// </summary>
	private void OnApiLimiterNotification(object? sender, BinanceApiLimiterEventArgs e)
	{
		if (e.Type == BinanceApiLimiterNotificationType.Exceeded ||
			(e.Type == BinanceApiLimiterNotificationType.Accepted && e.Priority == BinanceRequestPriority.RealTimeOrder))
		{
			this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(a.co.넉(), e.Message));
		}

		Core.Instance.Loggers.Log(
			a.co.낥(),
			e.ToString(),
			LoggingLevel.Trading,
			this.context.VendorName);
	}

	/// <summary>
	/// Holds the shared select items for one GetVendorMetaData call; its properties are init-only,
	/// so the instances that presets and relations refer to can't be swapped afterward.
	/// </summary>
	private class ConnectionSelectItems
	{
		public SettingItemRelationEnability TradingConnectionRelation { get; init; }

		public List<SelectItem> SlTpTriggerPriceItems { get; init; }

		public List<SelectItem> OpenInterestModeItems { get; init; }

		public List<SelectItem> OpenInterestUpdatePeriodItems { get; init; }

		public List<SelectItem> PnlCalculationBasisItems { get; init; }

		public List<SelectItem> PnlCalculationFormulaItems { get; init; }

		public List<SelectItem> ConnectionItems { get; init; }

		public SelectItem ByTimerItem { get; init; }

		public SelectItem PeriodicallyItem { get; init; }

		public SelectItem RealtimeItem { get; init; }

		public SelectItem TradesStreamItem { get; init; }

		public SelectItem CandlesStreamItem { get; init; }

		public SelectItem ExternalServerItem { get; init; }
	}
}
