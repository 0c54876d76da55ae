/*
 * Exposes the exchange to the trading platform as a vendor. GetVendorMetaData describes the
 * connection settings, and Connect reads those settings to build either public market-data clients
 * (live choice) or key-authenticated trading clients (simulate choice), each wrapped in a
 * composite vendor. The outer vendor keeps that composite in one field, forwards nearly every
 * platform call to it, and relays its NewMessage events through PushMessage.
 * TradingCompositeVendor supplies fixed order types, rules and one account. It merges per-client
 * lists and routes symbol-specific trading calls to the client that owns the symbol id, so Connect
 * must run before the forwarded calls return data.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using CryptoComVendor.Protocol;
using CryptoComVendor.Protocol.V2;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace CryptoComVendor
{
	using Core = TradingPlatform.BusinessLayer.Core;
	/// <summary>
	/// Platform-facing vendor that holds no exchange logic itself; each override after Connect
	/// delegates to the composite stored in protocol.
	/// </summary>
	public class CryptoComVendor : Vendor
	{
		/// <summary>
		/// Set only by Connect, to a CompositeVendor or a TradingCompositeVendor. Most overrides
		/// use ?. and return null before that, but GetRules, GetAccounts and GetCryptoAssetBalances
		/// dereference it directly and throw NullReferenceException if called first.
		/// </summary>
		private Vendor protocol;

		/// <summary>
		/// Runs once before the type is first used, so the platform core assembly and this assembly
		/// are registered for loading and type resolution before any metadata or instance is
		/// created.
		/// </summary>
		static CryptoComVendor()
		{
			AssemblyLoader.Register(typeof(Core).Assembly.Location);
			AssemblyLoader.Register(typeof(CryptoComVendor).Assembly.Location);
			TypeResolver.Initialize(typeof(Core).Assembly, typeof(CryptoComVendor).Assembly);
		}

		#region Vendor registration

		/// <summary>
		/// Supplies the platform with one default connection entry in wizard state and with the
		/// settings tree that Connect later reads back by the same group and item names.
		/// </summary>
		public static VendorMetaData GetVendorMetaData()
		{
			return new VendorMetaData
			{
				VendorName = VendorStrings.VendorName(),
				GetDefaultConnections = () => new List<ConnectionInfo>()
				{
					CreateDefaultConnectionInfo(
						typeof(CryptoComVendor).Assembly,
						VendorStrings.VendorName(),
						VendorStrings.VendorName(),
						VendorStrings.ConnectionLogo(),
						wizardSupport: true,
						state: ConnectionState.Wizard,
						connectionLinks: new List<ConnectionInfoLink> { new ConnectionInfoLink{ Text = VendorStrings.LinkText(), URL = VendorStrings.LinkUrl() } }
						)
				},
				GetConnectionParameters = () =>
				{
					SelectItem live = new SelectItem(VendorStrings.LiveEnvironment(), VendorStrings.LiveEnvironment());
					SelectItem sim = new SelectItem(VendorStrings.SimulateEnvironment(), VendorStrings.SimulateEnvironment());
					// Ties the API key and secret fields to the CONNECTION radio so they are
					// enabled only while the simulate item is selected; the live choice connects
					// without credentials.
					SettingItemRelationEnability ownSettings = new SettingItemRelationEnability(CONNECTION, sim);

					SettingItemSeparatorGroup productionSeparatorGroup = new SettingItemSeparatorGroup(VendorStrings.SpotExchange(), 100);
					SettingItemSeparatorGroup derivativeSeparatorGroup = new SettingItemSeparatorGroup(VendorStrings.DerivativeExchange(), 200);

					// Two groups: authentication (environment radio, API key, secret) and exchange
					// (two on/off switches, both defaulting to on). Connect looks up each item by
					// group name plus item name, so renaming either side breaks the lookup.
					List<SettingItem> parameters = new List<SettingItem>()
					{
						new SettingItemGroup(VendorStrings.AuthenticationGroup(), new List<SettingItem>()
						{
							new SettingItemRadioLocalized(CONNECTION, live, new List<SelectItem>() { live, sim }),
							new SettingItemString(VendorStrings.ApiKeySetting(), string.Empty)
							{
								 Text = loc.key(VendorStrings.ApiKeyText()),
								 Relation = ownSettings
							},
							new SettingItemPassword(VendorStrings.SecretKeySetting(), new PasswordHolder(VendorStrings.DefaultSecret(), true, VendorStrings.DefaultSecret()))
							{
								 Text = loc.key(VendorStrings.SecretKeyText()),
								 Relation = ownSettings
							}
						}),
						new SettingItemGroup(VendorStrings.ExchangeGroup(), new List<SettingItem>()
						{
							new SettingItemBooleanSwitcher(VendorStrings.SpotExchange(), true)
							{
								SeparatorGroup = productionSeparatorGroup,
								Text = loc._(VendorStrings.ConnectText(), null, VendorStrings.LocalizationGroup())
							},
							new SettingItemBooleanSwitcher(VendorStrings.DerivativeExchange(), true)
							{
								SeparatorGroup = derivativeSeparatorGroup,
								Text = loc._(VendorStrings.ConnectText(), null, VendorStrings.LocalizationGroup())
							},
						})
					};

					return parameters;
				},
			};
		}

		#endregion

		#region Connection

		/// <summary>
		/// Validates network and settings, builds the client list for the chosen environment, wraps
		/// it in a composite, subscribes to its messages and then forwards the connect request to
		/// it. Each failure returns early with a localized message, before protocol is replaced.
		/// </summary>
		override public ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
			if (!NetworkInterface.GetIsNetworkAvailable())
				return ConnectionResult.CreateFail(loc._(VendorStrings.NetworkUnavailableMessage(), null, VendorStrings.LocalizationGroup()));

			SettingItem connectionSetting = connectRequestParameters.ConnectionSettings.GetItemByPath(VendorStrings.AuthenticationGroup(), CONNECTION);
			// The pattern both rejects a missing setting and casts the value, so environment is
			// only in scope as a non-null SelectItem.
			if (!(connectionSetting?.Value is SelectItem environment))
				return ConnectionResult.CreateFail(loc._(VendorStrings.ConnectionNotSelectedMessage(), null, VendorStrings.LocalizationGroup()));

			// A missing switch counts as enabled; a present one is cast straight to bool, so a
			// value of any other type throws InvalidCastException.
			bool spot = true;
			SettingItem settings = connectRequestParameters.ConnectionSettings.GetItemByPath(VendorStrings.ExchangeGroup(), VendorStrings.SpotExchange());
			if (settings != null)
				spot = (bool)settings.Value;

			bool derivative = true;
			settings = connectRequestParameters.ConnectionSettings.GetItemByPath(VendorStrings.ExchangeGroup(), VendorStrings.DerivativeExchange());
			if (settings != null)
				derivative = (bool)settings.Value;

			bool isLive = false;

			// With both switches off no client would be created, so this fails before the
			// environment switch instead of building an empty composite.
			if (!derivative && !spot)
				return ConnectionResult.CreateFail(loc._(VendorStrings.NoExchangeSelectedMessage(), null, VendorStrings.LocalizationGroup()));

			// Matches on the SelectItem's string value against the same localized names used to
			// build the radio, so the two must produce identical text.
			switch (environment.Value as string)
			{
				case string environmentName when environmentName == VendorStrings.LiveEnvironment():
					List<IInterpreter> clientSettings = new List<IInterpreter>();
					if (spot)
					{
						// Market-data clients use only the public APIs and production settings; no
						// credentials are read on this path.
						SpotMarketDataClient spotClient = new SpotMarketDataClient(new SpotPublicApi(ApiSettings.ProductionSpotClientSettings), isLive);
						clientSettings.Add(spotClient);
					}

					if (derivative)
					{
						DerivativeMarketDataClient derivativeClient = new DerivativeMarketDataClient(new DerivativePublicApi(ApiSettings.ProductionDerivativeClientSettings));
						clientSettings.Add(derivativeClient);
					}
					protocol = new CompositeVendor(clientSettings.ToArray());

					break;
				// Trading path: both keys are required. For example, an empty API key returns the
				// empty-key failure before the secret is even read.
				case string environmentName when environmentName == VendorStrings.SimulateEnvironment():
					List<IInterpreter> simulateClientSettings = new List<IInterpreter>();

					SettingItem userNameItem;
					string apiKey = string.Empty;
					string privateKey = string.Empty;
					userNameItem = connectRequestParameters.ConnectionSettings.GetItemByPath(VendorStrings.AuthenticationGroup(), VendorStrings.ApiKeySetting());
					if (userNameItem != null && userNameItem.Value != null)
					{
						apiKey = userNameItem.Value.ToString();
					}
					if (string.IsNullOrEmpty(apiKey))
						return ConnectionResult.CreateFail(loc._(VendorStrings.EmptyApiKeyMessage(), null, VendorStrings.LocalizationGroup()));
					userNameItem = connectRequestParameters.ConnectionSettings.GetItemByPath(VendorStrings.AuthenticationGroup(), VendorStrings.SecretKeySetting());
					if (userNameItem != null && userNameItem.Value != null)
					{
						// The as-cast and ?. chain yield null when the value is not a
						// PasswordHolder or has no password; IsNullOrEmpty below treats that the
						// same as an empty secret.
						privateKey = (userNameItem.Value as PasswordHolder)?.Password?.ToString();
					}
					if (string.IsNullOrEmpty(privateKey))
						return ConnectionResult.CreateFail(loc._(VendorStrings.EmptySecretKeyMessage(), null, VendorStrings.LocalizationGroup()));

					if (spot)
					{
						SpotTradingClient Setting = new SpotTradingClient(new SpotPrivateApi(apiKey, privateKey, ApiSettings.ProductionSpotClientSettings), isLive);
						simulateClientSettings.Add(Setting);
					}

					if (derivative)
					{
						DerivativeTradingClient settingDerivative = new DerivativeTradingClient(new DerivativePrivateApi(apiKey, privateKey, ApiSettings.ProductionDerivativeClientSettings));
						simulateClientSettings.Add(settingDerivative);
					}

					// TradingCompositeVendor, unlike the plain composite used for live, adds
					// accounts, balances, order routing and fixed rules on top of the same
					// clients.
					protocol = new TradingCompositeVendor(simulateClientSettings.ToArray());

					break;
				default:
					return ConnectionResult.CreateFail(loc._(VendorStrings.NoExchangeSelectedMessage(), null, VendorStrings.LocalizationGroup()));
			}

			// Subscribing before Connect lets messages raised while connecting reach PushMessage.
			// Every case that falls through to here has assigned protocol, so the plain
			// dereference cannot hit null.
			protocol.NewMessage += protocol_NewMessage;
			return protocol?.Connect(connectRequestParameters);
		}

		override public void OnConnected(CancellationToken token)
		{
			protocol?.OnConnected(token);
		}

		/// <summary>
		/// Disconnects the composite before detaching the handler, so messages raised during its
		/// shutdown are still relayed. protocol stays assigned afterwards, so forwarded calls still
		/// reach the disconnected composite.
		/// </summary>
		override public void Disconnect()
		{
			if (protocol != null)
			{
				protocol.Disconnect();
				protocol.NewMessage -= protocol_NewMessage;
			}

			base.Disconnect();
		}

		override public PingResult Ping()
		{
			return protocol?.Ping();
		}

		#endregion

		#region Market data

		/// <summary>
		/// Bridges the composite's events into this vendor's own message stream.
		/// </summary>
		private void protocol_NewMessage(object sender, VendorEventArgs e)
		{
			PushMessage(e.Message);
		}

		override public IList<MessageRule> GetRules(CancellationToken token)
		{
			return protocol.GetRules(token);
		}

		override public IList<MessageAccount> GetAccounts(CancellationToken token)
		{
			return protocol.GetAccounts(token);
		}

		override public IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
		{
			return protocol.GetCryptoAssetBalances(token);
		}

		override public IList<MessageSymbol> GetSymbols(CancellationToken token)
		{
			return protocol?.GetSymbols(token);
		}

		override public MessageSymbolTypes GetSymbolTypes(CancellationToken token)
		{
			return protocol?.GetSymbolTypes(token);
		}

		override public IList<MessageAsset> GetAssets(CancellationToken token)
		{
			return protocol?.GetAssets(token);
		}

		override public IList<MessageExchange> GetExchanges(CancellationToken token)
		{
			return protocol?.GetExchanges(token);
		}

		/// <summary>
		/// False until a composite exists, and otherwise whatever the composite reports.
		/// </summary>
		override public bool AllowNonFixedList => protocol?.AllowNonFixedList ?? false;

		override public IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
		{
			return protocol?.GetFutureContracts(requestParameters);
		}

		override public MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
		{
			return protocol?.GetNonFixedSymbol(requestParameters);
		}

		override public IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
		{
			return protocol?.SearchSymbols(requestParameters);
		}

		override public IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
		{
			return protocol?.GetStrikes(requestParameters);
		}

		override public IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
		{
			return protocol?.GetOptionSeries(requestParameters);
		}

		#endregion

		#region Trading

		override public IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
		{
			return protocol?.GetAllowedOrderTypes(token);
		}

		protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account)
		{
			// Returns null when protocol is null or does not implement IBalanceCalculatorFactory.
			return (protocol as IBalanceCalculatorFactory)?.CreateBalanceCalculator(symbol, account);
		}

		override public IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
		{
			return protocol?.GetPendingOrders(token);
		}

		override public IList<MessageOpenPosition> GetPositions(CancellationToken token)
		{
			return protocol?.GetPositions(token);
		}

		override public PnL CalculatePnL(PnLRequestParameters parameters)
		{
			return protocol?.CalculatePnL(parameters);
		}

		override public TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
		{
			return protocol?.PlaceOrder(parameters);
		}

		override public TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
		{
			return protocol?.ModifyOrder(parameters);
		}

		override public TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
		{
			return protocol?.CancelOrder(parameters);
		}

		override public TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
		{
			return protocol?.ClosePosition(parameters);
		}

		#endregion

		#region Quotes

		override public void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			protocol?.SubscribeSymbol(parameters);
		}

		override public void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			protocol?.UnSubscribeSymbol(parameters);
		}

		#endregion

		#region Hisory

		override public HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
		{
			return protocol?.GetHistoryMetadata(cancelationToken);
		}

		override public IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
		{
			return protocol?.LoadHistory(requestParameters);
		}

		#endregion

		#region Reports

		override public IList<MessageReportType> GetReportsMetaData(CancellationToken token)
		{
			return protocol?.GetReportsMetaData(token);
		}

		override public Report GenerateReport(ReportRequestParameters reportRequestParameters)
		{
			return protocol?.GenerateReport(reportRequestParameters);
		}

		#endregion

		#region Trades

		override public TradesHistoryMetadata GetTradesMetadata()
		{
			return protocol?.GetTradesMetadata();
		}

		override public IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
		{
			return protocol?.GetTrades(parameters);
		}

		#endregion

		#region Order history
		override public IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
		{
			return protocol?.GetOrdersHistory(parameters);
		}

		#endregion
	}
}
namespace CryptoComVendor.Protocol.V2
{
	/// <summary>
	/// Composite used for the simulate environment. It answers account, rules, order-type and
	/// trade-metadata queries itself, concatenates list queries across all clients in client order,
	/// and dispatches per-symbol operations via TryGetClient.
	/// </summary>
	internal class TradingCompositeVendor : CompositeVendor, IExchangeVendor, IMarginTradingVendor
	{
		private bool supportMarginTrading;

		public bool SupportMarginTrading
		{
			get { return supportMarginTrading; }
			private set { supportMarginTrading = value; }
		}

		/// <summary>
		/// The clients are handed to the base composite, whose clients list and TryGetClient lookup
		/// the methods below rely on.
		/// </summary>
		public TradingCompositeVendor(params IInterpreter[] vendors)
			: base(vendors)
		{
		}

		/// <summary>
		/// The exchange's order types (GTC, IOC and FOK, the ones the trading vendor converts); they read this
		/// vendor's margin support, and the limit ones offer the post-only option the trading vendor sends.
		/// </summary>
		public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
		{
			TimeInForce[] tifs = { TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK };
			return new List<OrderType>
			{
				new 넌.CryptoComMarketOrderType(this, tifs),
				new 넌.CryptoComLimitOrderType(this, tifs),
				new 넌.CryptoComStopOrderType(this, tifs),
				new 넌.CryptoComStopLimitOrderType(this, tifs)
			};
		}

		/// <summary>
		/// The fixed rules come first and each client's own rules are appended after them in client
		/// order; nothing removes entries that share a name.
		/// </summary>
		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			List<MessageRule> allMessageRules = new List<MessageRule>()
			{
				new MessageRule{ Name = VendorStrings.RuleCancelByInstrument(), Value = true },
				new MessageRule{ Name = VendorStrings.RuleCancelReplace(), Value = false},
				new MessageRule{ Name = VendorStrings.RuleAllowOrderCancel(), Value = false},
				new MessageRule{ Name = VendorStrings.RuleOrderType(), OrderTypeId = VendorStrings.ConditionalOrderTypeId1(), Value = false},
				new MessageRule{ Name = VendorStrings.RuleOrderType(), OrderTypeId = VendorStrings.ConditionalOrderTypeId2(), Value = false},
				new MessageRule{ Name = VendorStrings.RuleOrderType(), OrderTypeId = VendorStrings.ConditionalOrderTypeId3(), Value = false},
				new MessageRule{ Name = VendorStrings.RuleOrderType(), OrderTypeId = VendorStrings.ConditionalOrderTypeId4(), Value = false},
				new MessageRule{ Name = VendorStrings.RuleConditionalTriggerLimit(), Value = false}
			};

			foreach (var client in clients)
				allMessageRules.AddRange(client.GetRules(token));

			return allMessageRules;
		}

		/// <summary>
		/// Reports exactly one account, whatever the number of clients, built from fixed names with
		/// netting mode.
		/// </summary>
		public override IList<MessageAccount> GetAccounts(CancellationToken token)
		{
			return new List<MessageAccount>()
			{
				(MessageAccount)CreateCryptoAccount()
			};
		}

		/// <summary>
		/// Lists from every client are concatenated without merging, so an asset reported by two
		/// clients appears twice.
		/// </summary>
		public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
		{
			List<MessageCryptoAssetBalances> balances = new List<MessageCryptoAssetBalances>();

			foreach (IInterpreter client in clients)
				balances.AddRange(client.GetCryptoAssetBalances(token));

			return balances;
		}

		public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
		{
			List<MessageOpenOrder> openOrders = new List<MessageOpenOrder>();

			foreach (IInterpreter client in clients)
				openOrders.AddRange(client.GetPendingOrders(token));

			return openOrders;
		}

		public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
		{
			List<MessageOpenPosition> positions = new List<MessageOpenPosition>();

			foreach (IInterpreter client in clients)
				positions.AddRange(client.GetPositions(token));

			return positions;
		}

		#region Trading

		/// <summary>
		/// Uses the client that owns the symbol id; an unknown symbol falls back to the base
		/// composite's calculation instead of returning an error.
		/// </summary>
		public override PnL CalculatePnL(PnLRequestParameters parameters)
		{
			if (TryGetClient(parameters.Symbol.Id, out IInterpreter interpreter))
			{
				return interpreter.CalculatePnL(parameters);
			}

			return base.CalculatePnL(parameters);

		}

		/// <summary>
		/// Unlike CalculatePnL, an unknown symbol yields an error result whose text is the fixed
		/// message with the symbol id appended.
		/// </summary>
		public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
		{
			if (TryGetClient(parameters.SymbolId, out IInterpreter interpreter))
			{
				return interpreter.PlaceOrder(parameters);
			}

			return TradingOperationResult.CreateError(parameters.RequestId, VendorStrings.PlaceOrderSymbolNotFound() + parameters.SymbolId);
		}

		public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
		{
			if (TryGetClient(parameters.Order.Symbol.Id, out IInterpreter interpreter))
			{
				return interpreter.CancelOrder(parameters);
			}

			return TradingOperationResult.CreateError(parameters.RequestId, VendorStrings.CancelOrderSymbolNotFound() + parameters.Order.Symbol.Id);
		}

		public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
		{
			if (TryGetClient(parameters.Position.Symbol.Id, out IInterpreter interpreter))
			{
				return interpreter.ClosePosition(parameters);
			}

			return TradingOperationResult.CreateError(parameters.RequestId, VendorStrings.ClosePositionSymbolNotFound() + parameters.Position.Symbol.Id);
		}
		#endregion

		private MessageCryptoAccount CreateCryptoAccount()
		{
			return new MessageCryptoAccount()
			{
				AccountId = VendorStrings.AccountName(),
				AccountName = VendorStrings.AccountName(),
				NettingType = NettingType.Netting,
				AssetId = VendorStrings.AccountAsset()
			};
		}
		/// <summary>
		/// Ignores the symbol and account and returns a new calculator bound to this vendor on each
		/// call.
		/// </summary>
		protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account)
		{
			return new 냶.CryptoComBalanceCalculator(this);
		}

		#region Trades

		/// <summary>
		/// Marks trade history as storable locally by the platform.
		/// </summary>
		public override TradesHistoryMetadata GetTradesMetadata()
		{
			return new TradesHistoryMetadata()
			{
				AllowLocalStorage = true,
			};
		}

		/// <summary>
		/// Each client is given an equal slice of a 0–100 range as its two extra arguments. With
		/// two clients the step is 50, giving 0–50 and 50–100; with three it is 33, giving 0–33,
		/// 33–66 and 66–99.
		/// </summary>
		override public IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
		{
			List<MessageTrade> trade_list = new List<MessageTrade>();
			for (int i = 0; i < clients.Count; i++)
			{
				// Integer division; with no clients the loop body never runs, so this division is
				// never reached with a zero divisor.
				int step = 100 / clients.Count;
				trade_list.AddRange(clients[i].GetTrades(parameters, i * step, i * step + step));
			}

			return trade_list;
		}
		#endregion

		#region OrderHistory

		/// <summary>
		/// Same slicing as GetTrades: client i receives i*step to i*step+step, where step is 100
		/// divided by the client count.
		/// </summary>
		public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
		{
			List<MessageOrderHistory> order_history_list = new List<MessageOrderHistory>();
			for (int i = 0; i < clients.Count; i++)
			{
				int step = 100 / clients.Count;
				order_history_list.AddRange(clients[i].GetOrdersHistory(parameters, i * step, i * step + step));
			}

			return order_history_list;
		}

		#endregion

		/// <summary>
		/// Returns null both when no client owns the symbol id and when the owning client is not an
		/// ExchangeClient.
		/// </summary>
		public ExchangeClient GetClient(ExchangeSymbol symbol)
		{
			if (TryGetClient(symbol.Id, out IInterpreter client))
				return client as ExchangeClient;

			return null;
		}

		/// <summary>
		/// The same string serves both as the routing key for TryGetClient and as the lookup key
		/// passed to the client's GetSymbol.
		/// </summary>
		public ExchangeSymbol GetExchangeSymbol(string symbol)
		{
			if (TryGetClient(symbol, out IInterpreter client))
			{
				return client.GetSymbol(symbol);
			}
			return null;
		}
	}
}
