/*
 * Emulates a trading server on top of the platform's Vendor contract. Connect sets up trade and
 * order-history storage in a per-connection folder, and snapshot data in dataSource answers the
 * metadata requests for assets, accounts, rules, symbols and sessions. Trading requests are
 * checked and queued into one OrderMatchingEngine per symbol, while position keepers per symbol
 * and account and info calculators per account are created on demand and report back through
 * PushMessage. Derived classes feed market data through PushNewDom, which first applies queued
 * deposits and withdrawals, then updates that symbol's position keepers and its engine. Connect
 * must precede OnConnected, which starts the save tasks that Disconnect cancels.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.UserTradesLocalStorage;
using TradingPlatform.BusinessLayer.Utils.Storage;
using TradingEmulator.AccountInfo;
using TradingEmulator.CrosssRates;
using TradingEmulator.EmulatorApi;

namespace TradingEmulator
{
	/// <summary>
	/// Implements both interfaces so that this instance can be handed to each OrderMatchingEngine
	/// it creates; the constructor receives it twice, and engines use it to look up position
	/// keepers and read the emulator's clock.
	/// </summary>
	public abstract class TradeServerEmulatorVendorBase : Vendor, OrderMatching.IPositionKeeperProvider, TradingEmulator.Common.ICurrentTimeProvider
	{
		/// <summary>
		/// Last quote per symbol id. In this class it is only read, by CalculatePnL, to supply a
		/// close price when the request has none.
		/// </summary>
		protected readonly ConcurrentDictionary<string, Quote> lastQuote;
		/// <summary>
		/// One matching engine per symbol id, created by the first PlaceOrder or OCA group on that
		/// symbol. Cancel, close, modify and OCO-link requests fail when no engine exists yet for
		/// the symbol.
		/// </summary>
		private protected readonly ConcurrentDictionary<string, OrderMatching.OrderMatchingEngine> orderHolders = new ConcurrentDictionary<string, OrderMatching.OrderMatchingEngine>();
		/// <summary>
		/// Position keepers keyed by Key(symbolId, accountId). Together with the two maps below it
		/// indexes the same keeper objects; every creation path adds a new keeper to all three.
		/// </summary>
		private readonly ConcurrentDictionary<string, PositionKeeping.PositionKeeper> positionHolders = new ConcurrentDictionary<string, PositionKeeping.PositionKeeper>();
		/// <summary>
		/// The same keepers grouped by account id, walked by OnAccountStopOut.
		/// </summary>
		private readonly ConcurrentDictionary<string, List<PositionKeeping.PositionKeeper>> accountPositionHolders = new ConcurrentDictionary<string, List<PositionKeeping.PositionKeeper>>();
		/// <summary>
		/// The same keepers grouped by symbol id and then by account id, walked by PushNewDom for
		/// every market update of that symbol.
		/// </summary>
		private protected readonly ConcurrentDictionary<string, ConcurrentDictionary<string, PositionKeeping.PositionKeeper>> symbolPositionHolders = new ConcurrentDictionary<string, ConcurrentDictionary<string, PositionKeeping.PositionKeeper>>();

		/// <summary>
		/// Subscription sets keyed by symbol id. In this class only the Level2 set is read, by
		/// OnNewQuote, to decide whether Level2 and DOM quotes are pushed.
		/// </summary>
		protected readonly HashSet<string> subscribedLevel1Symbols = new HashSet<string>();
		protected readonly HashSet<string> subscribedLevel2Symbols = new HashSet<string>();
		protected readonly HashSet<string> subscribedLevelLastSymbols = new HashSet<string>();
		protected readonly HashSet<string> subscribedMarkSymbols = new HashSet<string>();

		/// <summary>
		/// Source of every symbol, account, asset, session and balance that this vendor reports and
		/// validates against.
		/// </summary>
		protected readonly SnapshotWrapper dataSource = new SnapshotWrapper();
		/// <summary>
		/// Account info calculators keyed by account id, filled by GetAccounts and shared with
		/// every matching engine. Balance requests and unrealized PnL updates are dropped or
		/// refused for accounts that have no entry here.
		/// </summary>
		protected readonly ConcurrentDictionary<string, AccountInfoCalculatorBase> AccountInfoCalculatorsCache = new ConcurrentDictionary<string, AccountInfoCalculatorBase>();
		/// <summary>
		/// Never assigned in this class. GetAssets checks it for null, and it is passed into each
		/// CalculatorA.
		/// </summary>
		protected CrossRatesHolder crossRatesHolder;
		/// <summary>
		/// Fee calculators keyed by symbol id, filled through CreateFeeCalculator. A symbol without
		/// an entry gets no fee info in GetSymbols, a zero fee in CalculatePnL and a null fee
		/// calculator in its position keepers.
		/// </summary>
		private readonly ConcurrentDictionary<string, FeeCalculator> feeCalculators = new ConcurrentDictionary<string, FeeCalculator>();
		private string pathToTempFolder;

		/// <summary>
		/// Created in Connect. Holds trades that have not yet been written to tradesStorage, so
		/// that history queries can merge them in.
		/// </summary>
		protected TradeSaveManager tradesCache;
		private UsersTradesStorage tradesStorage;
		protected OrderHistorySaveManager ordersHistoryCache;
		private OrdersHistoryStorage ordersHistoryStorage;
		/// <summary>
		/// Created in OnConnected, and its token drives both save tasks. Disconnect cancels and
		/// disposes it.
		/// </summary>
		private CancellationTokenSource savingCancellation;
		/// <summary>
		/// Filled by the Deposit and Withdraw UI handlers. It is drained only when the next DOM
		/// update arrives through PushNewDom, so a balance change takes effect with market data and
		/// not at the moment of the click.
		/// </summary>
		private readonly ConcurrentQueue<PositionKeeping.BalanceRequest> balanceRequests = new ConcurrentQueue<PositionKeeping.BalanceRequest>();

		protected abstract string VendorName { get; }
		protected abstract void SendLevel1(Quote quote);
		protected abstract void SendLast(Last last);
		/// <summary>
		/// When true, Last subscriptions are accepted only for symbols whose volume type is Volume
		/// (see SubscribeSymbol).
		/// </summary>
		protected virtual bool UseRandomQuoteGenerator => false;
		protected virtual bool RemoveTempFiles => true;
		/// <summary>
		/// Clock used for symbol expiry checks and as the start time of both save managers. Engines
		/// also receive this instance as their time provider.
		/// </summary>
		public virtual DateTime CurrentDateTimeUTC => Core.Instance.TimeUtils.DateTimeUtcNow;

		protected string PathToTempFolder
		{
			get => pathToTempFolder;
			private set => pathToTempFolder = value;
		}

		/// <summary>
		/// When non-null, the trade and order-history stores go under this path instead of the temp
		/// folder, so they survive the temp folder being deleted on Disconnect.
		/// </summary>
		protected virtual string UserImportantDataFolderPath => null;

		public TradeServerEmulatorVendorBase()
		{
			lastQuote = new ConcurrentDictionary<string, Quote>();
		}

		public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
			// The path includes the vendor name and connection id so that separate connections
			// keep separate storage folders.
			PathToTempFolder = Path.Combine(Const.TEMP_PATH, this.VendorName, connectRequestParameters.ConnectionId);
			tradesStorage = UsersTradesStorage.Create(Path.Combine(UserImportantDataFolderPath ?? PathToTempFolder, DataChangeUtilities.낚()), null);
			ordersHistoryStorage = OrdersHistoryStorage.Create(Path.Combine(UserImportantDataFolderPath ?? PathToTempFolder, DataChangeUtilities.냸()), null);
			// Each save manager wraps its storage. GetTrades and GetOrdersHistory read from both
			// the storage and the manager's unsaved part.
			tradesCache = new TradeSaveManager(tradesStorage, CurrentDateTimeUTC);
			ordersHistoryCache = new OrderHistorySaveManager(ordersHistoryStorage, CurrentDateTimeUTC);
			return ConnectionResult.CreateSuccess(DataChangeUtilities.낸());
		}

		public override void Disconnect()
		{
			// Save tasks are cancelled first so that their loops are signalled before the storages
			// they write to are disposed below.
			if (savingCancellation != null)
			{
				savingCancellation.Cancel();
				savingCancellation.Dispose();
			}

			// Storages are set to null after disposal; GetTrades and GetOrdersHistory check for
			// null and then return empty lists.
			if (tradesStorage != null)
			{
				tradesStorage.Dispose();
				tradesStorage = null;
			}

			if (ordersHistoryStorage != null)
			{
				ordersHistoryStorage.Dispose();
				ordersHistoryStorage = null;
			}

			// Deletion is retried while the folder still exists, for up to three minutes. Each
			// failed attempt waits one second and logs the exception, so a folder that stays
			// locked delays Disconnect by up to that timeout.
			if (RemoveTempFiles)
			{
				var sw = System.Diagnostics.Stopwatch.StartNew();
				var timeout = TimeSpan.FromMinutes(3);
				while (Directory.Exists(PathToTempFolder) && sw.Elapsed < timeout)
				{
					try
					{
						Directory.Delete(PathToTempFolder, true);
					}
					catch (Exception e)
					{
						Task.Delay(TimeSpan.FromSeconds(1), CancellationToken.None).Wait(CancellationToken.None);
						Core.Instance.Loggers.Log(e);
					}
				}
				sw.Stop();
			}

			// Base disconnect runs only after storage and temp-file cleanup has finished.
			base.Disconnect();
		}

		/// <summary>
		/// Requires Connect to have run first, because tradesCache and ordersHistoryCache are
		/// created there.
		/// </summary>
		public override void OnConnected(CancellationToken token)
		{
			base.OnConnected(token);

			// дефолтные балансы
			if (dataSource.SnapshotData.AssetBalances != null)
				foreach (var balances in dataSource.SnapshotData.AssetBalances)
					base.PushMessage(balances);

			// A fresh token source is created on each connection; the same token stops both save
			// tasks.
			savingCancellation = new CancellationTokenSource();
			var ct = savingCancellation.Token;

			tradesCache.StartSavingTask(ct);
			ordersHistoryCache.StartSavingTask(ct);
		}

		public override IList<MessageAsset> GetAssets(CancellationToken token)
		{
			// Every asset id from the snapshot is registered with the cross-rates holder when one
			// is present, before the list is returned.
			IEnumerable<MessageAsset> assets = dataSource.SnapshotData.AssetsMessages;
			
			if (crossRatesHolder != null)
				foreach (var item in assets)
					crossRatesHolder.AddMissingCurrency(item.Id);

			return assets.ToList();
		}

		/// <summary>
		/// Must run before trading or balance operations, because it fills
		/// AccountInfoCalculatorsCache. Calling it again replaces the cached calculator for each
		/// account id with a new one.
		/// </summary>
		public override IList<MessageAccount> GetAccounts(CancellationToken token)
		{
			var accounts = new List<MessageAccount>();

			foreach (var messageAccount in dataSource.SnapshotData.AccountMessages)
			{
				// A regular account gets a calculator that forwards its messages through
				// OnNewMessage and reports stop-out to OnAccountStopOut. Only the MessageAccount
				// items it generates are returned; any other message types are dropped here.
				var accountInfoCalculator = new CalculatorA(messageAccount, crossRatesHolder);
				accountInfoCalculator.NewMessage += OnNewMessage;
				accountInfoCalculator.StopOutMarginEventHandler += OnAccountStopOut;
				AccountInfoCalculatorsCache[messageAccount.AccountId] = accountInfoCalculator;

				var calculatorAccountMsgs = accountInfoCalculator.GenerateNewAccountMsg();

				accounts.AddRange(calculatorAccountMsgs.OfType<MessageAccount>());
			}

			// A crypto account gets a calculator seeded with its own asset balances from the
			// snapshot, and its message is returned unchanged. If an id appears in both lists,
			// this entry overwrites the regular one in the cache.
			if (dataSource.SnapshotData.CryptoAccounts != null)
				foreach (var messageAccount in dataSource.SnapshotData.CryptoAccounts)
				{
					var accountCalculator = new CryptoAccountInfoCalculator(dataSource.SnapshotData.AssetBalances.Where(a => a.AccountId == messageAccount.AccountId).ToList());
					accountCalculator.NewMessage += OnNewMessage;
					AccountInfoCalculatorsCache[messageAccount.AccountId] = accountCalculator;
					accounts.Add(messageAccount);
				}

			return accounts;
		}

		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			// The fixed rules are all enabled. Each crypto account then gets two account-specific
			// rules, set to false.
			var rules = new List<MessageRule>
			{
				new MessageRule { Name = DataChangeUtilities.낦(), Value = true }
				, new MessageRule { Name = DataChangeUtilities.낽(), Value = true }
				, new MessageRule { Name = DataChangeUtilities.냵(), Value = true }
				, new LicenceMessageRule { Name = DataChangeUtilities.냚(), Value = true }
				, new MessageRule { Name = DataChangeUtilities.냇(), Value = true }
				, new MessageRule { Name = DataChangeUtilities.넁(), Value = true }
				, new MessageRule { Name = DataChangeUtilities.넏(), Value = true }
				, new MessageRule { Name = DataChangeUtilities.냧(), Value = true }
			};

			if (dataSource.SnapshotData.CryptoAccounts != null)
			{
				foreach (var messageAccount in dataSource.SnapshotData.CryptoAccounts)
				{
					rules.Add(new MessageRule { AccountId = messageAccount.AccountId, Name = DataChangeUtilities.냪(), Value = false });
					rules.Add(new MessageRule { AccountId = messageAccount.AccountId, Name = DataChangeUtilities.냟(), Value = false });
				}
			}


			return rules;
		}

		public override IList<MessageSymbol> GetSymbols(CancellationToken token)
		{
			var list = new List<MessageSymbol>();
			var enumerable = dataSource.SnapshotData.SymbolMessages;

			// A symbol that has a fee calculator gets one additional-info item built from its
			// quoting currency. The item is written into the snapshot's own message object, which
			// is then returned.
			foreach (var symbolInfo in enumerable)
			{
				if (this.feeCalculators.TryGetValue(symbolInfo.Id, out var feeCalculator))
				{
					var item = feeCalculator.GetAdditionalInfo(symbolInfo.QuotingCurrencyAssetID);
					(symbolInfo.SymbolAdditionalInfo ??= new List<AdditionalInfoItem>()).Add(item);
				}
			}

			list.AddRange(enumerable);
			return list;
		}

		public override IList<MessageExchange> GetExchanges(CancellationToken token)
		{
			var exchanges = new List<MessageExchange>();
			// A snapshot without exchanges yields an empty list instead of null.
			if (dataSource.SnapshotData.ExchangeMessages != null )
				exchanges.AddRange(dataSource.SnapshotData.ExchangeMessages);
			return exchanges;
		}

		public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
		{
			if (this.dataSource != null)
			{
				return new MessageSymbolTypes
				{
					SymbolTypes = this.dataSource.SymbolTypes.ToList()
				};
			}

			return base.GetSymbolTypes(token);
		}

		public override IList<MessageOptionSerie> GetAllOptionSeries(CancellationToken token)
		{
			// Missing option series give an empty list.
			return this.dataSource.SnapshotData.OptionSeries?.ToList() ?? new List<MessageOptionSerie>();
		}

		public override IList<MessageSessionsContainer> GetSessions(CancellationToken token)
		{
			return this.dataSource.SnapshotData.SessionsContainers.ToList();
		}

		public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			// Subscriptions to symbols absent from the snapshot are ignored silently, whatever the
			// type.
			if (!dataSource.MessageSymbolDictionary.TryGetValue(parameters.SymbolId, out var messageSymbol))
				return;

			switch (parameters.SubscribeType)
			{
				case SubscribeQuoteType.Level1:
					subscribedLevel1Symbols.Add(parameters.SymbolId);
					break;
				case SubscribeQuoteType.Level2:
					subscribedLevel2Symbols.Add(parameters.SymbolId);
					break;
				case SubscribeQuoteType.Last:
					// With the random generator off, every symbol can subscribe to Last. With it
					// on, only Volume-type symbols can; for the others the request is dropped.
					if (messageSymbol.VolumeType == SymbolVolumeType.Volume || !UseRandomQuoteGenerator)
						subscribedLevelLastSymbols.Add(parameters.SymbolId);
					break;
				case SubscribeQuoteType.Mark:
					subscribedMarkSymbols.Add(parameters.SymbolId);
					break;
			}
		}

		public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			// No symbol lookup is done here; removing an id that was never added leaves the set
			// unchanged.
			switch (parameters.SubscribeType)
			{
				case SubscribeQuoteType.Level1:
					subscribedLevel1Symbols.Remove(parameters.SymbolId);
					break;
				case SubscribeQuoteType.Level2:
					subscribedLevel2Symbols.Remove(parameters.SymbolId);
					break;
				case SubscribeQuoteType.Last:
					subscribedLevelLastSymbols.Remove(parameters.SymbolId);
					break;
				case SubscribeQuoteType.Mark:
					subscribedMarkSymbols.Remove(parameters.SymbolId);
					break;
			}
		}

		public override TradesHistoryMetadata GetTradesMetadata()
		{
			// The platform is told not to keep its own local copy of trades, since this vendor
			// answers trade history from its own storage.
			return new TradesHistoryMetadata {AllowLocalStorage = false, LoadTradesFromCurrentTradingDate = false};
		}

		public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
		{
			if (tradesStorage == null)
				return new List<MessageTrade>();

			var requestTradesInterval = new Interval<DateTime>(parameters.From, parameters.To);
			// Loads the stored groups that overlap the interval. The request's cancellation is
			// checked only after this load.
			var allTrades = tradesStorage.Load(requestTradesInterval, out var missingIntervals);
			if (parameters.CancellationToken.IsCancellationRequested)
				return new List<MessageTrade>();
			// Trades still waiting in the save manager are added as one more group, so the newest
			// trades are visible before they reach disk.
			allTrades.Add(tradesCache.GetNotSavedHistory(parameters.From, parameters.To));

			// Groups are ordered by interval start and then flattened; trades inside a group keep
			// their stored order. For example, a stored group for 10:00 to 11:00 and an unsaved
			// group from 11:00 come out in that order.
			var result = allTrades.OrderBy(t => t.Interval.From)
				.SelectMany(g => g.Trades)
				.ToList();

			return result;
		}

		public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
		{
			if (ordersHistoryStorage == null)
				return new List<MessageOrderHistory>();

			var requestOrderHistoryInterval = new Interval<DateTime>(parameters.From, parameters.To);
			// Same flow as GetTrades: stored groups first, then the save manager's unsaved part,
			// ordered by interval start and flattened.
			var ordersHistory = ordersHistoryStorage.Load(requestOrderHistoryInterval, out var missingIntervals);
			if (parameters.CancellationToken.IsCancellationRequested)
				return new List<MessageOrderHistory>();
			ordersHistory.Add(ordersHistoryCache.GetNotSavedHistory(parameters.From, parameters.To));

			var result = ordersHistory.OrderBy(t => t.Interval.From)
				.SelectMany(g => g.OrdersHistory)
				.ToList();

			return result;
		}

		// the emulator's own order types, one for each type ValidateOrder takes
		public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
		{
			// All four order types accept the same five time-in-force values.
			var tifs = new[] { TimeInForce.GTC, TimeInForce.Day, TimeInForce.GTD, TimeInForce.IOC, TimeInForce.FOK };
			return new List<OrderType> { new EmulatorMarketOrderType(tifs), new EmulatorLimitOrderType(tifs), new EmulatorStopOrderType(tifs), new EmulatorTrailingStopOrderType(tifs) };
		}

		public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters orderRequest)
		{
			// Returned unchanged on the early exits below, so an unknown symbol or account gives a
			// success result without an order id, and nothing is queued.
			var orderResult = TradingOperationResult.CreateSuccess(orderRequest.RequestId);

			// Создаём калькуляторы
			if (!positionHolders.TryGetValue(Key(orderRequest.SymbolId, orderRequest.Account.Id), out var positionHolder))
			{
				if (!dataSource.MessageSymbolDictionary.TryGetValue(orderRequest.SymbolId, out var symbol))
					return orderResult;

				if (!dataSource.AccountDicitonary.TryGetValue(orderRequest.Account.Id, out var messageAccount))
					return orderResult;

				feeCalculators.TryGetValue(orderRequest.SymbolId, out var feeCalculator);

				AccountInfoCalculatorsCache.TryGetValue(messageAccount.AccountId, out var accountInfoCalculator);

				// First order for this symbol and account: the keeper is created with the symbol's
				// fee calculator, if any, and given OnNewMessage and OnUnrealizedPnLChanged.
				positionHolder = PositionKeeping.PositionKeeper.Create(symbol, feeCalculator, messageAccount.AccountId);
				positionHolder.낿(OnNewMessage);
				positionHolder.낿(OnUnrealizedPnLChanged);

				// The new keeper is registered in all three indexes, for engine and PnL lookups,
				// for stop-out by account, and for DOM updates by symbol.
				positionHolders[Key(orderRequest.SymbolId, orderRequest.Account.Id)] = positionHolder;

				if (accountPositionHolders.TryGetValue(orderRequest.Account.Id, out var siblings) == false)
				{
					siblings = new List<PositionKeeping.PositionKeeper>();
					accountPositionHolders[orderRequest.Account.Id] = siblings;
				}

				siblings.Add(positionHolder);

				if (symbolPositionHolders.TryGetValue(orderRequest.SymbolId, out var symbolHolders) == false)
				{
					symbolHolders = new ConcurrentDictionary<string, PositionKeeping.PositionKeeper>();
					symbolPositionHolders[orderRequest.SymbolId] = symbolHolders;
				}

				symbolHolders[orderRequest.Account.Id] = positionHolder;
			}

			// For flagged requests the order is bound to the oldest open position on the opposite
			// side; for example, a flagged Buy with Sell positions opened at 09:00 and 10:00 takes
			// the 09:00 one. With no such position the request is refused. Requests without the
			// flag reach the engine without ValidateOrder being called in this method.
			if (OrderAdditionalSettings.GetFlag(orderRequest))
			{
				var oppositeSide = orderRequest.Side == Side.Buy ? Side.Sell : Side.Buy;
				var openPosition = positionHolder.AllPositions.OrderBy(p => p.OpenTime).FirstOrDefault(p => p.Side == oppositeSide);
				if (openPosition != null)
					orderRequest.PositionId = openPosition.PositionId;
				else
					return TradingOperationResult.CreateError(orderRequest.RequestId, DataChangeUtilities.넑());

				orderResult = ValidateOrder(orderRequest);

				if (orderResult.Status == TradingOperationResultStatus.Failure)
					return orderResult;
			}

			// The engine for the symbol is created lazily; its quote, trade, order-history and
			// message events feed the handlers at the end of this class.
			if (!orderHolders.TryGetValue(orderRequest.SymbolId, out var orderHolder))
			{
				if (!dataSource.MessageSymbolDictionary.TryGetValue(orderRequest.SymbolId, out var symbol))
					return orderResult;

				if (!dataSource.AccountDicitonary.TryGetValue(orderRequest.Account.Id, out var messageAccount))
					return orderResult;

				AccountInfoCalculatorsCache.TryGetValue(messageAccount.AccountId, out var accountInfoCalculator);

				orderHolder = new OrderMatching.OrderMatchingEngine(this, AccountInfoCalculatorsCache, symbol, this);

				orderHolder.NewQuote += OnNewQuote;
				orderHolder.NewTrade += OnNewTrade;
				orderHolder.NewOrderHistory += OnNewOrderHistory;
				orderHolder.NewMessage += OnNewMessage;

				orderHolders[orderRequest.SymbolId] = orderHolder;
			}

			// The engine assigns the order id; success here means the request was queued, not
			// filled.
			var orderId = orderHolder.EnqueueRequest(orderRequest);
			return TradingOperationResult.CreateSuccess(orderRequest.RequestId, orderId);
		}

		public override TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters)
		{
			// emulate OCO
			switch (parameters.GroupOrderType)
			{
				// OTO is emulated by placing each order on its own, in order. Placement stops at
				// the first failure, and orders already placed before it stay placed.
				case GroupOrderType.Oto:
					foreach (var placeOrderRequestParameters in parameters.OrderParameters)
					{
						var orderResult = this.PlaceOrder(placeOrderRequestParameters);

						if (orderResult.Status == TradingOperationResultStatus.Failure)
							return orderResult;
					}
					break;

				case GroupOrderType.Oca:

					// An OCA group must be non-empty and all on one symbol, because the whole
					// group goes to a single engine, the one for the first order's symbol.
					if (parameters.OrderParameters.Any() == false)
						return TradingOperationResult.CreateError(parameters.RequestId, DataChangeUtilities.낵());

					if (parameters.OrderParameters.Select(p => p.SymbolId).Distinct().Count() > 1)
						return TradingOperationResult.CreateError(parameters.RequestId, DataChangeUtilities.났());

					if (!orderHolders.TryGetValue(parameters.OrderParameters[0].SymbolId, out var orderHolder))
					{
						if (!dataSource.MessageSymbolDictionary.TryGetValue(parameters.OrderParameters[0].SymbolId, out var symbol))
							return TradingOperationResult.CreateError(parameters.RequestId, DataChangeUtilities.낡());

						if (!dataSource.AccountDicitonary.TryGetValue(parameters.OrderParameters[0].Account.Id, out var messageAccount))
							return TradingOperationResult.CreateError(parameters.RequestId, DataChangeUtilities.낤());

						AccountInfoCalculatorsCache.TryGetValue(messageAccount.AccountId, out var accountInfoCalculator);

						orderHolder = new OrderMatching.OrderMatchingEngine(this, AccountInfoCalculatorsCache, symbol, this);

						orderHolder.NewQuote += OnNewQuote;
						orderHolder.NewTrade += OnNewTrade;
						orderHolder.NewOrderHistory += OnNewOrderHistory;
						orderHolder.NewMessage += OnNewMessage;

						orderHolders[parameters.OrderParameters[0].SymbolId] = orderHolder;
					}

					foreach (var placeOrderRequestParameters in parameters.OrderParameters)
					{
						// Every member is checked before anything is queued: it must pass
						// ValidateOrder, carry no PositionId and not use the excluded order type.
						// Any failure rejects the whole group.
						var orderResult = ValidateOrder(placeOrderRequestParameters);

						if (orderResult.Status == TradingOperationResultStatus.Failure)
							return TradingOperationResult.CreateError(parameters.RequestId, orderResult.Message);

						if (string.IsNullOrEmpty(placeOrderRequestParameters.PositionId) == false)
							return TradingOperationResult.CreateError(parameters.RequestId, DataChangeUtilities.낲());

						if (placeOrderRequestParameters.OrderTypeId == DataChangeUtilities.낷())
							return TradingOperationResult.CreateError(parameters.RequestId, DataChangeUtilities.낕());

						string positionHolderKey = Key(placeOrderRequestParameters.SymbolId, placeOrderRequestParameters.Account.Id);
						// Position keepers are created for members that lack one, using the same
						// steps as PlaceOrder. An unknown symbol or account here returns the
						// success result from ValidateOrder, so the group is not queued.
						if (!positionHolders.TryGetValue(positionHolderKey, out var positionHolder))
						{
							if (!dataSource.MessageSymbolDictionary.TryGetValue(placeOrderRequestParameters.SymbolId, out var symbol))
								return orderResult;

							if (!dataSource.AccountDicitonary.TryGetValue(placeOrderRequestParameters.Account.Id, out var messageAccount))
								return orderResult;

							feeCalculators.TryGetValue(placeOrderRequestParameters.SymbolId, out var feeCalculator);

							AccountInfoCalculatorsCache.TryGetValue(messageAccount.AccountId, out var accountInfoCalculator);

							positionHolder = PositionKeeping.PositionKeeper.Create(symbol, feeCalculator, messageAccount.AccountId);

							positionHolder.낿(OnNewMessage);
							positionHolder.낿(OnUnrealizedPnLChanged);

							positionHolders[positionHolderKey] = positionHolder;

							if (accountPositionHolders.TryGetValue(placeOrderRequestParameters.Account.Id, out var siblings) == false)
							{
								siblings = new List<PositionKeeping.PositionKeeper>();
								accountPositionHolders[placeOrderRequestParameters.Account.Id] = siblings;
							}

							siblings.Add(positionHolder);

							if (symbolPositionHolders.TryGetValue(placeOrderRequestParameters.SymbolId, out var symbolHolders) == false)
							{
								symbolHolders = new ConcurrentDictionary<string, PositionKeeping.PositionKeeper>();
								symbolPositionHolders[placeOrderRequestParameters.SymbolId] = symbolHolders;
							}

							symbolHolders[placeOrderRequestParameters.Account.Id] = positionHolder;
						}
					}

					// The group is queued as one request, and the engine handles it as a linked
					// set.
					orderHolder.EnqueueRequest(parameters);

					return TradingOperationResult.CreateSuccess(parameters.RequestId);

				default:
					return TradingOperationResult.CreateError(parameters.RequestId, DataChangeUtilities.낢());
			}

			// Reached only from the OTO branch, after every order was placed.
			return TradingOperationResult.CreateSuccess(parameters.RequestId);
		}

		public override TradingOperationResult CancelOrder(CancelOrderRequestParameters cancelOrderRequest)
		{
			// Cancels need an engine for the order's symbol, which exists only after an order was
			// placed on it. Success means the request was queued.
			if (orderHolders.TryGetValue(cancelOrderRequest.Order.Symbol.Id, out var orderHolder) == false)
			{
				return TradingOperationResult.CreateError(cancelOrderRequest.RequestId, DataChangeUtilities.낶());
			}
			orderHolder.EnqueueRequest(cancelOrderRequest);
			return TradingOperationResult.CreateSuccess(cancelOrderRequest.RequestId);
		}

		public override TradingOperationResult ClosePosition(ClosePositionRequestParameters positionInfo)
		{
			// Closing is queued on the engine of the position's symbol; without one, the request
			// is refused.
			if (orderHolders.TryGetValue(positionInfo.Position.Symbol.Id, out var orderHolder) == false)
			{
				return TradingOperationResult.CreateError(positionInfo.RequestId, DataChangeUtilities.낶());
			}
			orderHolder.EnqueueRequest(positionInfo);
			return TradingOperationResult.CreateSuccess(positionInfo.RequestId);
		}

		public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters orderRequest)
		{
			// Modified orders go through the same checks as new ones, and then need an order id
			// and an existing engine.
			var orderResult = ValidateOrder(orderRequest);

			if (orderResult.Status == TradingOperationResultStatus.Failure)
				return orderResult;

			if (string.IsNullOrEmpty(orderRequest.OrderId))
				return TradingOperationResult.CreateError(orderRequest.RequestId, DataChangeUtilities.낾());

			if (orderHolders.TryGetValue(orderRequest.Symbol.Id, out var orderHolder) == false)
			{
				return TradingOperationResult.CreateError(orderRequest.RequestId, DataChangeUtilities.낓());
			}
			var ret = orderHolder.EnqueueRequest(orderRequest);
			return TradingOperationResult.CreateSuccess(orderRequest.RequestId, ret);
		}

		public override void SendCustomRequest(RequestParameters parameters)
		{
			switch (parameters)
			{
				// This method returns nothing, so failures to link are reported as refuse deal
				// tickets. The engine is chosen by the first order's symbol.
				case LinkOCORequestParameters requestOcoOrders:

					if (requestOcoOrders.OrdersToLink.Any() == false)
					{
						base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(DataChangeUtilities.낶()));
						break;
					}

					if (orderHolders.TryGetValue(requestOcoOrders.OrdersToLink[0].Symbol.Id, out var orderHolder) == false)
					{
						base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(DataChangeUtilities.낶()));
						break;
					}
					orderHolder.EnqueueRequest(requestOcoOrders);
					break;

				default:
					base.SendCustomRequest(parameters);
					break;
			}
		}

		public override IList<MessageAccountOperation> GetAccountOperations(CancellationToken token)
		{
			// Both operations share the same three settings: an account, a non-negative amount and
			// an asset selector that is hidden at first. A change of the asset item triggers
			// OnAssetSelected on the amount, and a change of the account item triggers
			// OnAccountSelected on the asset selector; each relation is keyed by the name of the
			// item it depends on.
			SettingItemRelationCallback accountRelation = OnAccountSelected;
			SettingItemRelationCallback assetRelation = OnAssetSelected;

			return new[]
			{
				new MessageAccountOperation
				{
					Name = DataChangeUtilities.낻(),
					ButtonText = DataChangeUtilities.냐(),
					Settings = new List<SettingItem>
					{
						new SettingItemAccount(DataChangeUtilities.냝(), null, 0), new SettingItemDouble(DataChangeUtilities.냜(), 0d, 0) { Minimum = 0, Relation = new SettingItemRelationAction(new Dictionary<string, SettingItemRelationCallback> { [DataChangeUtilities.냻()] = assetRelation })}, new SettingItemSelectorLocalized(DataChangeUtilities.냻(), new SelectItem(DataChangeUtilities.냁()), new List<SelectItem>()) { Visible = false, Relation = new SettingItemRelationAction(new Dictionary<string, SettingItemRelationCallback> { [DataChangeUtilities.냝()] = accountRelation }) }
					},
					ExecuteHandler = Deposit
				},
				new MessageAccountOperation
				{
					Name = DataChangeUtilities.냱(),
					ButtonText = DataChangeUtilities.냐(),
					Settings = new List<SettingItem>
					{
						new SettingItemAccount(DataChangeUtilities.냝(), null, 0), new SettingItemDouble(DataChangeUtilities.냜(), 0d, 0) { Minimum = 0, Relation = new SettingItemRelationAction(new Dictionary<string, SettingItemRelationCallback> { [DataChangeUtilities.냻()] = assetRelation })}, new SettingItemSelectorLocalized(DataChangeUtilities.냻(), new SelectItem(DataChangeUtilities.냁()), new List<SelectItem>()) { Visible = false, Relation = new SettingItemRelationAction(new Dictionary<string, SettingItemRelationCallback> { [DataChangeUtilities.냝()] = accountRelation }) }
					},
					ExecuteHandler = Withdraw
				}
			};
		}

		/// <summary>
		/// Drains every queued balance request. Each request has its own try block, so a failing
		/// one becomes a refuse deal ticket and the rest are still processed.
		/// </summary>
		private void ProcessBalanceRequests()
		{
			while (balanceRequests.TryDequeue(out var request))
			{
				try
				{
					// A missing account id, or an account without a calculator from GetAccounts,
					// is turned into an exception and reported through the catch below.
					if (string.IsNullOrEmpty(request.AccountId))
					{
						throw new Exception(DataChangeUtilities.냠());
					}

					if (!AccountInfoCalculatorsCache.TryGetValue(request.AccountId, out var accountInfoCalculator))
					{
						throw new Exception(DataChangeUtilities.낔());
					}

					switch (request)
					{
						case PositionKeeping.DepositRequest changeAccountBalanceRequest:
							{
								// The calculator applies the change. A confirmation ticket follows
								// only when both the asset and the account are found in the
								// snapshot, with the amount formatted to the precision of the
								// asset's MinimumChange.
								accountInfoCalculator.CalcBalanceDeposit(changeAccountBalanceRequest.Amount, changeAccountBalanceRequest.AssetId);

								if (dataSource.AssetsDictionary.TryGetValue(changeAccountBalanceRequest.AssetId, out var asset) && dataSource.AccountDicitonary.TryGetValue(changeAccountBalanceRequest.AccountId, out var account))
									base.PushMessage(MessageDealTicket.CreateInfoDealTicket(DataChangeUtilities.낻(),
										$"{DataChangeUtilities.냩()}{request.Amount.Format(CoreMath.GetValuePrecision((decimal)asset.MinimumChange), false)}{DataChangeUtilities.냗()}{asset}{DataChangeUtilities.냿()}{account.AccountName}{DataChangeUtilities.낫()}{account.AccountId}{DataChangeUtilities.넊()}"));
								break;
							}
						case PositionKeeping.WithdrawalRequest withdrawRequest:
							{
								// Mirrors the deposit branch, using the calculator's withdraw path
								// and its own ticket text.
								accountInfoCalculator.CalcBalanceWithdraw(withdrawRequest.Amount, withdrawRequest.AssetId);

								if (dataSource.AssetsDictionary.TryGetValue(withdrawRequest.AssetId, out var asset) && dataSource.AccountDicitonary.TryGetValue(withdrawRequest.AccountId, out var account))
									base.PushMessage(MessageDealTicket.CreateInfoDealTicket(DataChangeUtilities.냱(),
										$"{DataChangeUtilities.냃()}{request.Amount.Format(CoreMath.GetValuePrecision((decimal)asset.MinimumChange), false)}{DataChangeUtilities.냗()}{asset}{DataChangeUtilities.냒()}{account.AccountName}{DataChangeUtilities.낫()}{account.AccountId}{DataChangeUtilities.넊()}"));

								break;
							}
					}
				}
				catch (Exception e)
				{
					base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(e.Message));
				}
			}
		}

		public override PnL CalculatePnL(PnLRequestParameters parameters)
		{
			// With a position id, the keeper for this symbol and account computes the result; with
			// no keeper, the result is null.
			if (!string.IsNullOrEmpty(parameters.PositionId))
			{
				if (positionHolders.TryGetValue(Key(parameters.Symbol.Id, parameters.Account.Id), out var positionHolder))
					return positionHolder.낿(parameters.PositionId);

				return null;
			}

			if (!dataSource.MessageSymbolDictionary.TryGetValue(parameters.Symbol.Id, out var messageSymbol))
				return null;

			// Without a close price, the last quote is used: Bid for a Buy and Ask for a Sell. A
			// missing quote gives null, and any other side leaves the price NaN.
			if (double.IsNaN(parameters.ClosePrice))
			{
				if (!lastQuote.TryGetValue(parameters.Symbol.Id, out var quote))
					return null;

				parameters.ClosePrice = parameters.Side switch
				{
					Side.Buy => quote?.Bid ?? double.NaN,
					Side.Sell => quote?.Ask ?? double.NaN,
					_ => double.NaN
				};
			}
			// Gross PnL is computed from the request and the symbol alone, without any existing
			// keeper.
			var posHolders = PositionKeeping.PositionKeeper.CalculateGrossPnL(parameters, messageSymbol);

			double feeValue = 0;
			// The fee is the CloseTill fee for the requested quantity at the close price, or zero
			// with no fee calculator. Net is gross plus fee; for example, gross 50 and fee -2 give
			// net 48. All three values are in the symbol's quoting currency.
			if (feeCalculators.TryGetValue(parameters.Symbol.Id, out var calculator))
				feeValue = calculator.CalculateFee(parameters.Quantity, PositionImpactType.CloseTill, parameters.ClosePrice);

			return new PnL
			{
				GrossPnL = new PnLItem { Value = posHolders, AssetID = messageSymbol.QuotingCurrencyAssetID },
				NetPnL = new PnLItem { Value = posHolders + feeValue, AssetID = messageSymbol.QuotingCurrencyAssetID },
				Fee = new PnLItem { Value = feeValue, AssetID = messageSymbol.QuotingCurrencyAssetID }
			};
		}

		/// <summary>
		/// Joins symbol id and account id with a fixed separator, giving the positionHolders key
		/// used by PlaceOrder, PlaceMultiOrder, CalculatePnL and the provider lookup below.
		/// </summary>
		private static string Key(string symbolId, string accountId)
		{
			return symbolId + DataChangeUtilities.넇() + accountId;
		}

		/// <summary>
		/// Lets matching engines find the keeper for a symbol and account. It returns false until
		/// an order for that pair has created one.
		/// </summary>
		bool OrderMatching.IPositionKeeperProvider.낿(string symbolId, string accountId, out PositionKeeping.PositionKeeper holder)
		{
			string key = Key(symbolId, accountId);
			return positionHolders.TryGetValue(key, out holder);
		}

		/// <summary>
		/// Replaces any existing calculator for the symbol. Keepers take the calculator when they
		/// are created, so the call must come before the first order on the symbol to affect them;
		/// GetSymbols reads the map on each call.
		/// </summary>
		protected void CreateFeeCalculator(string symbolId, FeeCalculationSettings feeSettings)
		{
			feeCalculators[symbolId] = FeeCalculator.Create(feeSettings);
		}
		/// <summary>
		/// Entry point for market data from derived classes. Pending balance changes are applied
		/// first, then every keeper of the symbol receives the update, and the engine processes it
		/// last.
		/// </summary>
		protected void PushNewDom(DomWrapper subject)
		{
			ProcessBalanceRequests();

			if (symbolPositionHolders.TryGetValue(subject.SymbolId, out var position))
			{
				foreach (var holder in position)
				{
					holder.Value.낿(subject);
				}
			}

			if (orderHolders.TryGetValue(subject.SymbolId, out var order))
				order.Process(subject);
		}

		private TradingOperationResult ValidateOrder(OrderRequestParameters l)
		{
			string orderTypeId = l.OrderTypeId;
			// Per-type price checks: one type needs Price, one needs TriggerPrice, one needs
			// TrailOffset, the first type checked needs none of these, and any other type id is
			// rejected.
			if (!(orderTypeId == DataChangeUtilities.낷()))
			{
				if (!(orderTypeId == DataChangeUtilities.냬()))
				{
					if (orderTypeId == DataChangeUtilities.냯())
					{
						if (double.IsNaN(l.TriggerPrice))
						{
							return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.낖());
						}
					}
					else
					{
						if (!(orderTypeId == DataChangeUtilities.납()))
						{
							return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.냔());
						}
						if (double.IsNaN(l.TrailOffset))
						{
							return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.넃());
						}
					}
				}
				else if (double.IsNaN(l.Price))
				{
					return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.냾());
				}
			}
			if (!dataSource.AccountDicitonary.TryGetValue(l.Account.Id, out var messageAccount))
			{
				return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.낔());
			}
			if (!dataSource.MessageSymbolDictionary.TryGetValue(l.SymbolId, out var symbol))
			{
				return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.냦());
			}
			// A default ExpirationDate means the symbol never expires; otherwise orders after
			// expiry are refused.
			if (symbol.ExpirationDate != default && CurrentDateTimeUTC > symbol.ExpirationDate)
			{
				return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.냳());
			}
			// On multi-position symbols a flagged order must name the position it targets. Flagged
			// orders also may not carry stop-loss or take-profit items.
			if (symbol.NettingType == NettingType.MultiPosition && string.IsNullOrEmpty(l.PositionId) && OrderAdditionalSettings.GetFlag(l))
			{
				return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.넋());
			}
			if (l.StopLossItems.Any() || l.TakeProfitItems.Any())
			{
				if (OrderAdditionalSettings.GetFlag(l))
				{
					return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.냍());
				}
			}
			// Quantity must be positive and within MinLot and MaxLot, where each limit is defined
			// (not NaN).
			if (l.Quantity < 0.0)
			{
				return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.냉());
			}
			if (l.Quantity == 0.0)
			{
				return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.냰());
			}
			if (!double.IsNaN(symbol.MaxLot) && l.Quantity > symbol.MaxLot)
			{
				return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.넆());
			}
			if (!double.IsNaN(symbol.MinLot) && l.Quantity < symbol.MinLot)
			{
				return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.냨());
			}
			// The lot-step check is done in decimal so that binary rounding does not reject valid
			// sizes: 0.3 with a step of 0.1 leaves remainder 0 in decimal, while as doubles 0.3 %
			// 0.1 is about 0.1.
			if (!double.IsNaN(symbol.LotStep) && (decimal)l.Quantity % (decimal)symbol.LotStep != decimal.Zero)
			{
				return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.냺());
			}
			if (messageAccount is MessageCryptoAccount)
			{
				// Crypto accounts need balances in both the quoting and the product asset of the
				// symbol, and they do not accept flagged orders.
				IEnumerable<MessageCryptoAssetBalances> accountBalances = (from a in dataSource.SnapshotData.AssetBalances
					where a.AccountId == messageAccount.AccountId
					select a);
				if (!accountBalances.Any((MessageCryptoAssetBalances a) => a.AssetId == symbol.QuotingCurrencyAssetID) || !accountBalances.Any((MessageCryptoAssetBalances a) => a.AssetId == symbol.ProductAssetId))
				{
					return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.낳());
				}
				if (OrderAdditionalSettings.GetFlag(l))
				{
					return TradingOperationResult.CreateError(l.RequestId, DataChangeUtilities.냈());
				}
			}
			return TradingOperationResult.CreateSuccess(l.RequestId);
		}

		private void OnNewQuote(MessageQuote l)
		{
			// Level1 quotes always go to SendLevel1 without checking subscriptions. Level2 and DOM
			// quotes are pushed only for Level2 subscribers.
			if (!(l is Last last))
			{
				// Level1 quotes go to the derived class. Level2 and DOM quotes are pushed
				// directly, but only for Level2 subscribers.
				if (l is Quote quote)
				{
					SendLevel1(quote);
					return;
				}

				if (l is Level2Quote level2Quote)
				{
					if (subscribedLevel2Symbols.Contains(level2Quote.SymbolId))
						base.PushMessage(l);
				}
				else if (l is DOMQuote domQuote)
				{
					if (subscribedLevel2Symbols.Contains(domQuote.SymbolId))
						base.PushMessage(domQuote);
				}
			}
			else
				SendLast(last);
		}

		private void OnNewTrade(MessageTrade l)
		{
			// The trade is stored in the save manager before it is pushed, so GetTrades already
			// returns it through the unsaved part of history.
			tradesCache.SaveQuote(l);
			base.PushMessage(l);
		}

		private void OnNewOrderHistory(MessageOrderHistory l)
		{
			// Same order as OnNewTrade, for order history.
			ordersHistoryCache.SaveQuote(l);
			base.PushMessage(l);
		}

		private void OnNewMessage(Message l)
		{
			base.PushMessage(l);
		}

		private void OnUnrealizedPnLChanged(string accountId, PnL gross, PnL net)
		{
			// Keepers report unrealized PnL by account id; accounts without a calculator are
			// ignored.
			if (!AccountInfoCalculatorsCache.TryGetValue(accountId, out var calc))
				return;

			calc.UpdateUnrealized(gross, net);
		}

		private void OnAccountStopOut(string accountId)
		{
			// Stop-out first shows a refuse ticket naming the account. The account's orders are
			// then cancelled on every engine, whatever the symbol, and finally each of the
			// account's keepers is called.
			base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(DataChangeUtilities.낛(), DataChangeUtilities.냫() + accountId + DataChangeUtilities.넀()));

			foreach (var orderHolder in orderHolders.Values)
				orderHolder.CancelAccountOrders(accountId);

			if (accountPositionHolders.TryGetValue(accountId, out var accountHolders))
				foreach (var positionHolder in accountHolders)
					positionHolder.낿();
		}

		private static bool OnAccountSelected(SettingItem accountItem, SettingItem assetItem)
		{
			Account account = accountItem.GetValue<Account>();
			if (account == null)
				return false;

			// For a crypto account, the asset selector is shown and filled from its balances. The
			// previous choice is kept if it is still listed; otherwise the first balance is
			// selected.
			if (account is CryptoAccount cryptoAccount)
			{
				assetItem.Visible = true;
				var selector = (SettingItemSelectorLocalized)assetItem;
				selector.Items = cryptoAccount.Balances.Select(b => new SelectItem(b.Asset.Name, b.AssetId)).ToList();
				selector.Value = selector.Items.FirstOrDefault(i => Equals(i.Value, ((SelectItem)selector.Value).Value)) ?? selector.Items.FirstOrDefault();
			}
			else
			{
				// Any other account can only use its account currency, so the selector holds that
				// one item and stays hidden.
				assetItem.Visible = false;
				var selector = (SettingItemSelectorLocalized)assetItem;
				selector.Items = new List<SelectItem> { new SelectItem(account.AccountCurrency.Name, account.AccountCurrency.Id) };
				selector.Value = selector.Items.FirstOrDefault();
			}

			return false;
		}

		private bool OnAssetSelected(SettingItem l, SettingItem aj)
		{
			string assetId = l.GetValue<string>();
			// Unknown asset ids leave the amount field unchanged. Otherwise its step and decimal
			// places follow the asset's MinimumChange.
			if (!dataSource.AssetsDictionary.TryGetValue(assetId, out var assetMessage))
				return false;

			SettingItemDouble amount = (SettingItemDouble)aj;
			amount.Increment = assetMessage.MinimumChange;
			amount.DecimalPlaces = CoreMath.GetValuePrecision((decimal)assetMessage.MinimumChange);

			return false;
		}
		/// <summary>
		/// Only queues the request. Missing settings give a null account id, a null asset id or an
		/// amount of 0, and they are checked later in ProcessBalanceRequests.
		/// </summary>
		private void Deposit(IList<SettingItem> l)
		{
			this.balanceRequests.Enqueue(new PositionKeeping.DepositRequest
			{
				AccountId = l.GetItemByPath(DataChangeUtilities.냝())?.GetValue<Account>()?.Id, 
				Amount = l.GetItemByPath(DataChangeUtilities.냜())?.GetValue<double>() ?? 0, 
				AssetId = l.GetItemByPath(DataChangeUtilities.냻())?.GetValue<string>()
			});
		}
		/// <summary>
		/// Same as Deposit, queuing a withdrawal that ProcessBalanceRequests applies on the next
		/// DOM update.
		/// </summary>
		private void Withdraw(IList<SettingItem> l)
		{
			this.balanceRequests.Enqueue(new PositionKeeping.WithdrawalRequest
			{
				AccountId = l.GetItemByPath(DataChangeUtilities.냝())?.GetValue<Account>()?.Id, 
				Amount = l.GetItemByPath(DataChangeUtilities.냜())?.GetValue<double>() ?? 0, 
				AssetId = l.GetItemByPath(DataChangeUtilities.냻())?.GetValue<string>()
			});
		}
	}
}
