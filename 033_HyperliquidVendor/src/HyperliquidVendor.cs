/*
 * Acts as one platform vendor that picks, at connect time, either an info-only inner vendor or a
 * trading inner vendor from the selected connection radio option, and forwards almost every
 * platform call to it. The static constructor first checks the signatures of the platform core
 * assembly and of this assembly, and requires both to have the same product and version, ending
 * the process otherwise. GetVendorMetaData builds the default connection and the settings tree,
 * and Connect reads values back from that tree by group and item name. Messages raised by the
 * inner vendor are relayed through PushMessage from the moment Connect subscribes until Disconnect
 * unsubscribes.
 */
using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HyperliquidVendor
{
	public class HyperliquidVendor : Vendor
	{
		/// <summary>
		/// Set only by Connect, and only when the radio value matches one of the two modes; until
		/// then the forwarding members that use ?. return null.
		/// </summary>
		private Vendor currentVendor;

		/// <summary>
		/// Runs once before the type is first used, so a failed check ends the process before any
		/// connection object exists.
		/// </summary>
		static HyperliquidVendor()
		{
			Assembly assembly = typeof(Core).Assembly;
			낣.SignatureCheck.EnsureSigned(assembly.Location);
			Assembly assembly2 = typeof(HyperliquidVendor).Assembly;
			낣.SignatureCheck.EnsureSigned(assembly2.Location);
			낣.AssemblyIdentityCheck.EnsureSameProductAndVersion(assembly, assembly2);
		}

		public static VendorMetaData GetVendorMetaData()
		{
			return new VendorMetaData
			{
				VendorName = a.m.낙(),
				GetDefaultConnections = () => new List<ConnectionInfo>
				{
					CreateDefaultConnectionInfo(typeof(HyperliquidVendor).Assembly, a.m.낙(), a.m.낙(), a.m.낹(), a.m.낙(), true, (ConnectionState)2, null, new List<ConnectionInfoLink>
					{
						new ConnectionInfoLink
						{
							Text = a.m.내(),
							URL = a.m.낯()
						}
					}, null)
				},
				GetConnectionParameters = () =>
				{
					// Each option uses the same string as its name and value, and Connect compares
					// the selected value against these strings to choose the mode.
					SelectItem infoItem = new SelectItem(a.m.냮(), a.m.냮());
					SelectItem tradingItem = new SelectItem(a.m.냴(), a.m.냴());
					// Makes the user and secret fields editable only while the trading option is
					// selected in the CONNECTION radio.
					SettingItemRelationEnability tradingRelation = new SettingItemRelationEnability(CONNECTION, tradingItem);
					return new List<SettingItem>
					{
						new SettingItemGroup(a.m.냀(), new List<SettingItem>
						{
							new SettingItemRadioLocalized(CONNECTION, infoItem, new List<SelectItem>
							{
								infoItem,
								tradingItem
							}),
							new SettingItemString(a.m.냖(), string.Empty)
							{
								Text = loc.key(a.m.냖()),
								Relation = tradingRelation
							},
							new SettingItemPassword(a.m.냋(), new PasswordHolder(string.Empty, true, a.m.냘()))
							{
								Text = loc.key(a.m.낪()),
								Relation = tradingRelation
							}
						}),
						new SettingItemGroup(a.m.냼(), new List<SettingItem>
						{
							new SettingItemBoolean(a.m.넄(), true)
							{
								// Defaults to true, and Connect reads this boolean as the mainnet
								// flag, so leaving it untouched selects mainnet.
								Text = loc.key(a.m.낱())
							}
						})
					};
				}
			};
		}

		public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
			// Fails fast with a localized message when no network interface is up, before any
			// settings are read.
			if (!NetworkInterface.GetIsNetworkAvailable())
			{
				return ConnectionResult.CreateFail(loc._(a.m.낗(), null, a.m.냕()), null);
			}
			// A missing radio item, or a value that is not a SelectItem, ends in a failure result.
			if (!((connectRequestParameters.ConnectionSettings.GetItemByPath(a.m.냀(), Vendor.CONNECTION)?.Value as SelectItem) is SelectItem selectItem))
			{
				return ConnectionResult.CreateFail(loc._(a.m.냞(), null, a.m.냕()), null);
			}
			// Stays true when the group or the boolean item is absent, which matches the setting's
			// own default.
			bool isMainnet = true;
			if (connectRequestParameters.ConnectionSettings.GetItemByPath(a.m.냼(), a.m.넄()) is SettingItemBoolean settingItemBoolean)
			{
				isMainnet = (bool)settingItemBoolean.Value;
			}
			object value = selectItem.Value;
			if (value is string text)
			{
				if (!(text == a.m.냮()))
				{
					if (text == a.m.냴())
					{
						// text2 holds the user and text3 the secret, and each has its own failure
						// message if empty, checked before any client is built.
						string text2 = string.Empty;
						string text3 = string.Empty;
						SettingItem itemByPath = connectRequestParameters.ConnectionSettings.GetItemByPath(a.m.냀(), a.m.냖());
						if (itemByPath != null && itemByPath.Value != null)
						{
							text2 = itemByPath.Value.ToString();
						}
						if (string.IsNullOrEmpty(text2))
						{
							return ConnectionResult.CreateFail(loc._(a.m.냄(), null, a.m.냕()), null);
						}
						itemByPath = connectRequestParameters.ConnectionSettings.GetItemByPath(a.m.냀(), a.m.냋());
						if (itemByPath != null && itemByPath.Value != null)
						{
							// The secret item stores a PasswordHolder, so the plain text comes
							// from its Password property.
							text3 = ((PasswordHolder)itemByPath.Value).Password;
						}
						if (string.IsNullOrEmpty(text3))
						{
							return ConnectionResult.CreateFail(loc._(a.m.낟(), null, a.m.냕()), null);
						}
						// Trading mode passes the credentials and the network flag into settings
						// shared by the client and the vendor that wraps it.
						Trading.HyperliquidTradingClient o = new Trading.HyperliquidTradingClient(낣.HyperliquidConverter.CreateSettings(text2, text3, isMainnet));
						currentVendor = new Trading.HyperliquidTradingVendor(o);
					}
				}
				else
				{
					// Info mode needs only the network flag, with no credentials.
					낣.HyperliquidInfoClient o = new 낣.HyperliquidInfoClient(낣.HyperliquidConverter.CreateSettings(isMainnet));
					currentVendor = new 낣.HyperliquidInfoVendor(o);
				}
			}
			// Subscribing before the inner Connect means messages pushed while it connects are
			// already relayed.
			currentVendor.NewMessage += new EventHandler<VendorEventArgs>(Vendor_NewMessage);
			return currentVendor?.Connect(connectRequestParameters);
		}

		public override void OnConnected(CancellationToken token)
		{
			currentVendor?.OnConnected(token);
		}

		public override void Disconnect()
		{
			// currentVendor is kept after disconnecting, and a later Connect replaces it.
			if (currentVendor != null)
			{
				currentVendor.Disconnect();
				currentVendor.NewMessage -= new EventHandler<VendorEventArgs>(Vendor_NewMessage);
			}
			// Runs even when no inner vendor was ever created.
			base.Disconnect();
		}

		public override PingResult Ping()
		{
			return currentVendor?.Ping();
		}

		private void Vendor_NewMessage(object sender, VendorEventArgs e)
		{
			PushMessage(e.Message);
		}

		/// <summary>
		/// GetRules, GetAccounts and GetCryptoAssetBalances call the inner vendor directly, so they
		/// need Connect to have set it first.
		/// </summary>
		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			return currentVendor.GetRules(token);
		}

		public override IList<MessageAccount> GetAccounts(CancellationToken token)
		{
			return currentVendor.GetAccounts(token);
		}

		public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
		{
			return currentVendor.GetCryptoAssetBalances(token);
		}

		public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
		{
			return currentVendor?.GetAllowedOrderTypes(token);
		}

		public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
		{
			return currentVendor?.GetPendingOrders(token);
		}

		public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
		{
			return currentVendor?.GetPositions(token);
		}

		public override PnL CalculatePnL(PnLRequestParameters parameters)
		{
			return currentVendor?.CalculatePnL(parameters);
		}

		public override IList<MessageSymbol> GetSymbols(CancellationToken token)
		{
			return currentVendor?.GetSymbols(token);
		}

		public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
		{
			return currentVendor?.GetSymbolTypes(token);
		}

		public override IList<MessageAsset> GetAssets(CancellationToken token)
		{
			return currentVendor?.GetAssets(token);
		}

		public override IList<MessageExchange> GetExchanges(CancellationToken token)
		{
			return currentVendor?.GetExchanges(token);
		}

		/// <summary>
		/// Tells the platform that the symbol list is fixed rather than open-ended.
		/// </summary>
		public override bool AllowNonFixedList => false;

		public override IList<MessageSymbolInfo> SearchSymbols(TradingPlatform.BusinessLayer.SearchSymbolsRequestParameters requestParameters)
		{
			return currentVendor?.SearchSymbols(requestParameters);
		}

		public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
		{
			return currentVendor?.GetHistoryMetadata(cancelationToken);
		}

		public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
		{
			return currentVendor?.LoadHistory(requestParameters);
		}

		public override TradingOperationResult PlaceOrder(TradingPlatform.BusinessLayer.PlaceOrderRequestParameters parameters)
		{
			return currentVendor?.PlaceOrder(parameters);
		}

		public override TradingOperationResult ModifyOrder(TradingPlatform.BusinessLayer.ModifyOrderRequestParameters parameters)
		{
			return currentVendor?.ModifyOrder(parameters);
		}

		public override TradingOperationResult CancelOrder(TradingPlatform.BusinessLayer.CancelOrderRequestParameters parameters)
		{
			return currentVendor?.CancelOrder(parameters);
		}

		public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
		{
			return currentVendor?.ClosePosition(parameters);
		}

		public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			currentVendor?.SubscribeSymbol(parameters);
		}

		public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			currentVendor?.UnSubscribeSymbol(parameters);
		}

		public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
		{
			return currentVendor?.GetOrdersHistory(parameters);
		}

		public override TradesHistoryMetadata GetTradesMetadata()
		{
			return currentVendor?.GetTradesMetadata();
		}

		public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
		{
			return currentVendor?.GetTrades(parameters);
		}
	}
}
