/*
 * Connects a spot account to the trading platform. After the base connection it loads working spot
 * accounts, their balances and open orders into three dictionaries, and the platform's queries
 * read from those dictionaries. Live order, trade and balance updates, subscribed in the
 * constructor, keep the dictionaries current and are forwarded as platform messages. Orders are
 * placed and cancelled through the API, and a modify is a cancel followed by a new place. Balance
 * messages carry BTC and USD totals taken from a cross-rate cache that ticker refreshes fill. The
 * getters return empty lists until Connect has run, because the dictionaries start empty.
 */
namespace HuobiGlobalFullVendor.Spot
{
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using HuobiGlobalFullVendor.API;
using HuobiGlobalFullVendor.Common;

internal class HuobiGlobalSpotTradingVendor : HuobiGlobalVendorBase
{
	/// <summary>
	/// Spot accounts in the Working state, keyed by account id, filled only by Connect. Order
	/// placement refuses any account id that is not in here, and balance updates for unknown
	/// accounts are ignored.
	/// </summary>
	private readonly IDictionary<string, HuobiAccount> accounts;
	/// <summary>
	/// Balances keyed first by account id and then by currency. Connect fills it from the balance
	/// call and OnBalanceUpdate replaces single entries later.
	/// </summary>
	private readonly IDictionary<string, IDictionary<string, HuobiBalance>> balances;
	/// <summary>
	/// Orders still open, keyed by order id. Connect seeds it, Submitted or partially filled
	/// updates set entries, and fills or cancels remove them.
	/// </summary>
	private readonly IDictionary<string, MessageOpenOrder> openOrders;
	private readonly HuobiGlobalSpotApi api;
	private readonly string spotAccountName;

	public HuobiGlobalSpotTradingVendor(HuobiGlobalSpotApi connector, string name) : base(connector)
	{
		this.api = connector;
		this.spotAccountName = name;
		// The handlers are subscribed before the dictionaries are created in the lines below. Any
		// update that arrives during those few lines would find the fields still null.
		this.api.Subscribe((Action<HuobiOrderUpdate>)this.OnOrderUpdate);
		this.api.Subscribe((Action<HuobiTradeUpdate>)this.OnTradeUpdate);
		this.api.Subscribe((Action<HuobiBalanceUpdate>)this.OnBalanceUpdate);
		this.openOrders = new Dictionary<string, MessageOpenOrder>();
		this.accounts = new Dictionary<string, HuobiAccount>();
		this.balances = new Dictionary<string, IDictionary<string, HuobiBalance>>();
	}

