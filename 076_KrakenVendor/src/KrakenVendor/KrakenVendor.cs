/*
 * Adapts an exchange's REST API to the platform's Vendor model by polling. Connect checks the
 * network and creates the API client, and OnConnected wires a day-bar creator and starts three
 * long-running loops that share one cancellation token. Metadata calls fetch through GetResult,
 * which turns an error list or a null result into an error string. GetSymbols seeds the
 * subscriptions dictionary that SubscribeSymbol and UnSubscribeSymbol adjust and the loops read,
 * so it must run before any subscription. Disconnect cancels the token and disposes the client,
 * creator and calculator.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace KrakenVendor
{
    public sealed class KrakenVendor : Vendor
    {
        private const string VendorName = "Kraken";
        private const string ApiVersion = "1";
        private const string BaseUrl = "https://api.kraken.com";

        /// <summary>
        /// Stays null until Connect, so any metadata or history call made before Connect has no
        /// client to use.
        /// </summary>
        private 
			KrakenApiClient apiClient = null;
        /// <summary>
        /// Built in OnConnected; the minute loop and ProcessLast reach it with null-conditional
        /// calls because either may run while it is still null.
        /// </summary>
        private DayBarMessageFromHistoryCreator dayBarCreator;

        private readonly PingMeter 
			pingMeter;
        /// <summary>
        /// Shared by the quote and trade paths: quotes are collected into it first so that later
        /// trades can be given an aggressor flag.
        /// </summary>
        private readonly AggressorFlagCalculator aggressorFlagCalculator;
        /// <summary>
        /// Keyed by symbol id and filled only in GetSymbols; the subscribe and unsubscribe indexers
        /// throw KeyNotFoundException for an id that was never added.
        /// </summary>
        private readonly Dictionary<string, SymbolSubscription> subscriptions;
        /// <summary>
        /// Created per connection in OnConnected; its token is the only stop signal the three
        /// polling loops observe.
        /// </summary>
        private CancellationTokenSource cancellationTokenSource = null;

        /// <summary>
        /// Runs once, before the first instance or static member of the type is used; an exception
        /// thrown here surfaces as TypeInitializationException on every later use of the type.
        /// </summary>
        static KrakenVendor()
        {
            SignatureGuard.EnsureSigned(typeof(Core).Assembly.Location);
            SignatureGuard.EnsureSigned(typeof(KrakenVendor).Assembly.Location);
            AssemblyIdentityGuard.EnsureSameIdentity(typeof(Core).Assembly, typeof(KrakenVendor).Assembly);
        }

        public KrakenVendor()
        {
            // Measures latency against the client's base address; Ping only reads this meter and
            // never touches apiClient.
            pingMeter = new PingMeter(VendorName, KrakenApiClient.BaseUrl);
            aggressorFlagCalculator = new AggressorFlagCalculator();
            subscriptions = new Dictionary<string, SymbolSubscription>();
        }


        public static VendorMetaData GetVendorMetaData()
        {
            // Offers exactly one default connection, built from this assembly with localized
            // description and icon hint keys.
            return new VendorMetaData
            {
                VendorName = "Kraken",
                VendorDescription = loc.key("Integration.Kraken.Description"),
                GetDefaultConnections = () => new List<ConnectionInfo>() { Vendor.CreateDefaultConnectionInfo(typeof(KrakenVendor).Assembly, "Kraken", "Kraken", "Integration.Kraken.ConnectionIconHint", null) }
			};
		}


		public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{

			// Checked before anything is created, so with no network Connect returns a localized
			// failure and apiClient keeps its previous value.
			bool isNetworkAvailable = NetworkInterface.GetIsNetworkAvailable();

			if (!isNetworkAvailable)
			{
				return ConnectionResult.CreateFail(loc.@_("Integration.Kraken.Connection.Error.NoSinternet"));
			}

			apiClient = new KrakenApiClient(100, 0);

			return ConnectionResult.CreateSuccess();
		}


		public override void OnConnected(CancellationToken token)
		{
			// The creator gets this vendor's own LoadHistory and PushMessage, so it can fetch
			// history and emit day bars without any other link back to the vendor.
			dayBarCreator = new DayBarMessageFromHistoryCreator
			{
				LoadHistory = LoadHistory,
				PushMessage = PushMessage
			};
			
			dayBarCreator.Initialize();

			CancellationToken 
			workerToken;

			// A fresh source on every OnConnected; Disconnect cancels and disposes it, which stops
			// all three loops started below.
			cancellationTokenSource = new CancellationTokenSource();
			workerToken = cancellationTokenSource.Token;

			// LongRunning suits these loops because each blocks its thread between polls with
			// Task.Delay(...).Wait.
			Task.Factory.StartNew(() => WorkerFunctionThread2(workerToken), workerToken, TaskCreationOptions.LongRunning, TaskScheduler.Default);
			Task.Factory.StartNew(() => WorkerFunctionThread3(workerToken), workerToken, TaskCreationOptions.LongRunning, TaskScheduler.Default);
			Task.Factory.StartNew(() => WorkerFunctionThread1(workerToken), workerToken, TaskCreationOptions.LongRunning, TaskScheduler.Default);
		}

		public override void Disconnect()
		{
			// The null check lets Disconnect run before OnConnected or twice in a row; clearing
			// the field makes the second call skip cancellation.
			if (cancellationTokenSource != null)
			{
				cancellationTokenSource.Cancel();
				cancellationTokenSource.Dispose();
				cancellationTokenSource = null;
			}

			apiClient?.Dispose();
			dayBarCreator?.Dispose();
			aggressorFlagCalculator.Dispose();
		}


		public override PingResult Ping()
		{
			// Starts as UnableToMeasurePing, so an exception from the meter is only logged at
			// Trace and that state is returned.
			PingResult pingResult = new PingResult()
			{
				State = PingEnum.UnableToMeasurePing
			};

			try
			{
				pingResult.PingTime = pingMeter.MeasurePing();
				// A null ping time from the meter also counts as a failed measurement.
				pingResult.State = pingResult.PingTime !=null ? PingEnum.Success : PingEnum.UnableToMeasurePing;
			}

			catch(Exception e)
			{
				Core.Instance.Loggers.Log(e, null, LoggingLevel.Trace, null);
			}
			return pingResult;
		}


		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			var rules = new List<MessageRule> { new MessageRule { Name = "IncorporatingMedianPricesForKline", Value = false },
				new MessageRule { Name = "IncorporatingStateField", Value = true } };
			return rules;
		}


		public override IList<MessageAsset> GetAssets(CancellationToken token)
		{
			// Unlike LoadHistory, an API error here is rethrown as a plain Exception carrying the
			// joined error text.
			Dictionary<string, KrakenAsset> result = GetResult(apiClient.GetAssets(token), out string error);
			if (!string.IsNullOrEmpty(error)) 
			{ 
				throw new Exception(error);
			}

			// The dictionary key becomes both Id and Name of each asset.
			return result.Select(x => CreateAsset(x.Key, x.Value)).ToList();
		}

		public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
		{
			return new MessageSymbolTypes()
			{
				SymbolTypes = new List<SymbolType>
				{
					SymbolType.Crypto

				}
			};
		}


		public override IList<MessageExchange> GetExchanges(CancellationToken token)
		{
			return new List<MessageExchange>
			{
				new MessageExchange { Id = "Kraken", ExchangeName = "Kraken" }
			};
		}

		public override IList<MessageSymbol> GetSymbols(CancellationToken token)
		{
			// Besides building the symbol list, this loop registers an empty subscription per
			// symbol, which every later subscribe call depends on.
			Dictionary<string, KrakenAssetPair> result = GetResult(apiClient.GetAssetPairs(token), out string error);
			if (!string.IsNullOrEmpty(error))
			{
				throw new Exception(error);
			}
			var symbols = new List<MessageSymbol>();

			foreach (KeyValuePair<string, KrakenAssetPair> keyValuePair in result)
			{

				// Pairs whose key ends in ".d" are neither returned nor registered, so subscribing
				// to them would find no entry.
				if (keyValuePair.Key.EndsWith(".d"))
				{
					continue;
				}

				MessageSymbol symbol = CreateSymbol(keyValuePair.Key, keyValuePair.Value);
				symbols.Add(symbol);
				// Dictionary.Add throws ArgumentException if an id is already present, for example
				// when GetSymbols runs twice on the same instance.
				subscriptions.Add(symbol.Id, new SymbolSubscription());
			}

			//Switch BTC-USD symbol to first position
			MessageSymbol BTCUSD = symbols.FirstOrDefault(x => x.Name == "BTCUSD");

			if(BTCUSD != null)
			{
				symbols.Remove(BTCUSD);
				symbols.Insert(0, BTCUSD);
			}
			
			return symbols;
		}


		public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			// Subscribe types other than these three fall through the switch and change nothing.
			switch (parameters.SubscribeType)
			{
				case SubscribeQuoteType.Quote:
					{
						subscriptions[parameters.SymbolId].AddQuote();
						break;
					}
				case SubscribeQuoteType.Last:
					{
						subscriptions[parameters.SymbolId].AddLast();
						break;
					}
				// Level2 also adds a quote subscriber so that ProcessQuote's Quote minus Level2
				// check can tell pure quote subscribers apart; it also asks the creator to build a
				// day bar from Last history.
				case SubscribeQuoteType.Level2:
					{
						subscriptions[parameters.SymbolId].AddLevel2();
						subscriptions[parameters.SymbolId].AddQuote();
						dayBarCreator.CreateDbFromHistory(parameters.SymbolId, HistoryType.Last);
						break;
					}


			}
		}

		public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			switch (parameters.SubscribeType)
			{

				case SubscribeQuoteType.Quote:
					{
						subscriptions[parameters.SymbolId].RemoveQuote();
						break;
					}
				case SubscribeQuoteType.Last:
					{
						subscriptions[parameters.SymbolId].RemoveLast();
						break;
					}
				// Removes the quote subscriber that the Level2 subscribe added, keeping the two
				// counters balanced; the day bar built on subscribe is left as is.
				case SubscribeQuoteType.Level2:
					{
						subscriptions[parameters.SymbolId].RemoveLevel2();
						subscriptions[parameters.SymbolId].RemoveQuote();
						break;
					}

			}
		}

		public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
		{
			// Tick history is declared for Last only, while time bars allow Last and BidAsk on the
			// listed periods, including a custom 15-day period.
			HistoryMetadata metadata = new HistoryMetadata()
			{
				AllowedAggregations = new[]
				{
					HistoryAggregationIds.Tick,
					HistoryAggregationIds.Time
				},
				AllowedPeriodsHistoryAggregationTime = new[]
				{
					Period.MIN1,
					Period.MIN5,
					Period.MIN15,
					Period.MIN30,
					Period.HOUR1,
					Period.HOUR4,
					Period.DAY1,
					Period.WEEK1,
					new Period(BasePeriod.Day, 15)
				},
				AllowedHistoryTypesHistoryAggregationTime = new[]
				{
					HistoryType.Last,
					HistoryType.BidAsk
				},
				AllowedHistoryTypesHistoryAggregationTick = new[]
				{
					HistoryType.Last
				}
			};
			return metadata;
		}


		public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
		{
			// The aggregation is matched by runtime type; any unmatched aggregation or history
			// type falls through to the empty list at the end.
			switch (requestParameters.Aggregation)
			{
				case HistoryAggregationTick tick:
					{
						switch (tick.HistoryType)
						{
							case HistoryType.Last:
							{
								var historyItemsBar = new List<IHistoryItem>();
								// An API error yields an empty list instead of an exception, so
								// callers cannot tell failure from an empty range.
								KrakenTrades res = GetResult(apiClient.GetTrades(requestParameters.SymbolId, null, requestParameters.CancellationToken), out string error);
								if(!string.IsNullOrEmpty(error))
								{
									return historyItemsBar;
								}

								foreach (KrakenTrade bar in res.Data)
								{
									var time = bar.DateTime;
									// Both range ends are inclusive; trades outside them are
									// dropped one by one, so every returned trade lies in the
									// requested window.
									if (time < requestParameters.FromTime || time > requestParameters.ToTime) continue;
									historyItemsBar.Add(new HistoryItemLast()
									{
										TicksLeft = time.Ticks,
										Price = (double)bar.Price,
										Volume = (double)bar.Volume
									});
								}

								return historyItemsBar;
							}

							case HistoryType.BidAsk:
							{
								var historyItemsTick = new List<IHistoryItem>();
								KrakenTickers res = GetResult(apiClient.GetTickers(requestParameters.SymbolId, null, requestParameters.CancellationToken), out string error);
								if(!string.IsNullOrEmpty(error))
								{
									return historyItemsTick;
								}

								foreach (KrakenTicker ticker in res.Data)
								{
									// The timestamp is cast to int seconds, so any fractional part
									// is truncated before conversion to UTC.
									var time = DateTimeOffset.FromUnixTimeSeconds((int)ticker.Timestamp).UtcDateTime;
									if (time < requestParameters.FromTime || time > requestParameters.ToTime) continue;

									// Forces strictly increasing times: if two tickers share
									// second S, the first keeps its ticks X and the second is
									// stored at X+1, one 100-nanosecond tick later.
									IHistoryItem previous = historyItemsTick.LastOrDefault();
									if (previous != null && time.Ticks <= previous.TicksLeft)
									{
										time = new DateTime(previous.TicksLeft + 1, DateTimeKind.Utc);
									}

									// Sizes are set to zero because only bid and ask prices are
									// taken from the ticker.
									historyItemsTick.Add(new HistoryItemTick()
									{
										TicksLeft = time.Ticks,
										Bid = (double)ticker.Bid,
										Ask = (double)ticker.Ask,
										BidSize = 0,
										AskSize = 0
									});
								}

								return historyItemsTick;
							}
								
						}

						// Reached for tick history types with no case above; control then falls to
						// the final empty list.
						break;
					}


				case HistoryAggregationTime timeBar:
					{
						switch (timeBar.HistoryType)
						{
							case HistoryType.Last:
							{
								var historyItemsBar = new List<IHistoryItem>();

								// Converts the period to whole minutes for the OHLC request: a
								// one-hour period gives 60, a four-hour period 240, a day 1440.
								var interval = (int)(timeBar.Period.Ticks / TimeSpan.TicksPerMinute);
								KrakenOhlc res = GetResult(apiClient.GetOhlc(requestParameters.SymbolId, interval, requestParameters.CancellationToken), out string error);
								if(!string.IsNullOrEmpty(error))
								{
									return historyItemsBar;
								}

								foreach (KrakenOhlcBar bar in res.Data)
								{
									// Bars outside the requested range are skipped; Ticks on the
									// platform bar is filled from the bar's trade count.
									var time = DateTimeOffset.FromUnixTimeSeconds((long)bar.Timestamp).UtcDateTime;
									if (time < requestParameters.FromTime || time > requestParameters.ToTime) continue;
									historyItemsBar.Add(new HistoryItemBar()
									{
										TicksLeft = time.Ticks, 
										Open = (double)bar.Open,  
										High = (double)bar.High, 
										Low = (double)bar.Low, 
										Close = (double)bar.Close, 
										Volume = (double)bar.Volume, 
										Ticks = (long)bar.Count
									});
								}

								return historyItemsBar;
							}
						}

						break;
					}

			}

			return new List<IHistoryItem>();
		}

		/// <summary>
		/// MinimumChange is ten to the minus decimals: an asset with 8 decimals gets 0.00000001.
		/// </summary>
		private static MessageAsset CreateAsset(string name, KrakenAsset asset)
		{
			return new MessageAsset()
			{
				Id = name,
				Name = name,
				MinimumChange = Math.Pow(10.0, -asset.Decimals),
				Description = asset.AlternativeName
			};
		}


		/// <summary>
		/// Lot step, notional step and minimum lot all equal 10^-LotDecimals, and the single tick
		/// size is 10^-PairDecimals; PairDecimals 1 gives a 0.1 tick applying from price 1.
		/// </summary>
		private static MessageSymbol CreateSymbol(string name, KrakenAssetPair symbol)
		{
			const string m_name_trading = "#20.Trading info";
			const string m_name_fees = "#80.Fees";
			const string m_name_fees_maker = "#90.Fees maker";

			MessageSymbol result = new MessageSymbol(name)
			{
				AllowCalculateRealtimeTicks = false,
				AllowAbbreviatePriceByTickSize = true,
				Description = $"{symbol.AssetBase}-{symbol.AssetQuote}",
				ExchangeId = "Kraken",
				HistoryType = HistoryType.Last,
				LotSize = symbol.LotMultiplier,
				LotStep = Math.Pow(10.0, -symbol.LotDecimals),
				NotionalValueStep = Math.Pow(10.0, -symbol.LotDecimals),
				MinLot = Math.Pow(10.0, -symbol.LotDecimals),
				MaxLot = int.MaxValue,
				Name = symbol.AlternativeName,
				ProductAssetId = symbol.AssetBase,
				QuotingCurrencyAssetID = symbol.AssetQuote,
				SymbolType = SymbolType.Crypto,
				VolumeType = SymbolVolumeType.Units,
				QuotingType = SymbolQuotingType.CentsPerUnit,
				VariableTickList = new List<VariableTick>
				{
					new VariableTick(Math.Pow(10.0, -symbol.PairDecimals), 1)
				},
				NettingType = NettingType.OnePosition,
				DeltaCalculationType = DeltaCalculationType.UnderlyingAssetPrice
			};

			// Fixed trading rows use sort indexes 100 to 140; both fee groups restart their own
			// indexes at 10.
			result.SymbolAdditionalInfo = new List<AdditionalInfoItem>();

			result.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
			{
				Id = "MarginCall",
				GroupInfo = m_name_trading,
				NameKey = loc.key("MarginCall"),
				ToolTipKey = loc.key("MarginCall"),
				DataType = ComparingType.Integer,
				Value = symbol.MarginCall,
				SortIndex = 100,
				Hidden = false
			});
			result.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
			{
				Id = "MarginStop",
				GroupInfo = m_name_trading,
				NameKey = loc.key("MarginStop"),
				ToolTipKey = loc.key("MarginStop"),
				DataType = ComparingType.Integer,
				Value = symbol.MarginStop,
				SortIndex = 110,
				Hidden = false
			});
			result.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
			{
				Id = "FeeVolumeCurrency",
				GroupInfo = m_name_trading,
				NameKey = loc.key("FeeVolumeCurrency"),
				ToolTipKey = loc.key("FeeVolumeCurrency"),
				DataType = ComparingType.String,
				Value = symbol.FeeVolumeCurrency,
				SortIndex = 120,
				Hidden = false
			});

			// Leverage rows appear only when the list has entries; values are joined with commas,
			// so 2 and 3 become "2,3".
			if(symbol.LeverageBuy.Length > 0)
			{
				result.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
				{
					Id = "LeverageBuy",
					GroupInfo = m_name_trading,
					NameKey = loc.key("LeverageBuy"),
					ToolTipKey = loc.key("LeverageBuy"),
					DataType = ComparingType.String,
					Value = string.Join(",", symbol.LeverageBuy),
					SortIndex = 130,
					Hidden = false
				});
			}
			if(symbol.LeverageSell.Length > 0)
			{
				result.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
				{
					Id = "LeverageSell",
					GroupInfo = m_name_trading,
					NameKey = loc.key("LeverageSell"),
					ToolTipKey = loc.key("LeverageSell"),
					DataType = ComparingType.String,
					Value = string.Join(",", symbol.LeverageSell),
					SortIndex = 140,
					Hidden = false
				});
			}

			// Each fee row's Id joins the group name with the volume key, so rows stay distinct
			// within a group as long as keys differ.
			if (symbol.Fees != null)
			{
				var index = 10;
				foreach (var fee in symbol.Fees)
				{
					var feeVolumeCurrency = fee.Key.ToString();
					var feeValue = fee.Value.ToString();

					result.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
					{
						Id = m_name_fees + feeVolumeCurrency,
						GroupInfo = m_name_fees,
						SortIndex = index++,
						NameKey = feeVolumeCurrency,
						ToolTipKey = $"{feeVolumeCurrency}: {feeValue}",
						DataType = ComparingType.String,
						Value = feeValue,
						Hidden = false,
					});
				}
			}

			if (symbol.FeesMaker != null)
			{
				var index = 10;
				foreach (var fee in symbol.FeesMaker)
				{
					var feeVolumeCurrency = fee.Key.ToString();
					var feeValue = fee.Value.ToString();

					result.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
					{
						Id = m_name_fees_maker + feeVolumeCurrency,
						GroupInfo = m_name_fees_maker,
						SortIndex = index++,
						NameKey = feeVolumeCurrency,
						ToolTipKey = $"{feeVolumeCurrency}: {feeValue}",
						DataType = ComparingType.String,
						Value = feeValue,
						Hidden = false,
					});
				}
			}
			
			return result;
		}


		private static Quote CreateQuote(string symbolName, KrakenTicker item)
		{
			// Bid and ask sizes are zero, and the time is the ticker timestamp truncated to whole
			// seconds.
			return new Quote(symbolName, (double)item.Bid, 0, (double)item.Ask, 0, DateTimeOffset.FromUnixTimeSeconds((int)item.Timestamp).UtcDateTime);
		}

		private static DOMQuote CreateDomQuote(string symbolName, KrakenOrderBook data)
		{
			// The snapshot time is the newest level timestamp on either side; Max throws
			// InvalidOperationException if either side is empty, which the order-book loop catches
			// and logs.
			return new DOMQuote(symbolName, DateTimeOffset.FromUnixTimeSeconds(Math.Max(data.Bids.Max(x => x.Timestamp), data.Asks.Max(x => x.Timestamp))).UtcDateTime)
			{
				Bids = data.Bids.Select(x => new Level2Quote(QuotePriceType.Bid, symbolName, $"Price: {x.Price}", (double)x.Price, (double)x.Volume, DateTimeOffset.FromUnixTimeSeconds(x.Timestamp).UtcDateTime)).ToList(),
				Asks = data.Asks.Select(x => new Level2Quote(QuotePriceType.Ask, symbolName, $"Price: {x.Price}", (double)x.Price, (double)x.Volume, DateTimeOffset.FromUnixTimeSeconds(x.Timestamp).UtcDateTime)).ToList()
			};
		}

		private static Last CreateLast(string symbolName, KrakenTrade historyItemData)
		{
			return new Last(symbolName, (double)historyItemData.Price, (double)historyItemData.Volume, historyItemData.DateTime);
		}

		/// <summary>
		/// Ticker-based day bars carry only bid and ask; the trade overload below carries only last
		/// price and size.
		/// </summary>
		private static DayBar CreateDayBar(string symbolName, KrakenTicker bar)
		{
			return new DayBar(symbolName, DateTimeOffset.FromUnixTimeSeconds((int)bar.Timestamp).UtcDateTime)
			{
				Bid = (double)bar.Bid,
				Ask = (double)bar.Ask
			};
		}

		private static DayBar CreateDayBar(string symbolName, KrakenTrade bar)
		{
			return new DayBar(symbolName, bar.DateTime)
			{
				Last = (double)bar.Price,
				LastSize = (double)bar.Volume
			};
		}

		/// <summary>
		/// Asks the day-bar creator every 60 seconds whether to refresh; on cancellation the Wait
		/// throws OperationCanceledException outside the try, which ends the task.
		/// </summary>
		private void WorkerFunctionThread1(CancellationToken token)
		{
			while (!token.IsCancellationRequested)
			{
				try
				{
					dayBarCreator?.CheckIfNeedUpdate();
				}
				catch (Exception e)
				{
					Core.Instance.Loggers.Log(e, null, LoggingLevel.Trace, null);
				}

				Task.Delay(TimeSpan.FromSeconds(60), token).Wait(token);
			}
		}

		/// <summary>
		/// Polls once a second, in parallel up to the processor count, every symbol with quote or
		/// trade subscribers. The first successful poll per feed only pushes a day bar from the
		/// newest item and records the time. Later polls keep items with previous time &lt;=
		/// timestamp &lt; now, e.g. previous 100 and now 101 keeps only timestamp 100.
		/// </summary>
		private void WorkerFunctionThread2(CancellationToken token)
		{
			
			while (!token.IsCancellationRequested)
			{
				try
				{
					subscriptions.Where(x => x.Value.Quote > 0 || x.Value.Last > 0).AsParallel().WithDegreeOfParallelism(Environment.ProcessorCount).ForAll(x =>
					{
						if (token.IsCancellationRequested)
							return;

						string currencyPair = x.Key;
						SymbolSubscription item = x.Value;
						try
						{
							long now = new DateTimeOffset(Core.Instance.TimeUtils.DateTimeUtcNow).ToUnixTimeSeconds();

							List<KrakenTimestampedItem> updates = new List<KrakenTimestampedItem>();

							if (item.Quote > 0)
							{
								KrakenTickers r1 = GetResult(apiClient.GetTickers(currencyPair, null, token), out string error);

								if (string.IsNullOrEmpty(error))
								{
									// A zero timestamp marks the first poll for this feed; on an
									// API error it is not advanced, so the next poll covers a
									// wider window.
									if (item.LastQuoteTimestamp != decimal.Zero)
									{
										var candles = r1.Data.Where(val =>
											val.Timestamp < now && val.Timestamp >= item.LastQuoteTimestamp);
										updates.AddRange(candles);
									}
									else
									{
										// Last() throws on an empty list; the inner catch logs it,
										// and the timestamp stays unset so the next poll retries.
										var dayBar = CreateDayBar(currencyPair, r1.Data.Last());
										PushMessage(dayBar);
									}

									item.LastQuoteTimestamp = now;
								}
								else
								{
									Core.Instance.Loggers.Log(error, LoggingLevel.System);
								}
							}

							if (item.Last > 0)
							{
								KrakenTrades r1 = GetResult(apiClient.GetTrades(currencyPair, null, token), out string error);

								if (string.IsNullOrEmpty(error))
								{
									if (item.LastTradeTimestamp != decimal.Zero)
									{
										IEnumerable<KrakenTrade> trades = r1.Data.Where(val =>
											val.Timestamp < now && val.Timestamp >= item.LastTradeTimestamp);
										updates.AddRange(trades);
									}
									else
									{
										var dayBar = CreateDayBar(currencyPair, r1.Data.Last());
										PushMessage(dayBar);
									}

									item.LastTradeTimestamp = now;
								}
								else
								{
									Core.Instance.Loggers.Log(error, LoggingLevel.System);
								}
							}

							// Quotes and trades are merged and sorted by timestamp so the
							// aggressor calculator sees bids and asks before the trades that
							// follow them.
							foreach (KrakenTimestampedItem document in updates.OrderBy(val => val.Timestamp))
							{
								switch (document)
								{
									case KrakenTicker data:
										ProcessQuote(currencyPair, data);
										break;
									case KrakenTrade data:
										ProcessLast(currencyPair, data);
										break;
								}
							}
						}
						catch (Exception e)
						{
							Core.Instance.Loggers.Log(e, null, LoggingLevel.Trace, null);
						}
					});
				}
				catch (Exception e)
				{
					Core.Instance.Loggers.Log(e, null, LoggingLevel.Trace, null);
				}

				Task.Delay(TimeSpan.FromSeconds(1), token).Wait(token);
			}
		}

		/// <summary>
		/// Walks all subscriptions once a second and pushes a full order-book snapshot for each one
		/// with Level2 subscribers; an error on one pair is logged and the loop moves to the next.
		/// </summary>
		private void WorkerFunctionThread3(CancellationToken token)
		{
			while (!token.IsCancellationRequested)
			{
				try
				{
					foreach (KeyValuePair<string, SymbolSubscription> valuePair in subscriptions)
					{
						if (token.IsCancellationRequested)
							return;

						try
						{
							if (valuePair.Value.Level2 != 0)
							{
								string pair = valuePair.Key;

								KrakenOrderBookResult result = GetResult(apiClient.GetOrderBook(pair, null, token), out string error);

								if (!string.IsNullOrEmpty(error))
								{
									Core.Instance.Loggers.Log(error, LoggingLevel.System);
									continue;
								}
								DOMQuote order = CreateDomQuote(pair, result.Data);
								PushMessage(order);
							}
						}
						catch (Exception e)
						{
							Core.Instance.Loggers.Log(e, null, LoggingLevel.Trace, null);
						}
					}
				}
				catch (Exception e)
				{
					Core.Instance.Loggers.Log(e, null, LoggingLevel.Trace, null);
				}

				Task.Delay(TimeSpan.FromSeconds(1), token).Wait(token);
			}
		}

		private void ProcessQuote(string symbolName, KrakenTicker data)
		{

			// The calculator receives every quote before the push decision, so trade flags stay
			// accurate even when quotes are not pushed.
			Quote bidAsk = CreateQuote(symbolName, data);
			aggressorFlagCalculator.CollectBidAsk(bidAsk);
			// Quote and Level2 are subscriber counts. A Level2 subscription adds a quote subscriber
			// too, so quotes are pushed only while quote subscribers outnumber Level2 ones. For
			// example, Quote=2, Level2=1 pushes, while Quote=1, Level2=1 does not. The
			// calculator still receives every quote.
			if (subscriptions[symbolName].Quote - subscriptions[symbolName].Level2 > 0)
			{
				PushMessage(bidAsk);
			}
		}

		private void ProcessLast(string symbolName, KrakenTrade data)
		{
			Last last = CreateLast(symbolName, data);
			// The flag is computed from bids and asks collected so far, which is why the poller
			// feeds updates in timestamp order.
			last.AggressorFlag = aggressorFlagCalculator.CalculateAggressorFlag(last);
			PushMessage(last);
			// The creator returns a day bar only when this trade changes one; until OnConnected
			// sets it, no day bar is produced.
			DayBar dayBar = dayBarCreator?.ProcessLast(last);
			if (dayBar != null)
			{
				PushMessage(dayBar);
			}
		}

		/// <summary>
		/// Errors are checked before the result, so a response carrying both returns default with
		/// the errors joined: errors "A" and "B" give "A, B". A null result gives "Empty result";
		/// on success error stays null.
		/// </summary>
		private static T GetResult<T>(ApiResponse<T> response, out string error)
		{
			error = null;
			if (response.Errors != null && response.Errors.Length != 0)
			{
				error = string.Join(", ", response.Errors);
				return default(T);
			}

			if (response.Result == null)
			{
				error = "Empty result";
				return default(T);
			}

			return response.Result;
		}
	}
}
