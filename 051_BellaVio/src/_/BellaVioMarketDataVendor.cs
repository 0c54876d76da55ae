/*
 * Adapts the client's market data to the platform's Vendor contract. It connects the client and
 * applies its optional update-rate limit, then fetches symbol, futures and option definitions. It
 * also loads trade and bar history and turns pushed trades, quotes, depth levels and daily
 * statistics into platform messages. Handlers are registered in OnConnected and removed in
 * Disconnect, which also clears every cache. Known exchanges and asset currencies make each
 * exchange and asset message go out once per connection, and option series wait in a cache from
 * GetOptionSeries until GetStrikes takes them. Bar history is merged from indicator series, and
 * its gap up to the requested end is filled from finer data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using BellaVio.Contracts;
using BellaVio.Data;
using BellaVio.Internal;
using BellaVio.API.Symbols;
using BellaVio.Handlers;

namespace 낭{
internal class BellaVioMarketDataVendor:Vendor
	{
		/// <summary>
		/// Carries every request, subscription and handler registration made by this vendor.
		/// </summary>
		private readonly ValratecMqttClient client;
		/// <summary>
		/// Exchange names already announced through MessageExchange, so AddExchange pushes each one
		/// only once until Disconnect clears the set.
		/// </summary>
		private readonly HashSet<string> knownExchanges;
		/// <summary>
		/// Currency codes already announced through MessageAsset, so AddAsset pushes each one only
		/// once per connection.
		/// </summary>
		protected readonly HashSet<string> assetCurrencies;
		/// <summary>
		/// Keyed by symbol id and filled by GetFutureContracts and 낿. Only the first definition
		/// seen for an id is kept, and later ones do not replace it.
		/// </summary>
		protected readonly IDictionary<string,ISymbolInfo> symbolCache;
		/// <summary>
		/// Two levels: underlier id, then series id (underlier + separator + group), then the
		/// options of that series. GetOptionSeries fills it and GetStrikes drains it.
		/// </summary>
		protected readonly IDictionary<string,IDictionary<string,IList<낭냒>>> optionSeries;

		public BellaVioMarketDataVendor(ValratecMqttClient client)
		{
			this.client=client;
			this.symbolCache=new Dictionary<string,ISymbolInfo>();
			this.optionSeries=new Dictionary<string,IDictionary<string,IList<낭냒>>>();
			this.knownExchanges=new HashSet<string>();
			this.assetCurrencies=new HashSet<string>();
		}
		/// <summary>
		/// Steps run in a fixed order. A connect failure returns its error first, then cancellation
		/// is checked, and only after that is the optional rate limit applied. Success is reported
		/// only if every step passed.
		/// </summary>
		public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
			CancellationToken token=connectRequestParameters.CancellationToken;
			string error;
			if(!this.client.Connect(token,out error))
			{
				return ConnectionResult.CreateFail(error);
			}
			if(token.IsCancellationRequested)
			{
				return ConnectionResult.CreateCancelled(a.v.냦());
			}
			if(this.client.ClientSettings.MaxUpdatesPerSecond.HasValue)
			{
				// The rate limit is sent only when the settings hold a value. Its failure comes
				// back through the out error, not a return value, hence the IsNullOrEmpty check
				// below.
				this.client.SetMaxUpdatesPerSecond(this.client.ClientSettings.MaxUpdatesPerSecond.Value,token,out error);
				if(token.IsCancellationRequested)
				{
					return ConnectionResult.CreateCancelled(a.v.냦());
				}
				if(!string.IsNullOrEmpty(error))
				{
					return ConnectionResult.CreateFail(error);
				}
			}
			return ConnectionResult.CreateSuccess(a.v.냦());
		}
		/// <summary>
		/// Each handler wraps the OnMarketData overload whose parameters match that handler's
		/// delegate signature, so one method name serves trades, quotes, depth snapshots, single
		/// levels and daily statistics.
		/// </summary>
		public override void OnConnected(CancellationToken token)
		{
			if(this.client!=null)
			{
				this.client.AddHandler(new SymbolEventHandler(this.OnMarketData));
				this.client.AddHandler(new QuoteReceivedHandler(this.OnMarketData));
				this.client.AddHandler(new ItemsReceivedHandler(this.OnMarketData));
				this.client.AddHandler(new ItemReceivedHandler(this.OnMarketData));
				this.client.AddHandler(new SymbolUpdateHandler(this.OnMarketData));
			}
			base.OnConnected(token);
		}
		public override void Disconnect()
		{
			if(this.client!=null)
			{
				this.client.RemoveHandler(new SymbolEventHandler(this.OnMarketData));
				this.client.RemoveHandler(new QuoteReceivedHandler(this.OnMarketData));
				this.client.RemoveHandler(new ItemsReceivedHandler(this.OnMarketData));
				this.client.RemoveHandler(new ItemReceivedHandler(this.OnMarketData));
				this.client.RemoveHandler(new SymbolUpdateHandler(this.OnMarketData));
				this.client.Disconnect();
			}
			// Clearing these sets lets a later connection announce exchanges and assets again and
			// start with empty symbol and option caches.
			this.assetCurrencies?.Clear();
			this.knownExchanges?.Clear();
			this.symbolCache?.Clear();
			if(this.optionSeries!=null)
			{
				// The inner series lists are cleared before the outer map so that no option lists
				// stay filled after the cache is dropped.
				foreach(IDictionary<string,IList<낭냒>> series in this.optionSeries.Values)
				{
					series.Clear();
				}
				this.optionSeries.Clear();
			}
		}
		public override PingResult Ping()
		{
			return new PingResult
			{
				State=(this.client.IsConnected?PingEnum.Connected:PingEnum.Disconnected),
				RoundTripTime=this.client.RoundTripTime
			};
		}
		/// <summary>
		/// Returns one rule with its value set to false. The rule name comes from a helper call.
		/// </summary>
		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			return new List<MessageRule>
			{
				new MessageRule
				{
					Name=a.v.냳(),
					Value=false
				}
			};
		}
		/// <summary>
		/// Starts from the base symbol list and adds the futures of every configured exchange
		/// group. The exchange is written onto each future before its id is collected, and the
		/// definitions are then loaded in one batch through 낿.
		/// </summary>
		public override IList<MessageSymbol> GetSymbols(CancellationToken token)
		{
			IList<MessageSymbol> symbols=base.GetSymbols(token);
			List<string> list=new List<string>();
			try
			{
				foreach(KeyValuePair<string,string[]> kv in global::낒.ExchangeGroups.FuturesGroups)
				{
					foreach(string group in kv.Value)
					{
						FuturesSymbol[] futures=this.client.GetFutures(group,kv.Key,token);
						if(futures!=null)
						{
							foreach(FuturesSymbol future in futures)
							{
								future.Exchange=kv.Key;
								list.Add(future.SymbolId);
							}
						}
					}
				}
				symbols.AddRange(this.낿(list,token));
			}
			catch(Exception ex)
			{
				Core.Instance.Loggers.Log(ex,a.v.넋());
			}
			return symbols;
		}
		public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
		{
			return new MessageSymbolTypes
			{
				SymbolTypes=new List<SymbolType>
				{
					SymbolType.Unknown,
					SymbolType.Futures,
					SymbolType.Options
				}
			};
		}
		public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
		{
			List<MessageSymbolInfo> list=new List<MessageSymbolInfo>();
			// Asks for at most 100 matches. If LiquidSymbolInfos is present, only that list is
			// used and SymbolInfos is ignored, even when it is non-null.
			SearchResult result=this.client.SearchSymbols(requestParameters.FilterName,100,requestParameters.CancellationToken);
			if(result!=null)
			{
				if(result.LiquidSymbolInfos!=null)
				{
					foreach(ExchangeSymbol info in result.LiquidSymbolInfos)
					{
						this.AddExchange(info.Exchange);
						list.Add(CreateSymbolInfo(info));
					}
				}
				else if(result.SymbolInfos!=null)
				{
					foreach(ExchangeSymbol info in result.SymbolInfos)
					{
						this.AddExchange(info.Exchange);
						list.Add(CreateSymbolInfo(info));
					}
				}
			}
			return list;
		}
		/// <summary>
		/// Merges outright futures and spreads into one list. A FutureSpreadSymbol is assignable to
		/// FuturesSymbol, so both go through the same filling and conversion.
		/// </summary>
		public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
		{
			List<MessageSymbolInfo> list=new List<MessageSymbolInfo>();
			List<FuturesSymbol> list2=new List<FuturesSymbol>();
			FuturesSymbol[] array=this.client.GetFutures(requestParameters.Root,requestParameters.ExchangeId,requestParameters.CancellationToken);
			if(array!=null)
			{
				list2.AddRange(array);
			}
			FutureSpreadSymbol[] array2=this.client.GetSpreads(requestParameters.Root,requestParameters.ExchangeId,requestParameters.CancellationToken);
			if(array2!=null)
			{
				list2.AddRange(array2);
			}
			foreach(FuturesSymbol future in list2)
			{
				// A missing exchange or group is filled from the request, so FillSymbolInfo and
				// the cache see complete values.
				if(future.Exchange==null)
				{
					future.Exchange=requestParameters.ExchangeId;
				}
				if(future.Group==null)
				{
					future.Group=requestParameters.Root;
				}
				if(!this.symbolCache.ContainsKey(future.SymbolId))
				{
					this.symbolCache[future.SymbolId]=future;
				}
				list.Add(CreateSymbolInfo(future));
			}
			return list;
		}
		/// <summary>
		/// Each option group of the underlier becomes one series. Missing exchange, group and
		/// underlier fields on an option are filled from the request before it is stored.
		/// </summary>
		public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
		{
			List<MessageOptionSerie> list=new List<MessageOptionSerie>();
			foreach(string group in this.client.GetOptionGroups(requestParameters.UnderlierId,requestParameters.CancellationToken))
			{
				DateTime? val=null;
				List<낭냒> list3=new List<낭냒>();
				넌.넌냀[] array=this.client.GetOptions(requestParameters.UnderlierId,group,requestParameters.CancellationToken);
				if(array!=null)
				{
					foreach(넌.넌냀 option in array)
					{
						if(option.Exchange==null)
						{
							option.Exchange=requestParameters.ExchangeId;
						}
						if(option.Group==null)
						{
							option.Group=group;
						}
						if(option.UnderlierId==null)
						{
							option.UnderlierId=requestParameters.UnderlierId;
						}
						if(option.MaturityDate.HasValue)
						{
							val=new DateTime?(option.MaturityDate.Value);
						}
						list3.Add(option);
					}
				}
				// Only non-empty groups become a series. The expiration is the maturity date of
				// the last option in the group that has one. If no option in the group has a
				// maturity date, the expiration is left at its default value.
				if(list3.Count>0)
				{
					MessageOptionSerie message=new MessageOptionSerie
					{
						Id=requestParameters.UnderlierId+a.v.냪()+group,
						Name=(group??a.v.냦()),
						ExchangeId=requestParameters.ExchangeId,
						UnderlierId=requestParameters.UnderlierId,
						ExpirationDate=val.GetValueOrDefault()
					};
					IDictionary<string,IList<낭냒>> dictionary;
					// Options add up under the series id until GetStrikes takes them. The
					// per-underlier map is created on first use.
					if(!this.optionSeries.TryGetValue(requestParameters.UnderlierId,out dictionary))
					{
						dictionary=new Dictionary<string,IList<낭냒>>();
						this.optionSeries[requestParameters.UnderlierId]=dictionary;
					}
					IList<낭냒> list4;
					if(!dictionary.TryGetValue(message.Id,out list4))
					{
						list4=new List<낭냒>();
						dictionary[message.Id]=list4;
					}
					list4.AddRange(list3);
					list.Add(message);
				}
			}
			return list;
		}
		/// <summary>
		/// Returns the options that GetOptionSeries stored for this series, then removes them. A
		/// second call for the same series returns an empty list until GetOptionSeries runs again.
		/// An underlier whose map becomes empty is dropped as well.
		/// </summary>
		public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
		{
			List<MessageSymbolInfo> list=new List<MessageSymbolInfo>();
			IDictionary<string,IList<낭냒>> dictionary;
			IList<낭냒> list2;
			if(this.optionSeries.TryGetValue(requestParameters.UnderlierId,out dictionary)&&dictionary.TryGetValue(requestParameters.SerieId,out list2))
			{
				foreach(낭냒 option in list2)
				{
					list.Add(CreateSymbolInfo(option));
				}
				list2.Clear();
				dictionary.Remove(requestParameters.SerieId);
				if(dictionary.Count==0)
				{
					this.optionSeries.Remove(requestParameters.UnderlierId);
				}
			}
			return list;
		}
		/// <summary>
		/// Loads a single definition through the batch method 낿. It yields null only if that list
		/// is null, and otherwise the first element or null when nothing came back.
		/// </summary>
		public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
		{
			IList<MessageSymbol> list=this.낿(new string[] { requestParameters.SymbolId },requestParameters.CancellationToken);
			if(list==null)
			{
				return null;
			}
			return list.FirstOrDefault();
		}
		/// <summary>
		/// Fetches definitions for the given ids and converts each one to a MessageSymbol. Along
		/// the way it caches the first definition per id and announces each new exchange and
		/// currency as a side effect.
		/// </summary>
		protected IList<MessageSymbol> 낿(IEnumerable<string> symbolIds,CancellationToken token)
		{
			List<MessageSymbol> list=new List<MessageSymbol>();
			foreach(낭넃 symbol in this.client.GetDefinitions(symbolIds,token))
			{
				if(!this.symbolCache.ContainsKey(symbol.SymbolId))
				{
					this.symbolCache[symbol.SymbolId]=symbol;
				}
				MessageSymbol message=this.CreateMessageSymbol(symbol);
				this.AddExchange(message.ExchangeId);
				this.AddAsset(symbol);
				list.Add(message);
			}
			return list;
		}
		/// <summary>
		/// Time bars may be built only from minute data into 1-hour, 1-day or 1-week periods, and
		/// only from last prices. Tick downloads go in steps of one hour.
		/// </summary>
		public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
		{
			HistoryMetadata metadata=new HistoryMetadata();
			metadata.AllowedAggregations=new string[]
			{
				a.v.냍(),
				a.v.냉(),
				a.v.냰()
			};
			metadata.AllowedBasePeriodsHistoryAggregationTime=new global::TradingPlatform.BusinessLayer.BasePeriod[] { BasePeriod.Minute };
			metadata.AllowedPeriodsHistoryAggregationTime=new global::TradingPlatform.BusinessLayer.Period[]
			{
				global::TradingPlatform.BusinessLayer.Period.HOUR1,
				global::TradingPlatform.BusinessLayer.Period.DAY1,
				global::TradingPlatform.BusinessLayer.Period.WEEK1
			};
			metadata.AllowedHistoryTypesHistoryAggregationTime=new global::TradingPlatform.BusinessLayer.HistoryType[] { HistoryType.Last };
			metadata.AllowedHistoryTypesHistoryAggregationTick=new global::TradingPlatform.BusinessLayer.HistoryType[] { HistoryType.Last };
			metadata.DownloadingStep_Tick=TimeSpan.FromHours(1.0);
			return metadata;
		}
		/// <summary>
		/// Tick bars and time bars are loaded through LoadBarHistory with a loader that takes a bar
		/// count. Any other non-tick aggregation yields an empty list. Tick aggregation falls
		/// through to the paged trade loop below.
		/// </summary>
		public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
		{
			global::TradingPlatform.BusinessLayer.HistoryAggregation aggregation=requestParameters.Aggregation;
			if(!(aggregation is global::TradingPlatform.BusinessLayer.HistoryAggregationTick))
			{
				HistoryAggregationTickBars historyAggregationTickBars=aggregation as HistoryAggregationTickBars;
				if(historyAggregationTickBars!=null)
				{
					return this.LoadBarHistory(delegate(long limit)
					{
						string error;
						return new ValueTuple<IndicatorData[],string>(this.client.LoadTickBars(requestParameters.SymbolId,historyAggregationTickBars.TicksCount,limit,requestParameters.CancellationToken,out error),error);
					},requestParameters);
				}
				HistoryAggregationTime historyAggregationTime;
				if((historyAggregationTime=(aggregation as HistoryAggregationTime))!=null)
				{
					return this.LoadBarHistory(delegate(long limit)
					{
						string error;
						return new ValueTuple<IndicatorData[],string>(this.client.LoadTimeBars(requestParameters.SymbolId,historyAggregationTime.Period.PeriodMultiplier,global::낒.ConversionExtensions.ToHistoryPeriod(historyAggregationTime.Period.BasePeriod),limit,requestParameters.CancellationToken,out error),error);
					},requestParameters);
				}
				return new List<IHistoryItem>();
			}
			List<IHistoryItem> list=new List<IHistoryItem>();
			CancellationToken token=requestParameters.CancellationToken;
			DateTime fromTime=requestParameters.FromTime;
			DateTime toTime=requestParameters.ToTime;
			// Trades are read in pages of 5000. A full page means more may follow, so the next
			// page starts at the last item's time. A shorter page, an empty page, an error or
			// cancellation ends the loop.
			bool hasMore=true;
			long lastTicks=0L;
			while(hasMore)
			{
				string error;
				TradeRecord[] array=this.client.LoadTrades(requestParameters.SymbolId,fromTime,toTime,5000,token,out error);
				if(token.IsCancellationRequested)
				{
					break;
				}
				if(!string.IsNullOrEmpty(error))
				{
					base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
					break;
				}
				if(array.Length==0)
				{
					break;
				}
				foreach(TradeRecord row in array)
				{
					long ticks=row.Time.Ticks;
					// Timestamps are kept strictly rising. For example, two trades both at tick T
					// become T and T+1, and a third at T-5 becomes T+2.
					if(lastTicks!=0L&&ticks<=lastTicks)
					{
						ticks=lastTicks+1L;
					}
					list.Add(new HistoryItemLast
					{
						Price=row.Price.Value,
						Volume=row.Size.Value,
						TicksLeft=ticks,
						AggressorFlag=global::낒.ConversionExtensions.ToAggressorFlag(row.AggressorSide)
					});
					lastTicks=ticks;
				}
				hasMore=array.Length==5000;
				if(hasMore)
				{
					fromTime=new DateTime(lastTicks,DateTimeKind.Utc);
				}
			}
			return list;
		}
		/// <summary>
		/// Works out how many bars to request, loads them once and merges the returned indicator
		/// series into bars keyed by date. It then appends a tail that covers the time from the
		/// last bar up to ToTime.
		/// </summary>
		private IList<IHistoryItem> LoadBarHistory(Func<long,ValueTuple<IndicatorData[],string>> loadingFunc,HistoryRequestParameters requestParameters)
		{
			List<IHistoryItem> list=new List<IHistoryItem>();
			CancellationToken ct=requestParameters.CancellationToken;
			long periodTicks=Math.Abs(requestParameters.Aggregation.GetPeriod.Ticks);
			DateTime dateTimeUtcNow=Core.Instance.TimeUtils.DateTimeUtcNow;
			// The count is the number of periods from FromTime to now, capped at 500000 /
			// multiplier and raised to at least 1. For example, 1-hour bars from ten days ago give
			// 240, and a 5-hour period caps at 100000.
			int maxCount=500000/requestParameters.Aggregation.GetPeriod.PeriodMultiplier;
			long count=(dateTimeUtcNow-requestParameters.FromTime).Ticks/periodTicks;
			if(count>maxCount)
			{
				count=maxCount;
			}
			if(count==0L)
			{
				count=1L;
			}
			ValueTuple<IndicatorData[],string> valueTuple=loadingFunc(count);
			if(ct.IsCancellationRequested)
			{
				return list;
			}
			if(!string.IsNullOrEmpty(valueTuple.Item2))
			{
				base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(valueTuple.Item2));
				return list;
			}
			Dictionary<long,TradingPlatform.BusinessLayer.HistoryItemBar> dictionary=new Dictionary<long,TradingPlatform.BusinessLayer.HistoryItemBar>();
			// Only the first series decides which dates become bars. Later series only fill bars
			// that already exist, and their other dates are skipped.
			bool isFirstSeries=true;
			foreach(IndicatorData series in valueTuple.Item1)
			{
				for(int j=0;j<series.Values.Length;j++)
				{
					long date=series.Dates[j];
					TradingPlatform.BusinessLayer.HistoryItemBar historyItemBar;
					if(!dictionary.TryGetValue(date,out historyItemBar))
					{
						if(!isFirstSeries)
						{
							continue;
						}
						// The date is read as Unix milliseconds at the bar's right edge, and one
						// period is subtracted to get its left time. For example, a 13:00 date on
						// 1-hour bars opens at 12:00. Bars whose left time falls outside
						// FromTime–ToTime are skipped.
						DateTime dateTime=DateTimeOffset.FromUnixTimeMilliseconds(date).UtcDateTime.AddTicks(-periodTicks);
						if(requestParameters.FromTime>dateTime||requestParameters.ToTime<dateTime)
						{
							continue;
						}
						historyItemBar=new HistoryItemBar
						{
							TicksLeft=dateTime.Ticks
						};
						dictionary[date]=historyItemBar;
					}
					double value=series.Values[j];
					string indicatorLabel=series.IndicatorLabel;
					// The series label picks the field. The first label sets Volume, and the
					// others set Low, Ticks, High, Close or Open. A label that matches none leaves
					// the bar unchanged.
					if(!(indicatorLabel==a.v.넆()))
					{
						if(indicatorLabel==a.v.냨())
						{
							historyItemBar.Low=value;
						}
						else if(indicatorLabel==a.v.냺())
						{
							historyItemBar.Ticks=(long)value;
						}
						else if(indicatorLabel==a.v.낳())
						{
							historyItemBar.High=value;
						}
						else if(indicatorLabel==a.v.냈())
						{
							historyItemBar.Close=value;
						}
						else if(indicatorLabel==a.v.낛())
						{
							historyItemBar.Open=value;
						}
					}
					else
					{
						historyItemBar.Volume=value;
					}
				}
				isFirstSeries=false;
			}
			list.AddRange(dictionary.Values);
			long nextTicks;
			// The tail starts one period after the left time of the last bar in the list, or at
			// FromTime when no bar was made.
			if(list.Count<=0)
			{
				nextTicks=new DateTime(requestParameters.FromTime.Ticks,DateTimeKind.Utc).Ticks;
			}
			else
			{
				nextTicks=list.Last().TicksLeft+periodTicks;
			}
			IList<IHistoryItem> list2=this.LoadHistoryTail(requestParameters,nextTicks);
			if(list2!=null)
			{
				list.AddRange(list2);
			}
			return list;
		}
		/// <summary>
		/// Covers the gap between the bar data and ToTime with finer data. Minute bars use ticks,
		/// bars of up to a day use 1-minute bars, and longer bars use daily bars. The result is
		/// then re-aggregated into the requested aggregation. It returns null when there is no gap,
		/// when the aggregation is not time-based or when nothing loads.
		/// </summary>
		private IList<IHistoryItem> LoadHistoryTail(HistoryRequestParameters requestParameters,long fromTicks)
		{
			DateTime toTime=requestParameters.ToTime;
			if(fromTicks>=toTime.Ticks)
			{
				return null;
			}
			HistoryAggregationTime historyAggregationTime;
			if((historyAggregationTime=(requestParameters.Aggregation as HistoryAggregationTime))==null)
			{
				return null;
			}
			global::TradingPlatform.BusinessLayer.HistoryRequestParameters historyRequestParameters=new global::TradingPlatform.BusinessLayer.HistoryRequestParameters(requestParameters);
			historyRequestParameters.FromTime=new DateTime(fromTicks,DateTimeKind.Utc);
			if(historyAggregationTime.Period.BasePeriod==BasePeriod.Minute)
			{
				historyRequestParameters.Aggregation=new HistoryAggregationTick(historyAggregationTime.HistoryType);
			}
			else if(historyAggregationTime.Period.BasePeriod<=BasePeriod.Day)
			{
				historyRequestParameters.Aggregation=new global::TradingPlatform.BusinessLayer.HistoryAggregationTime(global::TradingPlatform.BusinessLayer.Period.MIN1,historyAggregationTime.HistoryType);
			}
			else
			{
				historyRequestParameters.Aggregation=new global::TradingPlatform.BusinessLayer.HistoryAggregationTime(global::TradingPlatform.BusinessLayer.Period.DAY1,historyAggregationTime.HistoryType);
			}
			// This goes back through LoadHistory, so a 1-minute tail request can itself take a
			// tick tail for its own remaining gap.
			IList<IHistoryItem> list=this.LoadHistory(historyRequestParameters);
			if(list==null||list.Count==0)
			{
				return null;
			}
			// For weekly bars, each daily item's left time is moved to midnight of the following
			// day before aggregation.
			if(historyAggregationTime.Period.BasePeriod==BasePeriod.Week)
			{
				foreach(IHistoryItem item in list)
				{
					DateTime timeLeft = item.TimeLeft;
					toTime=timeLeft.Date;
					toTime=toTime.AddDays(1.0);
					item.TicksLeft=toTime.Ticks;
				}
			}
			// The processor is built for the caller's original parameters, while the holder
			// carries the finer-grained request that the items came from.
			return Core.Instance.HistoryAggregations.CreateHistoryProcessor(requestParameters).AggregateHistory(new HistoryHolder(list,historyRequestParameters,100));
		}
		/// <summary>
		/// Each subscription type maps to one client stream: Quote to quotes, Last to trades and
		/// Level2 to depth. Any other type is ignored.
		/// </summary>
		public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			switch(parameters.SubscribeType)
			{
			case SubscribeQuoteType.Quote:
				this.client.SubscribeQuotes(parameters.SymbolId,parameters.CancellationToken);
				break;
			case SubscribeQuoteType.Last:
				this.client.SubscribeTrades(parameters.SymbolId,parameters.CancellationToken);
				break;
			case SubscribeQuoteType.Level2:
				this.client.SubscribeDepth(parameters.SymbolId,parameters.CancellationToken);
				break;
			}
		}
		/// <summary>
		/// Mirrors SubscribeSymbol, so each type unsubscribes the same stream it subscribed.
		/// </summary>
		public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			switch(parameters.SubscribeType)
			{
			case SubscribeQuoteType.Quote:
				this.client.UnsubscribeQuotes(parameters.SymbolId,parameters.CancellationToken);
				break;
			case SubscribeQuoteType.Last:
				this.client.UnsubscribeTrades(parameters.SymbolId,parameters.CancellationToken);
				break;
			case SubscribeQuoteType.Level2:
				this.client.UnsubscribeDepth(parameters.SymbolId,parameters.CancellationToken);
				break;
			}
		}
		private void OnMarketData(string symbolId,TradeRecord trade)
		{
			base.PushMessage(new Last(symbolId,trade.Price.Value,trade.Size.Value,trade.Time)
			{
				TradeId=trade.TradeId,
				AggressorFlag=global::낒.ConversionExtensions.ToAggressorFlag(trade.AggressorSide)
			});
		}
		/// <summary>
		/// Missing bid or ask values and sizes are sent as 0.
		/// </summary>
		private void OnMarketData(string symbolId,IQuote quote)
		{
			base.PushMessage(new Quote(symbolId,quote.Bid.GetValueOrDefault(),quote.BidSize.GetValueOrDefault(),quote.Ask.GetValueOrDefault(),quote.AskSize.GetValueOrDefault(),quote.Time));
		}
		/// <summary>
		/// Builds one DOM snapshot stamped with the current UTC time. Levels whose price type is
		/// neither Ask nor Bid are left out.
		/// </summary>
		private void OnMarketData(string symbolId,DepthLevel[] levels)
		{
			DOMQuote dOMQuote=new DOMQuote(symbolId,Core.Instance.TimeUtils.DateTimeUtcNow);
			foreach(DepthLevel row in levels)
			{
				Level2Quote level2Quote=CreateLevel2Quote(symbolId,row);
				if(level2Quote.PriceType==QuotePriceType.Ask)
				{
					dOMQuote.Asks.Add(level2Quote);
				}
				else if(level2Quote.PriceType==QuotePriceType.Bid)
				{
					dOMQuote.Bids.Add(level2Quote);
				}
			}
			base.PushMessage(dOMQuote);
		}
		private void OnMarketData(string symbolId,DepthLevel level)
		{
			base.PushMessage(CreateLevel2Quote(symbolId,level));
		}
		/// <summary>
		/// Copies only the statistics that have values. Last, size, bid and ask are copied only
		/// when includeQuotes is true, while open, high, low, settlement, open interest, volume and
		/// change are always considered.
		/// </summary>
		private void OnMarketData(string symbolId,낭낫 stats,bool includeQuotes)
		{
			DayBar dayBar=new DayBar(symbolId,stats.Time);
			if(includeQuotes)
			{
				if(stats.Last.HasValue)
				{
					dayBar.Last=stats.Last.Value;
				}
				if(stats.Size.HasValue)
				{
					dayBar.LastSize=stats.Size.Value;
				}
				if(stats.Ask.HasValue)
				{
					dayBar.Ask=stats.Ask.Value;
				}
				if(stats.AskSize.HasValue)
				{
					dayBar.AskSize=stats.AskSize.Value;
				}
				if(stats.Bid.HasValue)
				{
					dayBar.Bid=stats.Bid.Value;
				}
				if(stats.BidSize.HasValue)
				{
					dayBar.BidSize=stats.BidSize.Value;
				}
			}
			if(stats.Open.HasValue)
			{
				dayBar.Open=stats.Open.Value;
			}
			if(stats.High.HasValue)
			{
				dayBar.High=stats.High.Value;
			}
			if(stats.Low.HasValue)
			{
				dayBar.Low=stats.Low.Value;
			}
			if(stats.PreviousSettlement.HasValue)
			{
				dayBar.PrevSettlementPrice=stats.PreviousSettlement.Value;
			}
			if(stats.OpenInterest.HasValue)
			{
				dayBar.OpenInterest=stats.OpenInterest.Value;
			}
			if(stats.TotalVolume.HasValue)
			{
				dayBar.Volume=stats.TotalVolume.Value;
			}
			if(stats.Change.HasValue)
			{
				dayBar.Change=stats.Change.Value;
				if(stats.Last.HasValue)
				{
					// Percent change against the previous price (Last − Change). For example, Last
					// 105 and Change 5 give 105*100/100 − 100 = 5.
					dayBar.ChangePercentage=stats.Last.Value*100.0/(stats.Last.Value-stats.Change.Value)-100.0;
				}
			}
			base.PushMessage(dayBar);
		}
		/// <summary>
		/// Lot size is always 1, and the quote currency is the symbol's currency code. Futures are
		/// marked as having options, and options also get strike, series id, option type and
		/// underlier.
		/// </summary>
		private MessageSymbol CreateMessageSymbol(낭넃 symbol)
		{
			MessageSymbol message=new MessageSymbol(symbol.SymbolId)
			{
				HistoryType=HistoryType.Last,
				ExpirationDate = symbol.ExpirationTime,
				LotSize=1.0,
				QuotingCurrencyAssetID = symbol.CurrencyCode,
				NettingType=NettingType.Multiple,
				QuotingType=SymbolQuotingType.MinUnits,
				VariableTickList=global::낒.ConversionExtensions.ToVariableTicks(symbol)
			};
			// Demo settings mark the symbol's quotes as delayed by 10 minutes.
			if(this.client.ClientSettings.IsDemo)
			{
				message.QuoteDelay=TimeSpan.FromMinutes(10.0);
			}
			FillSymbolInfo(message,symbol);
			switch(symbol.SymbolType)
			{
			case BellaVio.API.ValratecSymbolType.Futures:
				message.AvailableOptions=AvailableDerivatives.Present;
				break;
			case BellaVio.API.ValratecSymbolType.Option:
				message.StrikePrice = symbol.StrikePrice.Value;
				message.OptionSerieId = global::낒.ConversionExtensions.ToGroupKey((낭낕)symbol);
				message.OptionType = global::낒.ConversionExtensions.ToOptionType(symbol.OptionType);
				message.UnderlierId = symbol.UnderlierId;
				break;
			}
			return message;
		}
		private static MessageSymbolInfo CreateSymbolInfo(ExchangeSymbol info)
		{
			MessageSymbolInfo messageSymbolInfo=new MessageSymbolInfo(info.SymbolId);
			FillSymbolInfo(messageSymbolInfo,info);
			return messageSymbolInfo;
		}
		private static MessageSymbolInfo CreateSymbolInfo(FuturesSymbol future)
		{
			MessageSymbolInfo messageSymbolInfo=new MessageSymbolInfo(future.SymbolId)
			{
				AvailableOptions=((future.SymbolType==BellaVio.API.ValratecSymbolType.Futures)?AvailableDerivatives.Present:AvailableDerivatives.NotPresent)
			};
			FillSymbolInfo(messageSymbolInfo,future);
			return messageSymbolInfo;
		}
		private static MessageSymbolInfo CreateSymbolInfo(낭냒 option)
		{
			MessageSymbolInfo messageSymbolInfo=new MessageSymbolInfo(option.SymbolId);
			FillSymbolInfo(messageSymbolInfo,option);
			messageSymbolInfo.StrikePrice=option.StrikePrice.GetValueOrDefault();
			messageSymbolInfo.OptionSerieId=global::낒.ConversionExtensions.ToGroupKey((낭낕)option);
			messageSymbolInfo.OptionType=global::낒.ConversionExtensions.ToOptionType(option.OptionType);
			messageSymbolInfo.UnderlierId=option.UnderlierId;
			return messageSymbolInfo;
		}
		private static Level2Quote CreateLevel2Quote(string symbolId,DepthLevel level)
		{
			// The level id is a side prefix, '_' and the level number, so each side and depth
			// level keeps its own id across updates. A missing side is compared as the enum's
			// default value.
			string item = new StringBuilder().Append((level.Side.GetValueOrDefault()==BellaVio.API.ValratecDepthLevelSide.Buy)?a.v.넀():a.v.냫()).Append('_')
				.Append(level.Level).ToString();
			return new Level2Quote(global::낒.ConversionExtensions.ToQuotePriceType(level.Side),symbolId,item,level.Price.GetValueOrDefault(),level.Size.GetValueOrDefault(),level.Time)
			{
				ImpliedSize=level.ImpliedSize.GetValueOrDefault(),
				Closed=level.IsClosed
			};
		}
		/// <summary>
		/// Blank names are ignored. A name already in the set returns early, so only the first
		/// sighting pushes a MessageExchange.
		/// </summary>
		private void AddExchange(string exchange)
		{
			if(string.IsNullOrWhiteSpace(exchange))
			{
				return;
			}
			if(!this.knownExchanges.Add(exchange))
			{
				return;
			}
			base.PushMessage(new MessageExchange
			{
				ExchangeName=exchange,
				Id=exchange,
				SortIndex=10
			});
		}
		/// <summary>
		/// Needs both a currency code and a display factor. The display factor becomes the asset's
		/// minimum change, and each currency is announced once.
		/// </summary>
		private void AddAsset(낭넃 symbol)
		{
			if(string.IsNullOrWhiteSpace(symbol.CurrencyCode)||!symbol.DisplayFactor.HasValue)
			{
				return;
			}
			if(!this.assetCurrencies.Add(symbol.CurrencyCode))
			{
				return;
			}
			base.PushMessage(new MessageAsset
			{
				Id=symbol.CurrencyCode,
				Name=symbol.CurrencyCode,
				MinimumChange=symbol.DisplayFactor.Value
			});
		}
		/// <summary>
		/// Shared by every symbol conversion: the type is mapped, the group becomes Root and the
		/// base symbol becomes Name. The contract type is set only when the mapped type is Futures,
		/// with spreads getting CSpread and everything else Calendar.
		/// </summary>
		private static void FillSymbolInfo(MessageSymbolInfo info,ISymbolInfo symbol)
		{
			info.SymbolType=global::낒.ConversionExtensions.ToSymbolType(symbol.SymbolType);
			info.Description=symbol.Description;
			info.Root=symbol.Group;
			info.Name=symbol.BaseSymbol;
			info.ExchangeId=symbol.Exchange;
			if(info.SymbolType==global::TradingPlatform.BusinessLayer.SymbolType.Futures)
			{
				info.FutureContractType=((symbol.SymbolType==BellaVio.API.ValratecSymbolType.FutureSpread)?FutureContractType.CSpread:FutureContractType.Calendar);
			}
		}
	}
}