	public override ConnectionResult Connect(ConnectRequestParameters t, CancellationTokenSource @as)
	{
		// The account, balance and order calls below run only after the base connection reports
		// Connected. A cancelled or failed base result is passed back unchanged.
		ConnectionResult init = base.Connect(t, @as);
		if (init.Cancelled || init.State != ConnectionState.Connected)
		{
			return init;
		}
		CancellationToken cancellationToken = t.CancellationToken;
		HuobiAccount[] array = this.api.GetAccounts(cancellationToken, out var errMsg);
		if (!string.IsNullOrEmpty(errMsg))
		{
			return ConnectionResult.CreateFail(errMsg, null);
		}
		if (cancellationToken.IsCancellationRequested)
		{
			return ConnectionResult.CreateCancelled(Texts.DefaultText());
		}
		if (@as.IsCancellationRequested)
		{
			return ConnectionResult.CreateCancelled(Texts.DefaultText());
		}
		// Only accounts that are in the Working state and map to the spot type are kept. All
		// others are dropped, so later calls never see them.
		foreach (HuobiAccount account in array)
		{
			if (account.State == HuobiAccountState.Working && HuobiConverter.GetAccountType(account) == HoubiGlobalSpotAccountType.Spot)
			{
				this.accounts[account.Id] = account;
			}
		}
		// Here the rates are refreshed before this call loads its balances. The balance messages
		// RefreshRates pushes therefore cover only balances already held, while the dictionary's
		// cached balances get their totals when later messages are built.
		this.RefreshRates();
		foreach (HuobiAccount item in this.accounts.Values)
		{
			if (cancellationToken.IsCancellationRequested)
			{
				return ConnectionResult.CreateCancelled(Texts.DefaultText());
			}
			if (@as.IsCancellationRequested)
			{
				return ConnectionResult.CreateCancelled(Texts.DefaultText());
			}
			// The error message from the balance call is checked before the balances are read.
			HuobiBalanceResult balanceResult = this.api.GetBalance(item, cancellationToken, out errMsg);
			if (!string.IsNullOrEmpty(errMsg) || balanceResult == null)
			{
				return ConnectionResult.CreateFail(string.IsNullOrEmpty(errMsg) ? Texts.UnknownError() : errMsg, null);
			}
			// The per-account dictionary is reused if it already exists, so entries from a
			// previous connect are updated in place rather than replaced.
			if (!this.balances.TryGetValue(item.Id, out var value))
			{
				value = new Dictionary<string, HuobiBalance>();
				this.balances[item.Id] = value;
			}
			foreach (HuobiBalanceItem item2 in balanceResult.List)
			{
				if (!value.TryGetValue(item2.Currency, out var value2))
				{
					value2 = new HuobiBalance
					{
						Currency = item2.Currency,
						AccountId = item.Id
					};
					value[item2.Currency] = value2;
				}
				// Each currency can arrive as two list entries, one for the tradable amount and
				// one for the frozen amount. Only these two types change the record, and any other
				// type leaves it as it is.
				switch (item2.Type)
				{
				case HuobiBalanceType.Trade:
					value2.Available = item2.Balance;
					break;
				case HuobiBalanceType.Frozen:
					// The total adds the frozen amount to whatever Available holds at this moment.
					// For example, with a trade entry of 3 read earlier and a frozen entry of 1,
					// the total is 4. This relies on the Trade entry for the currency coming
					// before its Frozen entry in the list.
					value2.Balance = item2.Balance + value2.Available;
					break;
				}
			}
		}
		HuobiOpenOrder[] array2 = this.api.GetOpenOrders(cancellationToken, out errMsg);
		if (!string.IsNullOrEmpty(errMsg))
		{
			return ConnectionResult.CreateFail(errMsg, null);
		}
		if (cancellationToken.IsCancellationRequested)
		{
			return ConnectionResult.CreateCancelled(Texts.DefaultText());
		}
		if (@as.IsCancellationRequested)
		{
			return ConnectionResult.CreateCancelled(Texts.DefaultText());
		}
		HuobiOpenOrder[] array3 = array2;
		foreach (HuobiOpenOrder order in array3)
		{
			// Open orders are keyed by id, so an order that is already known is overwritten and
			// not added twice.
			this.openOrders[order.Id] = CreateOpenOrderMessage(order);
		}
		return ConnectionResult.CreateSuccess(Texts.DefaultText(), null);
	}

	public override IList<MessageAsset> GetAssets(CancellationToken token)
	{
		// The base assets are indexed by id, and then every currency that appears in any account's
		// balances is added if it is missing. A currency held in several accounts yields one
		// asset.
		Dictionary<string, MessageAsset> dictionary = base.GetAssets(token).ToDictionary((MessageAsset t) => t.Id, (MessageAsset t) => t);
		foreach (IDictionary<string, HuobiBalance> value2 in this.balances.Values)
		{
			foreach (HuobiBalance value in value2.Values)
			{
				if (!dictionary.ContainsKey(value.Currency))
				{
					MessageAsset item = base.CreateAsset(value.Currency, null);
					dictionary[item.Id] = item;
				}
			}
		}
		return dictionary.Values.ToList();
	}

	public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
	{
		List<MessageCryptoAssetBalances> list = new List<MessageCryptoAssetBalances>();
		// Emits one message per account and currency pair, so the same currency held in two
		// accounts gives two messages.
		foreach (IDictionary<string, HuobiBalance> value3 in this.balances.Values)
		{
			foreach (HuobiBalance value in value3.Values)
			{
				list.Add(CreateBalanceMessage(value));
			}
		}
		return list;
	}

	public override IList<MessageAccount> GetAccounts(CancellationToken token)
	{
		return (from t in this.accounts.Values
			select CreateAccountMessage(t)).ToList();
	}

	public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
	{
		return this.openOrders.Values.ToList();
	}

