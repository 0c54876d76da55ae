/*
 * Connects the platform to the derivatives API. Connect opens the API connection, loads the symbol
 * list, keeps each valid symbol in allSymbols and adds a built index symbol for each valid
 * perpetual. Assets, symbols, history and subscriptions all look ids up in that dictionary, so
 * they find nothing until Connect has filled it. History comes back in backward pages of candles.
 * Subscriptions go to different API streams depending on the symbol kind, and the last price,
 * funding and mark handlers set up in the constructor turn pushed data into platform messages.
 */
namespace CryptoComVendor.API
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.Threading;
	using global::CryptoComVendor.API.Common;
	using global::CryptoComVendor.API;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Integration;
	using TradingPlatform.BusinessLayer.Utils;

	internal class CryptoComDerivativesVendor : CryptoComVendorBase
	{
		protected const string DerivativeInstrumentType = "derivative";

		private readonly CryptoComDerivativesApi api;
		/// <summary>
		/// Keyed by symbol id and filled only in Connect; it holds both exchange symbols and the
		/// index symbols built from perpetuals.
		/// </summary>
		protected Dictionary<string, CryptoComDerivativesSymbol> allSymbols;

		/// <summary>
		/// Nine periods, from one minute up to one day.
		/// </summary>
		protected override Period[] AllowedPeriods
		{
			get
			{
				return new Period[9]
				{
					Period.MIN1,
					Period.MIN5,
					Period.MIN15,
					Period.MIN30,
					Period.HOUR1,
					Period.HOUR2,
					Period.HOUR4,
					Period.HOUR12,
					Period.DAY1
				};
			}
		}

		public CryptoComDerivativesVendor(CryptoComDerivativesApi u)
			: base(u)
		{
			api = u;
			api.AddHandler(new LastPriceHandler(OnLastPrice));
			api.AddHandler(new FundingHandler(OnFunding));
			api.AddHandler(new MarkPriceHandler(OnMarkPrice));
			allSymbols = new Dictionary<string, CryptoComDerivativesSymbol>();
		}

		public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
			CancellationToken cancellationToken = connectRequestParameters.CancellationToken;
			// If the API gives no error text, the generic connection-failed string is reported
			// instead.
			if (!api.Connect(connectRequestParameters.CancellationToken, out string error))
			{
				return ConnectionResult.CreateFail(error ?? VendorStrings.ConnectionFailed(), null);
			}
			CryptoComDerivativesSymbol[] loadedSymbols = api.LoadSymbols(cancellationToken, out error);
			// A failed load is detected by a non-empty error string, not by the returned array.
			if (!string.IsNullOrEmpty(error))
			{
				return ConnectionResult.CreateFail(error, null);
			}
			foreach (CryptoComDerivativesSymbol symbol in loadedSymbols)
			{
				// Invalid symbols are dropped, and a repeated id overwrites the earlier entry.
				if (symbol.IsValidSymbol)
				{
					allSymbols[symbol.Id] = symbol;
					if (TryCreateIndexSymbol(symbol, out CryptoComDerivativesSymbol indexSymbol))
					{
						allSymbols[indexSymbol.Id] = indexSymbol;
					}
				}
			}
			return ConnectionResult.CreateSuccess(VendorStrings.ConnectionSuccess(), null);
		}

		public override void Disconnect()
		{
			api.RemoveHandler(new LastPriceHandler(OnLastPrice));
			api.RemoveHandler(new FundingHandler(OnFunding));
			api.RemoveHandler(new MarkPriceHandler(OnMarkPrice));
			api.Disconnect();
			base.Disconnect();
		}

		public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
		{
			return new MessageSymbolTypes
			{
				SymbolTypes = new List<SymbolType>
				{
					SymbolType.Swap,
					SymbolType.Futures,
					SymbolType.Indexes
				}
			};
		}

		public override IList<MessageAsset> GetAssets(CancellationToken token)
		{
			// Each symbol adds its base and formatted quote currency, and Distinct removes
			// repeats; for example, two symbols quoted in the same currency yield that asset only
			// once.
			return allSymbols.Values.SelectMany(symbol => new string[] { symbol.BaseCurrency, symbol.FormattedQuoteCurrencyName }).Distinct().Select(asset => CreateMessageAsset(asset))
				.ToList();
		}

		public override IList<MessageSymbol> GetSymbols(CancellationToken token)
		{
			return allSymbols.Values.Select(symbol => CreateMessageSymbol(symbol)).ToList();
		}

		public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
		{
			if (!allSymbols.TryGetValue(requestParameters.SymbolId, out CryptoComDerivativesSymbol symbol))
			{
				return new List<IHistoryItem>();
			}
			HistoryAggregation aggregation = requestParameters.Aggregation;
			HistoryAggregationTime historyAggregationTime = aggregation as HistoryAggregationTime;
			// Tick aggregation and any aggregation that is not time-based return an empty list.
			if (aggregation is HistoryAggregationTick || historyAggregationTime == null)
			{
				return new List<IHistoryItem>();
			}
			List<IHistoryItem> list = new List<IHistoryItem>();
			Period period = base.GetSupportedPeriod(historyAggregationTime.Period);
			// The range is split by a 12-day span and the pieces are reversed, so fetching starts
			// from the newest piece and moves back in time.
			Interval<DateTime>[] intervals = Enumerable.Reverse(new Interval<DateTime>(requestParameters.FromTime, requestParameters.ToTime).Split(TimeSpan.FromDays(12.0), false))
				.ToArray();
			foreach (Interval<DateTime> interval in intervals)
			{
				bool hasMore = true;
				DateTime to = interval.To;
				while (hasMore)
				{
					// Each request asks for at most 300 candles between the piece start and the
					// current upper bound.
					CryptoComCandle[] candles = api.GetCandles(symbol, CryptoComPeriodConverter.ToInterval(period), interval.From, to, 300, requestParameters.CancellationToken, out string error);
					if (!string.IsNullOrEmpty(error))
					{
						PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
						// On error the bars gathered so far are reversed and returned ascending.
						list.Reverse();
						return list;
					}
					// The page is read from its last candle to its first, so the list grows
					// newest-first. This relies on candles[0] being the oldest candle in the page.
					for (int i = candles.Length - 1; i >= 0; i--)
					{
						CryptoComCandle candle = candles[i];
						// Reaching a candle older than FromTime ends this piece.
						if (candle.TimeUtc < requestParameters.FromTime)
						{
							hasMore = false;
							break;
						}
						// Candles newer than ToTime are skipped, but the scan goes on to older
						// ones.
						if (requestParameters.ToTime >= candle.TimeUtc)
						{
							list.Add(new HistoryItemBar
							{
								Close = candle.Close,
								Open = candle.Open,
								High = candle.High,
								Low = candle.Low,
								Volume = candle.Volume,
								TicksLeft = candle.TimeUtc.Ticks
							});
						}
					}
					if (candles.Length == 0)
					{
						break;
					}
					// The next page ends at this page's oldest candle.
					to = candles[0].TimeUtc;
					if (hasMore)
					{
						// Only a full page of 300 suggests more data. A page of 120 ends the
						// piece, and once FromTime has been passed the flag stays false.
						hasMore = candles.Length == 300;
					}
				}
			}
			// Reversing the newest-first list returns the bars in ascending time order.
			list.Reverse();
			return list;
		}

		public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			// Unknown ids are ignored without a message.
			if (!allSymbols.TryGetValue(parameters.SymbolId, out CryptoComDerivativesSymbol symbol))
			{
				return;
			}
			// Index symbols take only Last, served from the index price stream. Other symbols take
			// quotes, level 2, trades and mark price.
			switch (parameters.SubscribeType)
			{
			case SubscribeQuoteType.Quote:
				if (!symbol.IsIndex)
				{
					((CryptoComApiBase)api).SubscribeQuotes((CryptoComSymbol)symbol, false);
				}
				break;
			case SubscribeQuoteType.Level2:
				if (!symbol.IsIndex)
				{
					((CryptoComApiBase)api).SubscribeLevel2(symbol, false);
				}
				break;
			case SubscribeQuoteType.Last:
				if (symbol.IsIndex)
				{
					api.SubscribeIndexPrice((CryptoComPricedSymbol)symbol, false);
				}
				else
				{
					((CryptoComApiBase)api).SubscribeTrades((CryptoComSymbol)symbol, false);
				}
				break;
			case SubscribeQuoteType.Mark:
				if (!symbol.IsIndex)
				{
					api.SubscribeMarkPrice((CryptoComPricedSymbol)symbol, false);
				}
				break;
			}
		}

		public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			if (!allSymbols.TryGetValue(parameters.SymbolId, out CryptoComDerivativesSymbol symbol))
			{
				return;
			}
			// Mirrors SubscribeSymbol, except that Mark is unsubscribed without checking IsIndex.
			switch (parameters.SubscribeType)
			{
			case SubscribeQuoteType.Quote:
				if (!symbol.IsIndex)
				{
					api.UnsubscribeQuotes(symbol, false);
				}
				break;
			case SubscribeQuoteType.Level2:
				if (!symbol.IsIndex)
				{
					api.UnsubscribeLevel2(symbol, false);
				}
				break;
			case SubscribeQuoteType.Last:
				if (symbol.IsIndex)
				{
					api.UnsubscribeIndexPrice(symbol, false);
				}
				else
				{
					((CryptoComApiBase)api).UnsubscribeTrades(symbol, false);
				}
				break;
			case SubscribeQuoteType.Mark:
				api.UnsubscribeMarkPrice(symbol, false);
				break;
			}
		}

		private void OnLastPrice(CryptoComSymbol symbol, CryptoComLastPrice lastPrice)
		{
			// The pushed Last carries a size of 0.0.
			PushMessage(new Last(symbol.Id, lastPrice.Price, 0.0, lastPrice.Time));
		}

		private void OnFunding(CryptoComSymbol symbol, CryptoComFunding funding)
		{
			// A symbol update is pushed only for a known id whose funding is new or whose rate has
			// changed. CreateMessageSymbol stores the funding on the cached symbol, so a second
			// push at the same rate is dropped.
			if (allSymbols.TryGetValue(symbol.Id, out CryptoComDerivativesSymbol derivativesSymbol) && (derivativesSymbol.Funding == null || derivativesSymbol.Funding.Price != funding.Price))
			{
				PushMessage(CreateMessageSymbol(derivativesSymbol, funding));
			}
		}

		private void OnMarkPrice(CryptoComSymbol symbol, CryptoComMarkPrice markPrice)
		{
			PushMessage(new Mark(symbol.Id, markPrice.Time, markPrice.Price, double.NaN));
		}

		/// <summary>
		/// Expects PriceTickSize and QuantityTickSize to have values, because Nullable.Value throws
		/// when they are null. The quantity tick is used for the minimum lot, the lot step and the
		/// notional step.
		/// </summary>
		private MessageSymbol CreateMessageSymbol(CryptoComDerivativesSymbol symbol)
		{
			MessageSymbol messageSymbol = new MessageSymbol(symbol.Id)
			{
				Description = symbol.BaseCurrency + VendorStrings.PairSeparator() + symbol.FormattedQuoteCurrencyName,
				ProductAssetId = symbol.BaseCurrency,
				QuotingCurrencyAssetID = symbol.FormattedQuoteCurrencyName,
				ExchangeId = VendorStrings.ExchangeId(),
				HistoryType = HistoryType.Last,
				MinLot = symbol.QuantityTickSize.Value,
				LotSize = 1.0,
				NotionalValueStep = symbol.QuantityTickSize.Value,
				LotStep = symbol.QuantityTickSize.Value,
				AllowCalculateRealtimeChange = false,
				AllowCalculateRealtimeTicks = false,
				AllowCalculateRealtimeVolume = false,
				AllowAbbreviatePriceByTickSize = true,
				VariableTickList = new List<VariableTick>
				{
					new VariableTick(symbol.PriceTickSize.Value, 1.0)
				},
				SymbolAdditionalInfo = new List<AdditionalInfoItem>()
			};
			// IsFuture is checked first; other symbols map to Swap for perpetuals, to Indexes for
			// index symbols and to Unknown otherwise.
			if (symbol.IsFuture)
			{
				messageSymbol.Name = symbol.DisplayName;
				messageSymbol.Root = symbol.BaseCurrency;
				messageSymbol.ExpirationDate = symbol.ExpirationDate;
				messageSymbol.SymbolType = SymbolType.Futures;
			}
			else
			{
				messageSymbol.SymbolType = (symbol.IsPerpetual ? SymbolType.Swap : (symbol.IsIndex ? SymbolType.Indexes : SymbolType.Unknown));
				messageSymbol.Name = symbol.DisplayName;
			}
			return messageSymbol;
		}

		/// <summary>
		/// With null funding this returns the plain symbol. Otherwise it adds funding rate and
		/// funding time items and stores the funding on the cached symbol, which is what OnFunding
		/// compares against.
		/// </summary>
		private MessageSymbol CreateMessageSymbol(CryptoComDerivativesSymbol symbol, CryptoComFunding funding)
		{
			MessageSymbol messageSymbol = CreateMessageSymbol(symbol);
			if (funding != null)
			{
				if (messageSymbol.SymbolAdditionalInfo == null)
				{
					messageSymbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>();
				}
				symbol.Funding = funding;
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
				{
					GroupInfo = VendorStrings.FundingGroup(),
					Id = VendorStrings.FundingRateId(),
					NameKey = VendorStrings.FundingRateKey(),
					ToolTipKey = VendorStrings.FundingRateKey(),
					DataType = ComparingType.Double,
					Value = funding.Price,
					SortIndex = 100
				});
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
				{
					GroupInfo = VendorStrings.FundingGroup(),
					Id = VendorStrings.FundingTimeId(),
					NameKey = VendorStrings.FundingTimeKey(),
					ToolTipKey = VendorStrings.FundingTimeKey(),
					DataType = ComparingType.DateTime,
					Value = funding.Time,
					SortIndex = 100
				});
			}
			return messageSymbol;
		}

		/// <summary>
		/// Only perpetuals get an index. Its id is the base currency, the formatted quote currency
		/// and the index suffix. It is not tradable and copies the tick sizes, which
		/// CreateMessageSymbol needs to have values.
		/// </summary>
		private bool TryCreateIndexSymbol(CryptoComDerivativesSymbol symbol, out CryptoComDerivativesSymbol indexSymbol)
		{
			indexSymbol = null;
			if (!symbol.IsPerpetual)
			{
				return false;
			}
			string id = symbol.BaseCurrency + symbol.FormattedQuoteCurrencyName + VendorStrings.IndexSymbolSuffix();
			indexSymbol = new CryptoComDerivativesSymbol
			{
				Id = id,
				DisplayName = id,
				InstrumentType = VendorStrings.IndexInstrumentType(),
				BaseCurrency = symbol.BaseCurrency,
				QuoteCurrency = symbol.FormattedQuoteCurrencyName,
				Underlying = symbol.Underlying,
				IsTradable = false,
				PriceTickSize = symbol.PriceTickSize,
				QuantityDecimals = symbol.QuantityDecimals,
				QuantityTickSize = symbol.QuantityTickSize
			};
			return true;
		}

		protected override void UpdateDayBarChange(DayBar dayBar, CryptoComTicker ticker)
		{
			// Change24 is read as a fraction and Change is derived from the last price: 0.025
			// becomes 2.5 percent, and with a last price of 40000 the change is 2.5 * 40000 / 100
			// = 1000. A null Change24 throws.
			dayBar.ChangePercentage = ticker.Change24.Value * 100.0;
			if (ticker.LastPrice.HasValue)
			{
				dayBar.Change = dayBar.ChangePercentage * ticker.LastPrice.Value / 100.0;
			}
		}

		internal override bool ContainsSymbol(string symbolId)
		{
			return allSymbols.ContainsKey(symbolId);
		}

		internal override CryptoComSymbol GetSymbolById(string symbolId)
		{
			// Unknown ids return null.
			if (allSymbols.TryGetValue(symbolId, out CryptoComDerivativesSymbol value))
			{
				return value;
			}
			return null;
		}
	}
}
