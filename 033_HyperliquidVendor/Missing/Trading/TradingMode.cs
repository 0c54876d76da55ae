using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using HyperliquidVendor;
using HyperliquidVendor.Accounts.Responses;
using HyperliquidVendor.Internal;
using HyperliquidVendor.Models;
using HyperliquidVendor.WS.Requests;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HyperliquidVendor.Trading
{
	/// <summary>
	/// Trading-mode client: the info-mode client plus the wallet's account (clearinghouseState), spot balances
	/// (spotClearinghouseState), open orders (frontendOpenOrders), fills of a period, signed actions (order, cancel) posted
	/// to {rest}exchange, and the wallet's streams: order status updates (orderUpdates), new fills (userFills) and the
	/// account as it changes (clearinghouseState).
	/// </summary>
	internal class HyperliquidTradingClient : 낣.HyperliquidInfoClient
	{
		private long lastNonce;
		private readonly ConcurrentDictionary<long, HyperliquidOpenOrder> orders = new();

		/// <summary>An open order changed; an order whose status is not "open" has left.</summary>
		public event Action<HyperliquidOpenOrder> OrderUpdated;

		public event Action<HyperliquidUserFill> Filled;

		/// <summary>The wallet's account (value and positions) as the exchange pushes it after a change.</summary>
		public event Action<HyperliquidClearinghouseState> AccountChanged;

		public string User => Settings.User;

		public bool IsMainnet { get; }

		public HyperliquidTradingClient(낣.HyperliquidVendorSettings settings) : base(settings)
		{
			IsMainnet = settings.IsMainnet;
		}

		/// <summary>
		/// Connects as the info-mode client, then reads the wallet's account: a wallet the exchange does not know fails the
		/// connect with the exchange's answer.
		/// </summary>
		public override bool Connect(IProgress<string> progress, CancellationToken ct, out string errorMessage)
		{
			if (!base.Connect(progress, ct, out errorMessage) || GetAccountState(ct, out errorMessage) == null)
				return false;
			SubscribeUser("orderUpdates", User);
			SubscribeUser("userFills", User);
			SubscribeUser("clearinghouseState", User);
			return true;
		}

		/// <summary>
		/// Status updates change the open orders kept here (those read at connect keep their order type and time in
		/// force); the fills snapshot sent on subscribing is history, not new fills.
		/// </summary>
		protected override void OnChannelMessage(string channel, JToken data)
		{
			switch (channel)
			{
				case "orderUpdates":
					foreach (var update in data.ToObject<HyperliquidOrderUpdate[]>())
					{
						var order = orders.GetOrAdd(update.OrderInfo.Id, _ => new HyperliquidOpenOrder(update));
						order.Update(update);
						if (order.Status != Reserved.OrderStatuses.Open)
							orders.TryRemove(order.Oid, out _);
						OrderUpdated?.Invoke(order);
					}
					break;
				case "userFills":
					var fills = data.ToObject<HyperliquidUserFills>();
					if (fills.IsSnapshot != true)
						foreach (var fill in fills.Trades ?? Array.Empty<HyperliquidUserFill>())
							Filled?.Invoke(fill);
					break;
				case "clearinghouseState":
					if (data?.ToObject<HyperliquidAccountStateResponse>()?.AccountInfo is { } state)
						AccountChanged?.Invoke(state);
					break;
			}
		}

		public HyperliquidClearinghouseState GetAccountState(CancellationToken ct, out string error)
			=> PostInfo(new { type = "clearinghouseState", user = User }, ct, out error)?.ToObject<HyperliquidClearinghouseState>();

		public HyperliquidOpenOrder[] GetOpenOrders(CancellationToken ct, out string error)
		{
			var open = PostInfo(new { type = "frontendOpenOrders", user = User }, ct, out error)?.ToObject<HyperliquidOpenOrder[]>() ?? Array.Empty<HyperliquidOpenOrder>();
			foreach (var order in open)
				orders[order.Oid] = order;
			return open;
		}

		public HyperliquidPosition[] GetSpotBalances(CancellationToken ct, out string error)
			=> PostInfo(new { type = "spotClearinghouseState", user = User }, ct, out error)?.ToObject<HyperliquidSpotAccountResponse>()?.Balances ?? Array.Empty<HyperliquidPosition>();

		public HyperliquidUserFill[] GetFills(DateTime from, DateTime to, CancellationToken ct, out string error)
		{
			long Ms(DateTime t) => new DateTimeOffset(DateTime.SpecifyKind(t, DateTimeKind.Utc)).ToUnixTimeMilliseconds();
			return PostInfo(new HyperliquidWS_SymbolTimeStartEndSymbolName(User, Ms(from), Ms(to)), ct, out error)?.ToObject<HyperliquidUserFill[]>() ?? Array.Empty<HyperliquidUserFill>();
		}

		/// <summary>
		/// One limit order: asset index, side, price and size as exchange decimal strings, reduce-only flag and time in force.
		/// The answer is read by the part's place-order reply converter: the order id, or the exchange's error.
		/// </summary>
		public HyperliquitOrderUpdatesStatusResponse PlaceOrder(int asset, bool isBuy, double price, double size, string tif, bool reduceOnly, out string error)
		{
			var order = new Dictionary<string, object>
			{
				{ "a", asset },
				{ "b", isBuy },
				{ "p", 낣.HyperliquidConverter.FormatValue(price) },
				{ "s", 낣.HyperliquidConverter.FormatAmount(size) },
				{ "r", reduceOnly },
				{ "t", new Dictionary<string, object> { { "limit", new Dictionary<string, object> { { "tif", tif } } } } }
			};
			var action = new Dictionary<string, object>
			{
				{ "type", "order" },
				{ "orders", new[] { order } },
				{ "grouping", "na" }
			};
			return SendAction(action, out error)?.ToObject<HyperliquitOrderUpdatesStatusResponse>();
		}

		public JToken CancelOrder(int asset, long orderId, out string error)
		{
			var action = new Dictionary<string, object>
			{
				{ "type", "cancel" },
				{ "cancels", new[] { new Dictionary<string, object> { { "a", asset }, { "o", orderId } } } }
			};
			return SendAction(action, out error)?["response"]?["data"];
		}

		/// <summary>
		/// Signs the action with the wallet's key and posts it; the nonce is the time in milliseconds, kept increasing.
		/// An answer whose status is not "ok" is an error with the exchange's text; otherwise the whole answer is returned.
		/// </summary>
		private JToken SendAction(Dictionary<string, object> action, out string error)
		{
			long now = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
			long nonce;
			lock (this)
				nonce = lastNonce = Math.Max(now, lastNonce + 1);

			var signature = Converters.AccountSign.SignUserSignedAction(Settings.SecretKey, action, nonce, null, IsMainnet);
			var text = Post("exchange", new Dictionary<string, object> { { "action", action }, { "nonce", nonce }, { "signature", signature } }, CancellationToken.None, out error);
			if (text == null)
				return null;
			var reply = JToken.Parse(text);
			if ((string)reply["status"] != "ok")
			{
				error = reply["response"]?.ToString() ?? text;
				return null;
			}
			return reply;
		}
	}

	/// <summary>
	/// Trading-mode vendor: market data as in Info mode, plus the wallet's account, positions, open orders, and placing
	/// and cancelling limit orders.
	/// </summary>
	internal class HyperliquidTradingVendor : 낣.HyperliquidInfoVendor
	{
		private readonly HyperliquidTradingClient client;
		private readonly HashSet<string> positionIds = new();

		public HyperliquidTradingVendor(HyperliquidTradingClient client) : base(client)
		{
			this.client = client;
			client.OrderUpdated += order => PushMessage(order.Status == Reserved.OrderStatuses.Open ? ToMessage(order) : new MessageCloseOrder { OrderId = order.Oid.ToString() });
			client.Filled += fill => PushMessage(ToTrade(fill));
			client.AccountChanged += OnAccountChanged;
		}

		/// <summary>The account pushed after a change: its value and its positions.</summary>
		private void OnAccountChanged(HyperliquidClearinghouseState state)
		{
			PushMessage(ToAccount(state));
			foreach (var message in ToPositions(state))
				PushMessage(message);
		}

		public override IList<MessageAccount> GetAccounts(CancellationToken token)
		{
			var state = client.GetAccountState(token, out var error);
			if (state == null)
			{
				PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
				return new List<MessageAccount>();
			}
			return new List<MessageAccount> { ToAccount(state) };
		}

		private MessageCryptoAccount ToAccount(HyperliquidClearinghouseState state) => new()
		{
			AccountId = client.User,
			AccountName = client.User,
			AssetId = 낣.HyperliquidConstants.QuoteAsset,
			Balance = state.MarginSummary?.AccountValue ?? 0d
		};

		public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
			=> ToPositions(client.GetAccountState(token, out _)).OfType<MessageOpenPosition>().ToList();

		/// <summary>
		/// The account's open positions, then the closing of those reported before (at connect or in an earlier push) that it
		/// no longer lists.
		/// </summary>
		private List<Message> ToPositions(HyperliquidClearinghouseState state)
		{
			var open = (state?.AssetPositions ?? Array.Empty<HyperliquidAssetPosition>())
				.Select(p => p.Position)
				.Where(p => p != null && p.Size != 0)
				.Select(p => new MessageOpenPosition(p.SymbolName)
				{
					PositionId = p.SymbolName,
					AccountId = client.User,
					Side = p.Size > 0 ? Side.Buy : Side.Sell,
					Quantity = Math.Abs(p.Size),
					OpenPrice = p.EntryPrice,
					LiquidationPrice = p.LiquidationPrice
				})
				.ToList();
			var messages = new List<Message>(open);
			lock (positionIds)
			{
				messages.AddRange(positionIds.Except(open.Select(p => p.PositionId)).Select(id => new MessageClosePosition { PositionId = id }));
				positionIds.Clear();
				positionIds.UnionWith(open.Select(p => p.PositionId));
			}
			return messages;
		}

		/// <summary>
		/// The wallet's spot balances: the part held in orders is reserved.
		/// </summary>
		public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
			=> client.GetSpotBalances(token, out _).Select(b => new MessageCryptoAssetBalances
			{
				AccountId = client.User,
				AssetId = b.SymbolName,
				TotalBalance = b.Total,
				ReservedBalance = b.Hold,
				AvailableBalance = b.Total - b.Hold
			}).ToList();

		public override TradesHistoryMetadata GetTradesMetadata() => new() { AllowLocalStorage = true };

		public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
		{
			var fills = client.GetFills(parameters.From, parameters.To, parameters.CancellationToken, out var error);
			if (error != null)
				PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
			return fills.Select(ToTrade).ToList();
		}

		/// <summary>
		/// A fill: the fee is paid in its fee token, the closed PnL (of a fill closing a position) is in the quote asset.
		/// </summary>
		private MessageTrade ToTrade(HyperliquidUserFill fill) => new(SymbolId(fill.SymbolName))
		{
			TradeId = fill.Id.ToString(),
			OrderId = fill.OrderId.ToString(),
			AccountId = client.User,
			Side = fill.Side == "B" ? Side.Buy : Side.Sell,
			Price = fill.Price,
			Quantity = fill.Size,
			DateTime = fill.Time,
			Fee = new PnLItem { AssetID = fill.FeeToken, Value = -fill.Fee },
			GrossPnl = fill.ClosedPnl is double pnl ? new PnLItem { AssetID = 낣.HyperliquidConstants.QuoteAsset, Value = pnl } : null
		};

		private string SymbolId(string name) => client.SymbolProvider.TryGetSymbolFromName(name, out var symbol) ? symbol.Id : name;

		/// <summary>Limit orders (GTC or IOC), with the Reduce Only checkbox.</summary>
		public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
			=> new List<OrderType> { new Orders.PerpLimitOrder(TimeInForce.GTC, TimeInForce.IOC) };

		public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
			=> client.GetOpenOrders(token, out _).Select(ToMessage).ToList();

		private MessageOpenOrder ToMessage(HyperliquidOpenOrder order)
		{
			return new MessageOpenOrder(SymbolId(order.SymbolName))
			{
				OrderId = order.Oid.ToString(),
				AccountId = client.User,
				OrderTypeId = OrderType.Limit,
				Side = order.Side == "B" ? Side.Buy : Side.Sell,
				Price = order.LimitPx,
				TotalQuantity = order.OrigSz,
				FilledQuantity = order.OrigSz - order.Sz,
				TimeInForce = order.Tif == "Ioc" ? TimeInForce.IOC : TimeInForce.GTC,
				Status = order.OrigSz > order.Sz ? OrderStatus.PartiallyFilled : OrderStatus.Opened,
				LastUpdateTime = order.Time
			};
		}

		/// <summary>
		/// Places a limit order (GTC, or IOC when asked); the answer's first status gives the order id (resting or
		/// filled) or the exchange's error.
		/// </summary>
		public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
		{
			if (!client.SymbolProvider.TryGetSymbolFromId(parameters.SymbolId, out var symbol))
				return TradingOperationResult.CreateError(parameters.RequestId, "Unknown symbol " + parameters.SymbolId);
			if (double.IsNaN(parameters.Price))
				return TradingOperationResult.CreateError(parameters.RequestId, "A limit price is required");

			var tif = parameters.TimeInForce == TimeInForce.IOC ? "Ioc" : "Gtc";
			parameters.AdditionalParameters.TryGetValue(API.WS.HyperliquidOrderExtensions.ReduceOnlyLabel, out bool reduceOnly);
			var reply = client.PlaceOrder(symbol.Index, parameters.Side == Side.Buy, parameters.Price, parameters.Quantity, tif, reduceOnly, out var error);
			if (reply == null || !reply.IsSuccess)
				return TradingOperationResult.CreateError(parameters.RequestId, reply?.Message ?? error ?? "No order status in the answer");

			foreach (var order in client.GetOpenOrders(CancellationToken.None, out _).Where(o => o.Oid.ToString() == reply.Message))
				PushMessage(ToMessage(order));
			return TradingOperationResult.CreateSuccess(parameters.RequestId, reply.Message);
		}

		public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
		{
			var symbolId = parameters.Order?.Symbol?.Id;
			if (symbolId == null || !client.SymbolProvider.TryGetSymbolFromId(symbolId, out var symbol))
				return TradingOperationResult.CreateError(parameters.RequestId, "Unknown symbol " + symbolId);
			if (!long.TryParse(parameters.OrderId, out var orderId))
				return TradingOperationResult.CreateError(parameters.RequestId, "Unknown order " + parameters.OrderId);

			var data = client.CancelOrder(symbol.Index, orderId, out var error);
			var status = data?["statuses"]?.FirstOrDefault();
			if (status == null || status.Type != JTokenType.String || (string)status != "success")
				return TradingOperationResult.CreateError(parameters.RequestId, error ?? (string)status?["error"] ?? status?.ToString());

			PushMessage(new MessageCloseOrder { OrderId = parameters.OrderId });
			return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
		}
	}
}