	public override IList<MessageTrade> GetTradesHistory(TradesHistoryRequestParameters t, float @as, float bo)
	{
		List<MessageTrade> list = new List<MessageTrade>();
		CancellationToken cancellationToken = t.CancellationToken;
		if (cancellationToken.IsCancellationRequested)
		{
			return list;
		}
		DateTime from = t.From;
		DateTime to = t.To;
		// The start of the range is clamped to 120 days before now. If the clamped start is later
		// than the end, an empty list is returned without any request.
		DateTime value = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow - TimeSpan.FromDays(120.0);
		if (from < value)
		{
			from = value;
		}
		if (from > to)
		{
			return list;
		}
		// The range is cut into 48-hour pieces. Each piece is requested separately for every
		// symbol, so there are interval count times symbol count calls.
		Interval<DateTime>[] array = DateTimeIntervalExtensions.Split(new Interval<DateTime>(from, to), TimeSpan.FromHours(48.0), false).ToArray();
		HuobiSymbol[] array2 = this.GetSymbols().ToArray();
		bool flag = true;
		// This is the progress step for each request. For example, with @as = 0, bo = 100, 10
		// intervals and 5 symbols, each request advances progress by 2.
		float num = (bo - @as) / (float)array.Length / (float)array2.Length;
		float num2 = @as;
		for (int i = 0; i < array.Length; i++)
		{
			if (!flag)
			{
				break;
			}
			Interval<DateTime> interval = array[i];
			for (int j = 0; j < array2.Length; j++)
			{
				t.Progress?.Report(num2);
				HuobiSymbol symbol = array2[j];
				string error;
				HuobiTradeHistoryItem[] array3 = this.api.GetTrades(symbol, interval.From, interval.To, cancellationToken, out error);
				if (cancellationToken.IsCancellationRequested)
				{
					// Cancellation or an API error stops both loops. The trades collected so far
					// are still returned and progress is set to bo.
					flag = false;
					break;
				}
				if (!string.IsNullOrEmpty(error))
				{
					// An error is shown as a refused deal ticket instead of being thrown, and the
					// history gathered so far is still returned.
					PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
					flag = false;
					break;
				}
				num2 += num;
				if (array3 == null)
				{
					continue;
				}
				HuobiTradeHistoryItem[] array4 = array3;
				foreach (HuobiTradeHistoryItem o in array4)
				{
					if (o == null)
					{
						continue;
					}
					// Trades are filtered against the requested bounds in t, not the clamped
					// start. A trade can only be included if it falls inside a requested 48-hour
					// piece and inside the original range.
					if (o.TradeTime >= t.From && o.TradeTime <= t.To)
					{
						list.Add(this.CreateTradeMessage(o));
					}
				}
			}
		}
		t.Progress?.Report(bo);
		return list;
	}

	public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters t, float @as, float bo)
	{
		return base.GetOrdersHistory(t, @as, bo);
	}

	public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
	{
		return this.PlaceOrderInternal(parameters);
	}

	public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
	{
		// Cancel is done first, and the place step runs only when it succeeds. If the new
		// placement then fails, the original order stays cancelled and the error from placement is
		// returned.
		TradingOperationResult tradingOperationResult = this.CancelOrderInternal(parameters.RequestId, parameters.OrderId, parameters.CancellationToken);
		if (tradingOperationResult.Status == TradingOperationResultStatus.Success)
		{
			tradingOperationResult = this.PlaceOrderInternal(parameters);
		}
		return tradingOperationResult;
	}

	public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
	{
		return this.CancelOrderInternal(parameters.RequestId, parameters.OrderId, parameters.CancellationToken);
	}

