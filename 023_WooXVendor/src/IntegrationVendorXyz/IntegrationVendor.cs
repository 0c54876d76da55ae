/*
 * Acts as the market-data side of the vendor: Connect loads symbols and assets from the API vendor
 * into dictionaries, and later requests for symbols, assets, history and subscriptions are
 * answered from them, with unknown ids quietly ignored. OnConnected attaches handlers to the
 * vendor's streaming events, and each handler converts vendor data into platform messages sent
 * through PushMessage. Disconnect empties both dictionaries, detaches the same handlers and
 * disposes the vendor, so it mirrors OnConnected step for step.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Utils;
using Array=Utils.Array;

namespace IntegrationVendorXyz
{

	class IntegrationVendor : Vendor
	{
		private readonly ApiVendor _apiVendor;
		/// <summary>
		/// Keyed by SymbolId. It is filled in Connect and cleared in Disconnect, so lookups in
		/// LoadHistory and the subscribe methods find nothing outside a connection.
		/// </summary>
		protected readonly IDictionary<string, Symbol> _symbols;
		/// <summary>
		/// Keyed by Token, while GetAssets exposes each asset under its BalanceToken.
		/// </summary>
		protected readonly IDictionary<string, Asset> _assets;


		private string connectionName;
		public string ConnectionName
		{
			get => connectionName;
			protected set => connectionName = value;
		}

		public IntegrationVendor(ApiVendor apiVendor)
		{
			this._apiVendor = apiVendor;
			this._assets = new Dictionary<string, Asset>();
			this._symbols = new Dictionary<string, Symbol>();
		}

		public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
			var token = connectRequestParameters.CancellationToken;
			// Each load checks the error text first and cancellation second, so a failure is
			// reported even if cancellation was also requested.
			var symbols = this._apiVendor.GetSymbols(token, out var txtError);
			if (!string.IsNullOrEmpty(txtError))
				return ConnectionResult.CreateFail(txtError);
			if (token.IsCancellationRequested)
				return ConnectionResult.CreateCancelled();
			foreach (var symbol in symbols)
				this._symbols[symbol.SymbolId] = symbol;

			var assets = this._apiVendor.LoadAssets(token, out txtError);
			if (!string.IsNullOrEmpty(txtError))
				return ConnectionResult.CreateFail(txtError);
			if (token.IsCancellationRequested)
				return ConnectionResult.CreateCancelled();

			foreach (var asset in assets)
				this._assets[asset.Token] = asset;


			// The server check runs only after symbols and assets are loaded, so a failed check
			// still leaves both dictionaries filled.
			if (!this._apiVendor.CheckTradingServer(token, out txtError))
				return ConnectionResult.CreateFail(txtError);
			
			return ConnectionResult.CreateSuccess();
		}

		public override void OnConnected(CancellationToken token)
		{
			if (this._apiVendor != null)
			{
				this._apiVendor.OnLast += this.OnLast;
				this._apiVendor.OnQuote += this.OnQuote;
				this._apiVendor.OnMark += this.OnMark;
				this._apiVendor.OnKLine += this.OnKline;
				this._apiVendor.OnDOMQuote += this.OnDOM;
				// The snapshot handler is passed to a subscribe call instead of an event, and
				// Disconnect passes the same method back to unsubscribe.
				this._apiVendor.SubscribeDOMQuote(this.OnDOMSnapshot);
			}
			base.OnConnected(token);
		}

		public override PingResult Ping()
		{
			return new PingResult
			{
				PingTime = this._apiVendor.PingTime,
				RoundTripTime = this._apiVendor.RoundTripTime,
				State = this._apiVendor.IsConnected ? PingEnum.Connected : PingEnum.Disconnected
			};
		}

		public override void Disconnect()
		{
			// Emptying these makes GetSymbols and GetAssets return empty lists until the next
			// Connect.
			this._assets?.Clear();
			this._symbols?.Clear();

			if (this._apiVendor != null)
			{
				this._apiVendor.OnLast -= this.OnLast;
				this._apiVendor.OnQuote -= this.OnQuote;
				this._apiVendor.OnMark -= this.OnMark;
				this._apiVendor.OnKLine -= this.OnKline;
				this._apiVendor.OnDOMQuote -= this.OnDOM;
				this._apiVendor.UnSubscribeDOMQuote(this.OnDOMSnapshot);
				this._apiVendor.Dispose();
			}
			base.Disconnect();
		}

		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			return new List<MessageRule>
			{
				new() {Name = "Multicurrency Support (beta)", Value = false}
			};
		}

		public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
		{
			return new MessageSymbolTypes()
			{
				SymbolTypes = new[]
				{
					SymbolType.Crypto,
					SymbolType.Swap
				}
			};
		}

		public override IList<MessageSymbol> GetSymbols(CancellationToken token)
		{
			var ret = new List<MessageSymbol>();
			foreach (var symbol in this._symbols.Values)
			{
				// ConvertToMsgSymbol returns true for every symbol, so every stored symbol is
				// listed. It reads BaseMax, BaseMin, BaseTick and QuoteTick with .Value, which
				// throws if any of them is empty.
				if (this.ConvertToMsgSymbol(symbol, out var msgSymbol))
					ret.Add(msgSymbol);
			}
			return ret;
		}

		public override IList<MessageAsset> GetAssets(CancellationToken token)
		{
			var ret = new List<MessageAsset>();
			foreach (var asset in this._assets.Values)
			{
				// Assets without Decimals are left out of the result.
				if (this.ConvertToMsgAsset(asset, out var msgAsset))
					ret.Add(msgAsset);
			}
			return ret;
		}

		public override IList<MessageExchange> GetExchanges(CancellationToken token)
		{
			return new List<MessageExchange>
			{
				new() {Id = Const.exchange, ExchangeName = Const.venue}
			};
		}

		public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
		{
			var ret = new HistoryMetadata
			{
				AllowedAggregations = new[]
				{
					Const.HistoryAggregationTime,
					Const.HistoryAggregationTick,
				},
				AllowedPeriodsHistoryAggregationTime = HistoryHelper.GetAllowedCandlePeriods.ToArray(),
				AllowedHistoryTypesHistoryAggregationTime = new[]
				{
					HistoryType.Last
				},
				AllowedHistoryTypesHistoryAggregationTick = new[]
				{
					HistoryType.Last
				},
				DownloadingStep_Tick = TimeSpan.FromHours(1)
			};

			return ret;
		}

		public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
		{
			var ret = new List<IHistoryItem>();

			// An unknown symbol id yields an empty list without calling the vendor.
			if (!this._symbols.TryGetValue(requestParameters.SymbolId, out var symbol))
				return new List<IHistoryItem>();

			switch (requestParameters.Aggregation)
			{
				case HistoryAggregationTick tick:
				{
					var trades = this._apiVendor.GetTradeHistory(symbol, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken, out var txtError);
					if (!string.IsNullOrEmpty(txtError))
					{
						// Errors reach the user as a refused deal ticket, and the method returns
						// an empty list.
						this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(txtError));
						return ret;
					}
					// Tick times are forced to rise strictly. For example, trade ticks 100, 100,
					// 99 become 100, 101, 102. Zero serves as the "no previous trade" marker, so
					// the first trade is never adjusted.
					long lastTicksLeft = 0;
					for (int i = 0; i < trades.Length; i++)
					{
						var trade = trades[i];
						// Time, Price and Qty must have values, because .Value throws on an empty
						// nullable.
						long ticksLeft = trade.Time.Value.Ticks;
						if (lastTicksLeft != 0 && lastTicksLeft >= ticksLeft)
							ticksLeft = lastTicksLeft + 1;
						ret.Add(new HistoryItemLast()
						{
							Price = trade.Price.Value,
							Volume = trade.Qty.Value,
							AggressorFlag = trade.Side.Convert(),
							TicksLeft = ticksLeft
						});
						lastTicksLeft = ticksLeft;
					}
				}
				return ret;
				case HistoryAggregationTime time:
				{
					var candles = this._apiVendor.GetCandleHistory(symbol, time.Period.Convert(), requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken, out var txtError);
					if (!string.IsNullOrEmpty(txtError))
					{
						this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(txtError));
						return ret;
					}

					foreach (var candle in candles)
					{
						var time1 = candle.StartTime;
						// Keeps candles whose start is in the half-open range [FromTime, ToTime):
						// a candle starting exactly at ToTime is dropped, and one at FromTime is
						// kept.
						if (requestParameters.FromTime > time1 || requestParameters.ToTime <= time1)
							continue;
						ret.Add(new HistoryItemBar()
						{
							Close = candle.Close.Value,
							Open = candle.Open.Value,
							High = candle.High.Value,
							Low = candle.Low.Value,
							Volume = candle.Volume.Value,
							TicksLeft = time1.Ticks
						});
					}
				}
				return ret;
			}

			// Reached for any aggregation other than tick or time.
			return new List<IHistoryItem>();
		}

		public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			if (!this._symbols.TryGetValue(parameters.SymbolId, out var symbol))
				return;

			// Subscribe types other than these four are ignored.
			switch (parameters.SubscribeType)
			{
				case SubscribeQuoteType.Quote:
					this._apiVendor.SubscribeQuote(symbol);
					break;
				case SubscribeQuoteType.Level2:
					this._apiVendor.SubscribeLevel2(symbol);
					break;
				case SubscribeQuoteType.Last:
					this._apiVendor.SubscribeLast(symbol);
					break;
				case SubscribeQuoteType.Mark:
					this._apiVendor.SubscribeMark(symbol);
					break;
			}
		}

		public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			if (!this._symbols.TryGetValue(parameters.SymbolId, out var symbol))
				return;

			switch (parameters.SubscribeType)
			{
				case SubscribeQuoteType.Quote:
					this._apiVendor.UnSubscribeQuote(symbol);
					break;
				case SubscribeQuoteType.Level2:
					this._apiVendor.UnSubscribeLevel2(symbol);
					break;
				case SubscribeQuoteType.Last:
					this._apiVendor.UnSubscribeLast(symbol);
					break;
				case SubscribeQuoteType.Mark:
					this._apiVendor.UnSubscribeMark(symbol);
					break;
			}
		}

		private void OnLast(Symbol symbol, VendorLast last)
		{
			this.PushMessage(new TradingPlatform.BusinessLayer.Last(symbol.SymbolId, last.Price.Value, last.Qty.Value, last.Time.Value)
			{
				AggressorFlag = last.Side.Convert()
			});
		}

		private void OnMark(Symbol symbol, VendorMark last)
		{
			this.PushMessage(new Mark(symbol.SymbolId, last.Time, last.Price.Value, double.NaN));
		}

		/// <summary>
		/// Builds a daily bar from the candle plus optional open interest and funding rate. Missing
		/// fields default to 0, and Change stays 0 unless both Open and Close are present.
		/// </summary>
		private void OnKline(Symbol symbol, VendorKLine kLine, VendorOpenInterest openInterest, VendorFundingRate fundingRate, bool isLive)
		{
			DayBar message = new DayBar(symbol.SymbolId, kLine.Time)
			{
				Open = kLine.Open ?? 0,
				High = kLine.High ?? 0,
				Low = kLine.Low ?? 0,
				Volume = kLine.Volume ?? 0,
				Trades = kLine.Count ?? 0,
				Change = 0
			};
			if (kLine.Open.HasValue)
			{
				message.Open = kLine.Open.Value;
				if (kLine.Close.HasValue)
				{
					// Last is set only for live updates, so a non-live candle reports its change
					// without moving the last price.
					if (isLive)
						message.Last = kLine.Close.Value;
					message.Change = kLine.Close.Value - message.Open;
					// For example, Open 200 and Close 210 give Change 10 and ChangePercentage 5.
					// An Open of 0 divides by zero and yields an infinite or NaN percentage.
					message.ChangePercentage = message.Change * 100 / message.Open;
				}
			}
			if (kLine.High.HasValue)
				message.High = kLine.High.Value;
			if (kLine.Low.HasValue)
				message.Low = kLine.Low.Value;
			if (kLine.Volume.HasValue)
				message.Volume = kLine.Volume.Value;
			if (kLine.Count.HasValue)
				message.Trades = kLine.Count.Value;

			// Open interest and funding rate are set only when their object and price are both
			// present.
			if (openInterest != null && openInterest.Price.HasValue)
				message.OpenInterest = openInterest.Price.Value;
			if (fundingRate != null && fundingRate.Price.HasValue)
				message.FundingRate = fundingRate.Price.Value;
			this.PushMessage(message);
		}

		private void OnQuote(Symbol symbol, VendorQuote quote)
		{
			this.PushMessage(new Quote(symbol.SymbolId, quote.BidPrice.Value, quote.BidSize.Value, quote.AskPrice.Value, quote.AskSize.Value, quote.Time));
		}

		private void OnDOM(Symbol symbol, VendorDOMQuote quote)
		{
			// The DOM is stamped with the platform clock, not a vendor time. Each level array is
			// read as [price, quantity].
			DateTime utcNow = Core.Instance.TimeUtils.DateTimeUtcNow;
			DOMQuote dom = new DOMQuote(symbol.SymbolId, utcNow);
			foreach (double[] numArray in quote.Asks)
				dom.Asks.Add(this.ConvertLevel2(symbol, numArray[0], numArray[1], QuotePriceType.Ask, utcNow));
			foreach (double[] numArray in quote.Bids)
				dom.Bids.Add(this.ConvertLevel2(symbol, numArray[0], numArray[1], QuotePriceType.Bid, utcNow));
			this.PushMessage((Message)dom);
		}

		/// <summary>
		/// Unlike OnDOM, the snapshot sends each level as its own Level2Quote message instead of
		/// one DOMQuote.
		/// </summary>
		private void OnDOMSnapshot(Symbol symbol, VendorDOMQuote quote)
		{
			DateTime utcNow = Core.Instance.TimeUtils.DateTimeUtcNow;
			foreach (double[] numArray in quote.Asks)
				this.PushMessage((Message)this.ConvertLevel2(symbol, numArray[0], numArray[1], QuotePriceType.Ask, utcNow));
			foreach (double[] numArray in quote.Bids)
				this.PushMessage((Message)this.ConvertLevel2(symbol, numArray[0], numArray[1], QuotePriceType.Bid, utcNow));
		}

		private bool ConvertToMsgSymbol(Symbol symbol, out MessageSymbol msgSymbol)
		{
			ETypeInstrument vendorType = symbol.SymbolType;
			// Description joins the base and quote assets, so BaseAsset "BTC" and QuoteAsset
			// "USDT" give "BTC/USDT". LotStep and NotionalValueStep both come from BaseTick, and
			// prices use one variable tick built from QuoteTick.
			msgSymbol = new MessageSymbol(symbol.SymbolId)
			{
				SymbolType = vendorType.Convert(),
				Name = symbol.Name,
				Description = symbol.BaseAsset + "/" + symbol.QuoteAsset,
				ProductAssetId = symbol.BaseAsset,
				QuotingCurrencyAssetID = symbol.QuoteAsset,
				ExchangeId = Const.exchange,
				HistoryType = HistoryType.Last,
				LotSize = 1,
				MaxLot = symbol.BaseMax.Value,
				MinLot = symbol.BaseMin.Value,
				LotStep = symbol.BaseTick.Value,
				NotionalValueStep = symbol.BaseTick.Value,
				AllowCalculateRealtimeChange = false,
				AllowCalculateRealtimeTicks = false,
				AllowCalculateRealtimeVolume = false,
				AllowAbbreviatePriceByTickSize = true,
				VariableTickList = new List<VariableTick>() {new(symbol.QuoteTick.Value, 1)}
			};

			// msgSymbol was just created, so this is always true.
			return msgSymbol != null;
		}

		private bool ConvertToMsgAsset(Asset asset, out MessageAsset msgAsset)
		{
			msgAsset = new MessageAsset()
			{
				Id = asset.BalanceToken,
				Name = asset.BalanceToken,
			};

			// Returns false before MinimumChange is set, and GetAssets then drops the asset.
			if (!asset.Decimals.HasValue)
				return false;

			// The minimum change is 10 to the power of minus Decimals, so Decimals 8 gives
			// 0.00000001.
			msgAsset.MinimumChange = Math.Pow(10, -asset.Decimals.Value);
			return msgAsset != null;
		}

		private Level2Quote ConvertLevel2(Symbol symbol, double price, double qty, QuotePriceType type, DateTime time)
		{
			// The level id is the price followed by ".ask" or ".bid", so each price and side pair
			// maps to one level; for example, an ask at 101.5 becomes "101.5.ask". The price is
			// formatted with the current culture.
			string text = price + "." + (type == QuotePriceType.Ask ? "ask" : "bid");
			return new Level2Quote(type, symbol.SymbolId, text, price, qty, time)
			{
				Closed = qty == 0.0
			};
		}
	}

}