	private TradingOperationResult PlaceOrderInternal(OrderRequestParameters t)
	{
		// Starts as an unknown-error result. An unknown symbol or an order type other than market
		// or limit returns this result unchanged.
		TradingOperationResult result = TradingOperationResult.CreateError(t.RequestId, Texts.UnknownError());
		if (this.accounts.ContainsKey(t.Account.Id))
		{
			if (!this.SymbolsById.TryGetValue(t.SymbolId, out var value))
			{
				return result;
			}
			HuobiPlaceOrderRequest request;
			string orderTypeId = t.OrderTypeId;
			if (orderTypeId == Texts.MarketOrderType())
			{
				double quantity = t.Quantity;
				// A market buy is sent as an amount of quote currency. For example, 2 units at an
				// ask of 100 becomes 200, rounded to the symbol's amount precision. If no quote is
				// available, the quantity is sent as given.
				if (t.Side == Side.Buy && this.api.TryGetQuote(value, out var ask, out var bid))
				{
					quantity = Math.Round(t.Quantity * ask, (int)value.AmountPrecision);
				}
				request = HuobiPlaceOrderRequest.CreateMarket(value, t.Account.Id, quantity, t.Side, t.TimeInForce);
			}
			else if (orderTypeId == Texts.LimitOrderType())
			{
				// The limit option is read from the visible additional parameters and passed
				// through to the limit request.
				bool limitOption = SettingItemExtensions.GetVisibleValue<bool>(t.AdditionalParameters, Texts.LimitOrderOptionParameter());
				request = HuobiPlaceOrderRequest.CreateLimit(value, t.Account.Id, t.Price, t.Quantity, t.Side, t.TimeInForce, limitOption);
			}
			else
			{
				return result;
			}
			// A request type left unset means the time-in-force and order-type pair has no
			// exchange counterpart. The error message names both values.
			if (!request.Type.HasValue)
			{
				result = TradingOperationResult.CreateError(t.RequestId, $"{Texts.UnsupportedOrderPrefix()}{t.TimeInForce}{Texts.UnsupportedOrderMiddle()}{t.OrderTypeId}{Texts.UnsupportedOrderSuffix()}");
				return result;
			}
			// The explicit order comment takes priority over the comment parameter, and either one
			// becomes the tag inside the client order id.
			string text = (!string.IsNullOrEmpty(t.Comment) ? t.Comment : SettingItemExtensions.GetVisibleValue<string>(t.AdditionalParameters, Texts.CommentParameter()));
			request.ClientOrderId = this.CreateClientOrderId(text);
			string text2 = this.api.PlaceOrder(request, t.CancellationToken, out var errMsg);
			// On success the result carries the order id returned by the API. An error is passed
			// through FormatError so a symbol limit message can be shown instead.
			result = ((!string.IsNullOrEmpty(errMsg)) ? TradingOperationResult.CreateError(t.RequestId, FormatError(errMsg, t.Symbol)) : TradingOperationResult.CreateSuccess(t.RequestId, text2));
		}
		else
		{
			result = TradingOperationResult.CreateError(t.RequestId, $"{Texts.AccountNotAllowedPrefix()}{t.Account.Name}{Texts.AccountNotAllowedMiddle()}{t.Symbol.Name}{Texts.AccountNotAllowedSuffix()}");
		}
		return result;
	}

	private TradingOperationResult CancelOrderInternal(long t, string @as, CancellationToken bo)
	{
		TradingOperationResult result = TradingOperationResult.CreateError(t, Texts.UnknownError());
		// The outcome depends only on whether an error message comes back. The open-order
		// dictionary is not changed here and is left to the order update that follows.
		this.api.CancelOrder(@as, bo, out var errMsg);
		if (!string.IsNullOrEmpty(errMsg))
		{
			result = TradingOperationResult.CreateError(t, errMsg);
		}
		else
		{
			result = TradingOperationResult.CreateSuccess(t, @as);
		}
		return result;
	}

	private void OnBalanceUpdate(HuobiBalanceUpdate t)
	{
		// Updates for accounts that Connect did not keep are ignored, so the dictionaries never
		// gain entries for them.
		if (!this.accounts.ContainsKey(t.AccountId))
		{
			return;
		}
		MessageCryptoAssetBalances messageCryptoAssetBalances = CreateBalanceMessage(t);
		if (!this.balances.TryGetValue(t.AccountId, out var value))
		{
			value = new Dictionary<string, HuobiBalance>();
			this.balances[t.AccountId] = value;
		}
		// The update object itself is stored as the balance, keyed by the asset id of the message
		// built from it, and it replaces any earlier record for that currency.
		value[messageCryptoAssetBalances.AssetId] = t;
		// The totals from CreateBalanceMessage are recomputed here through a BTC-based route
		// before the message is pushed.
		this.UpdateTotals(messageCryptoAssetBalances);
		PushMessage(messageCryptoAssetBalances);
	}

	private void OnTradeUpdate(HuobiTradeUpdate t)
	{
		PushMessage(this.CreateTradeMessage(t));
	}

	private void OnOrderUpdate(HuobiOrderUpdate order)
	{
		MessageOrderHistory messageOrderHistory = null;
		MessageOpenOrder messageOpenOrder = null;
		MessageCloseOrder messageCloseOrder = null;
		// Statuses other than the listed ones produce no messages and leave the dictionary
		// unchanged.
		switch (order.Status)
		{
		case HuobiSpotOrderState.Submitted:
			messageOpenOrder = this.CreateOrderMessage(order);
			messageOrderHistory = new MessageOrderHistory(messageOpenOrder);
			this.openOrders[order.Id] = messageOpenOrder;
			break;
		case HuobiSpotOrderState.Filled:
		case HuobiSpotOrderState.PartialFilled:
			// Fill and cancel updates are acted on only for orders already in the dictionary. The
			// cached account id is copied in because the update is not relied on to carry it.
			if (this.openOrders.TryGetValue(order.Id, out var value))
			{
				order.AccountId = value.AccountId;
				messageOrderHistory = new MessageOrderHistory(this.CreateOrderMessage(order));
				// A default update time is replaced with the current UTC time so the history entry
				// has a usable timestamp.
				if (messageOrderHistory.LastUpdateTime == default(DateTime))
				{
					messageOrderHistory.LastUpdateTime = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
				}
				if (order.Status == HuobiSpotOrderState.Filled)
				{
					messageCloseOrder = new MessageCloseOrder
					{
						OrderId = order.Id
					};
					this.openOrders.Remove(messageCloseOrder.OrderId);
				}
				else
				{
					messageOpenOrder = this.CreateOrderMessage(order);
					this.openOrders[order.Id] = messageOpenOrder;
				}
			}
			break;
		case HuobiSpotOrderState.Canceled:
		case HuobiSpotOrderState.PartialCanceled:
			if (this.openOrders.TryGetValue(order.Id, out var value2))
			{
				order.AccountId = value2.AccountId;
				messageOrderHistory = new MessageOrderHistory(this.CreateOrderMessage(order));
				if (order.Status == HuobiSpotOrderState.Canceled || order.Status == HuobiSpotOrderState.PartialCanceled)
				{
					messageCloseOrder = new MessageCloseOrder
					{
						OrderId = order.Id
					};
					this.openOrders.Remove(messageCloseOrder.OrderId);
				}
			}
			break;
		}
		// Messages are pushed in this fixed order: the open-order state first, then the history
		// entry, then the close.
		if (messageOpenOrder != null)
		{
			PushMessage(messageOpenOrder);
		}
		if (messageOrderHistory != null)
		{
			PushMessage(messageOrderHistory);
		}
		if (messageCloseOrder != null)
		{
			PushMessage(messageCloseOrder);
		}
	}

	protected override void RefreshRates()
	{
		// The ticker request has its own 10-second timeout that is independent of any connect
		// token.
		CancellationTokenSource cancellationTokenSource = new CancellationTokenSource(TimeSpan.FromSeconds(10.0));
		HuobiTicker[] array = this.api.GetTickers(cancellationTokenSource.Token, out var errMsg);
		// A ticker error is only logged. The method then returns before the cached balance
		// messages are pushed again.
		if (!string.IsNullOrEmpty(errMsg))
		{
			TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(errMsg, LoggingLevel.System, Texts.LoggerName());
			return;
		}
		HuobiTicker[] array2 = array;
		for (int i = 0; i < array2.Length; i++)
		{
			HuobiTicker ticker = array2[i];
			if (this.SymbolsByName.TryGetValue(ticker.Symbol, out var value))
			{
				// Each ticker's close price is recorded as the rate between the symbol's base and
				// quote currency. Tickers whose symbol is not known by name are skipped.
				this.CrossRateCache.ProcessPrice(value.BaseCurrency, value.QuoteCurrency, ticker.Close);
			}
		}
		foreach (IDictionary<string, HuobiBalance> value2 in this.balances.Values)
		{
			foreach (HuobiBalance value3 in value2.Values)
			{
				PushMessage(this.CreateBalanceMessage(value3));
			}
		}
	}

	private MessageAccount CreateAccountMessage(HuobiAccount t)
	{
		// Spot accounts take the name given to the constructor. Any other type is named by its
		// enum description plus a suffix.
		string accountName = ((HuobiConverter.GetAccountType(t) == HoubiGlobalSpotAccountType.Spot) ? this.spotAccountName : (EnumExtensions.GetDescription(HuobiConverter.GetAccountType(t)) + Texts.AccountNameSuffix()));
		return new MessageCryptoAccount
		{
			AssetId = Texts.AccountAssetId(),
			AccountId = t.Id,
			NettingType = NettingType.NoPositions,
			AccountName = accountName
		};
	}

	private MessageCryptoAssetBalances CreateBalanceMessage(HuobiBalance t)
	{
		MessageCryptoAssetBalances messageCryptoAssetBalances = new MessageCryptoAssetBalances
		{
			AccountId = t.AccountId,
			AssetId = t.Currency,
			AvailableBalance = t.Available,
			TotalBalance = t.Balance,
			ReservedBalance = t.Balance - t.Available
		};
		decimal num = default(decimal);
		decimal num2 = default(decimal);
		// The USD value is the total times the currency's USD rate, and the BTC value divides that
		// by the BTC to USD rate. For example, 2 units at 50 give 100 USD, and at 25000 per BTC
		// that is 0.004 BTC. Without a USD rate both totals stay 0.
		if (this.CrossRateCache.TryGetCrossRate(t.Currency, Texts.UsdAssetId(), out var rate))
		{
			num2 = (decimal)messageCryptoAssetBalances.TotalBalance * (decimal)rate;
		}
		if (this.CrossRateCache.TryGetCrossRate(Texts.BtcAssetId(), Texts.UsdAssetId(), out rate))
		{
			num = num2 / (decimal)rate;
		}
		messageCryptoAssetBalances.TotalInBTC = Convert.ToDouble(num);
		messageCryptoAssetBalances.TotalInUSD = Convert.ToDouble(num2);
		return messageCryptoAssetBalances;
	}

	private MessageOpenOrder CreateOpenOrderMessage(HuobiOpenOrder t)
	{
		MessageOpenOrder messageOpenOrder = new MessageOpenOrder(t.SymbolId)
		{
			AccountId = t.AccountId.ToString(),
			Price = Convert.ToDouble(t.Price),
			TotalQuantity = Convert.ToDouble(t.Amount),
			FilledQuantity = Convert.ToDouble(t.FilledAmount),
			OrderId = t.Id.ToString(),
			OrderTypeId = HuobiConverter.GetOrderTypeId(t.OriginalOrderType),
			TimeInForce = HuobiConverter.GetTimeInForce(t.OriginalOrderType),
			Status = OrderStatus.Opened,
			Side = HuobiConverter.GetSideFromOrderType(t.OriginalOrderType),
			LastUpdateTime = DateTimeOffset.FromUnixTimeMilliseconds(t.CreatedAt).DateTime,
			Comment = this.GetCommentFromClientOrderId(t.ClientOrderId)
		};
		// Only stop-limit orders get a trigger price, taken from the order's stop price.
		if (messageOpenOrder.OrderTypeId == Texts.StopLimitOrderType())
		{
			messageOpenOrder.TriggerPrice = Convert.ToDouble(t.StopPrice);
		}
		return messageOpenOrder;
	}

	private MessageOpenOrder CreateOrderMessage(HuobiOrderUpdate t)
	{
		MessageOpenOrder messageOpenOrder = new MessageOpenOrder(t.Symbol)
		{
			AccountId = t.AccountId,
			OrderId = t.Id.ToString(),
			OrderTypeId = HuobiConverter.GetOrderTypeId(t.OriginalOrderType),
			TimeInForce = HuobiConverter.GetTimeInForce(t.OriginalOrderType),
			Status = HuobiConverter.GetOrderStatus(t.Status)
		};
		// The trade price is used when the update has one, otherwise the order price. The average
		// fill price is 0 when no trade price is present.
		messageOpenOrder.Price = t.TradePrice ?? t.Price;
		messageOpenOrder.AverageFillPrice = t.TradePrice ?? 0.0;
		HoubiGlobalSide? side = t.Side;
		// An explicit side is used when the update has one, otherwise the side is derived from the
		// original order type.
		messageOpenOrder.Side = (side.HasValue ? HuobiConverter.GetSide(side.GetValueOrDefault()) : HuobiConverter.GetSideFromOrderType(t.OriginalOrderType));
		// The total quantity prefers the order value, then the size, then 0.
		messageOpenOrder.TotalQuantity = t.OrderValue ?? (t.Size ?? 0.0);
		messageOpenOrder.FilledQuantity = t.ExecAmt ?? 0.0;
		messageOpenOrder.Comment = this.GetCommentFromClientOrderId(t.ClientOrderId);
		DateTime? lastUpdateTime = t.LastActTime;
		// The update time prefers the last action time, then the trade time, then the create time,
		// and falls back to the default DateTime if all are missing.
		messageOpenOrder.LastUpdateTime = ((!lastUpdateTime.HasValue) ? (t.TradeTime ?? t.CreateTime.GetValueOrDefault()) : lastUpdateTime.GetValueOrDefault());
		return messageOpenOrder;
	}

	private MessageTrade CreateTradeMessage(HuobiTrade t)
	{
		return new MessageTrade
		{
			AccountId = t.AccountId ?? this.accounts.Values.FirstOrDefault()?.Id ?? string.Empty,
			OrderId = t.OrderId.ToString(),
			OrderTypeId = HuobiConverter.GetOrderTypeId(t.OriginalOrderType),
			SymbolId = t.Symbol,
			Price = (t.Price ?? 0.0),
			Quantity = (t.Size ?? 0.0),
			TradeId = t.TradeId.ToString(),
			Side = (t.Side.HasValue ? HuobiConverter.GetSide(t.Side.GetValueOrDefault()) : HuobiConverter.GetSideFromOrderType(t.OriginalOrderType)),
			Comment = this.GetCommentFromClientOrderId(t.ClientOrderId),
			DateTime = t.TradeTime.GetValueOrDefault(),
			Fee = new PnLItem
			{
				AssetID = t.FeeCurrency,
				Value = t.Fee
			}
		};
	}

	private void UpdateTotals(MessageCryptoAssetBalances t)
	{
		decimal num = default(decimal);
		decimal num2 = default(decimal);
		// The BTC value comes from the asset's direct BTC rate, and the USD value is that BTC
		// value times the BTC to USD rate. For example, 2 units at 0.01 BTC give 0.02 BTC, and at
		// 25000 that is 500 USD. Without the BTC rate both totals stay 0.
		if (this.CrossRateCache.TryGetCrossRate(t.AssetId, Texts.BtcAssetId(), out var rate))
		{
			num = (decimal)t.TotalBalance * (decimal)rate;
		}
		if (this.CrossRateCache.TryGetCrossRate(Texts.BtcAssetId(), Texts.UsdAssetId(), out rate))
		{
			num2 = num * (decimal)rate;
		}
		t.TotalInBTC = Convert.ToDouble(num);
		t.TotalInUSD = Convert.ToDouble(num2);
	}

	private string FormatError(string apiError, Symbol s)
	{
		if (string.IsNullOrEmpty(apiError))
		{
			return Texts.UnknownError();
		}
		// The replacement text is used only when the error contains the limit marker and the
		// symbol carries the matching info item. Otherwise the API text is returned unchanged.
		if (apiError.Contains(Texts.SymbolLimitErrorMarker()) && s.AdditionalInfo != null && s.AdditionalInfo.TryGetItem(Texts.SymbolLimitInfoKey(), out var info))
		{
			return $"{Texts.SymbolLimitErrorPrefix()}{info.Value}";
		}
		return apiError;
	}

	private string CreateClientOrderId(string userProvidedTag = null)
	{
		// The result is capped at 64 characters. A long user tag is cut at the end, so the prefix
		// is kept but the tag's tail may be lost.
		int num = 64;
		string text = (string.IsNullOrEmpty(userProvidedTag) ? $"{Texts.ClientOrderIdPrefix()}{Guid.NewGuid()}" : (Texts.ClientOrderIdPrefix() + userProvidedTag));
		if (text.Length <= num)
		{
			return text;
		}
		return text.Substring(0, num);
	}

	private string? GetCommentFromClientOrderId(string? sourceTag)
	{
		// Every occurrence of the prefix is replaced with the default text to recover the comment.
		// A null tag gives a null comment.
		return (!(sourceTag == null)) ? sourceTag.Replace(Texts.ClientOrderIdPrefix(), Texts.DefaultText()) : null;
	}
}
}
