/*
 * Adapts a spot client to the trading platform: Connect fills a dictionary of spot pairs keyed by
 * id, and the asset, symbol, history, subscription and lookup methods read from that dictionary.
 * For ids that no successful Connect has loaded, those methods return empty results or null, or do
 * nothing. LoadHistory pages candles backwards from the requested end time until it passes the
 * start time. Subscriptions route the platform's Level1, Level2 and Ticks types to separate client
 * calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace 냶;

internal class CryptoComSpotVendor(CryptoComSpotClient client, bool supportMarginTrading) : 넌.OrderKeepingMarketClient(client), 넌.IMarginTrading
{
	private readonly CryptoComSpotClient connection = client;

	private bool marginTradingSupported = supportMarginTrading;

	/// <summary>
	/// Keyed by SpotPair.Id; filled only by Connect and never cleared here, so a later Connect
	/// overwrites entries with the same id and keeps the others.
	/// </summary>
	protected Dictionary<string, SpotPair> 냵냔 = new Dictionary<string, SpotPair>();

	public bool SupportMarginTrading
	{
		get
		{
			return marginTradingSupported;
		}
		private set
		{
			marginTradingSupported = value;
		}
	}

	protected override Period[] AllowedPeriods => new Period[12]
	{
		Period.MIN1,
		Period.MIN5,
		Period.MIN15,
		Period.MIN30,
		Period.HOUR1,
		Period.HOUR4,
		Period.HOUR6,
		Period.HOUR12,
		Period.DAY1,
		Period.WEEK1,
		new Period(BasePeriod.Week, 2),
		Period.MONTH1
	};

	/// <summary>
	/// Two client calls run in order; the pair list is requested only after the first succeeds, and
	/// any error string from either call makes the connect fail.
	/// </summary>
	public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
	{
		CancellationToken cancellationToken = connectRequestParameters.CancellationToken;
		if (!connection.낿(cancellationToken, out var error))
		{
			// A null error falls back to the text from a.o.낒냶().
			return ConnectionResult.CreateFail(error ?? a.o.낒냶());
		}
		SpotPair[] array = connection.낒(cancellationToken, out error);
		if (!string.IsNullOrEmpty(error))
		{
			return ConnectionResult.CreateFail(error);
		}
		// If two pairs share an id, the later one in the array wins.
		foreach (SpotPair symbol in array)
		{
			냵냔[symbol.Id] = symbol;
		}
		return ConnectionResult.CreateSuccess(a.o.낒냎());
	}

	/// <summary>
	/// The client call runs before the base disconnect; the pair dictionary stays filled.
	/// </summary>
	public override void Disconnect()
	{
		connection.낿();
		base.Disconnect();
	}

	public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
	{
		return new MessageSymbolTypes
		{
			SymbolTypes = new List<SymbolType>
			{
				SymbolType.Crypto
			}
		};
	}

	public override IList<MessageAsset> GetAssets(CancellationToken token)
	{
		// Each pair adds its base and quote currency, and Distinct keeps one asset per currency,
		// so BTC/USD and ETH/USD yield BTC, USD and ETH.
		return (from currency in 냵냔.Values.SelectMany((SpotPair symbol) => new string[2] { symbol.BaseCurrency, symbol.FormattedQuoteCurrencyName }).Distinct()
			select CreateAsset(currency)).ToList();
	}

	public override IList<MessageSymbol> GetSymbols(CancellationToken token)
	{
		return (from symbol in 냵냔.Values
			select CreateSymbol(symbol)).ToList();
	}

	public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
	{
		List<IHistoryItem> list = new List<IHistoryItem>();
		HistoryAggregationTime historyAggregationTime = requestParameters.Aggregation as HistoryAggregationTime;
		if (historyAggregationTime == null)
		{
			return list;
		}
		Period period = base.낿(historyAggregationTime.Period);
		CancellationToken cancellationToken = requestParameters.CancellationToken;
		if (!냵냔.TryGetValue(requestParameters.SymbolId, out SpotPair symbol))
		{
			return list;
		}
		bool flag = true;
		DateTime toTime = requestParameters.ToTime;
		// The flag is cleared at the top of each pass and set again once a batch arrives; it stays
		// cleared when a bar is older than FromTime or no bar older than toTime comes back.
		while (flag)
		{
			flag = false;
			// Requests enough bars to cover the remaining span, rounded up: from 10:00 to 11:00
			// with 15-minute bars gives 4.
			long num = (long)Math.Ceiling((double)(toTime - requestParameters.FromTime).Ticks / (double)period.Ticks);
			if (num == 0L)
			{
				break;
			}
			넌.SpotCandle[] array = connection.낿(symbol, 넌.TradingConverters.낿(period), toTime, num, cancellationToken, out var error);
			if (!string.IsNullOrEmpty(error))
			{
				// A client error ends paging and is reported as a refused deal ticket; bars
				// gathered in earlier passes are still returned.
				PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
				break;
			}
			if (array.Length == 0)
			{
				break;
			}
			flag = true;
			DateTime earliest = toTime;
			for (int i = 0; i < array.Length; i++)
			{
				넌.SpotCandle bar = array[i];
				if (bar.TimeUtc < requestParameters.FromTime)
				{
					flag = false;
				}
				if (bar.TimeUtc < earliest)
				{
					earliest = bar.TimeUtc;
				}
				// Bars are filtered against the original ToTime, not the paged toTime, so only the
				// requested window is kept.
				if (bar.TimeUtc >= requestParameters.FromTime && bar.TimeUtc <= requestParameters.ToTime)
				{
					list.Add(new HistoryItemBar
					{
						Close = bar.Close,
						Open = bar.Open,
						High = bar.High,
						Low = bar.Low,
						Volume = bar.Volume,
						TicksLeft = bar.TimeUtc.Ticks
					});
				}
			}
			// A batch with no bar older than toTime would not move the window back, so paging
			// stops to avoid repeating the same request.
			if (earliest >= toTime)
			{
				flag = false;
			}
			// The next page ends one tick before the oldest bar received, so that bar is not
			// requested again.
			toTime = earliest.AddTicks(-1L);
		}
		return list;
	}

	public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
	{
		// Unknown symbol ids are ignored, and subscribe types other than the three handled cases
		// do nothing.
		if (!냵냔.TryGetValue(parameters.SymbolId, out SpotPair value))
		{
			return;
		}
		switch (parameters.SubscribeType)
		{
		case SubscribeQuoteType.Level1:
			connection.낭((ITradingInstrument)value, false);
			break;
		case SubscribeQuoteType.Level2:
			connection.넌(value, false);
			break;
		case SubscribeQuoteType.Ticks:
			connection.낿((ITradingInstrument)value, false);
			break;
		}
	}

	public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
	{
		// Like SubscribeSymbol, this silently ignores unknown ids and unhandled types.
		if (!냵냔.TryGetValue(parameters.SymbolId, out SpotPair value))
		{
			return;
		}
		switch (parameters.SubscribeType)
		{
		case SubscribeQuoteType.Level1:
			connection.낰(value, false);
			break;
		case SubscribeQuoteType.Level2:
			connection.낣(value, false);
			break;
		case SubscribeQuoteType.Ticks:
			connection.냶(value, false);
			break;
		}
	}

	protected virtual MessageSymbol 낿(SpotPair u)
	{
		// The step is ten to the minus QuantityDecimal: 3 decimals gives 0.001, which is used for
		// the minimum lot, the lot step and the notional step.
		double num = Math.Pow(10.0, -u.QuantityDecimal);
		// The name joins base and quote with no separator, while the description puts the text
		// from a.o.낒낰() between them.
		return new MessageSymbol(u.Id)
		{
			Name = u.BaseCurrency + u.FormattedQuoteCurrencyName,
			Description = u.BaseCurrency + a.o.낒낰() + u.FormattedQuoteCurrencyName,
			ProductAssetId = u.BaseCurrency,
			QuotingCurrencyAssetID = u.FormattedQuoteCurrencyName,
			ExchangeId = a.o.냇(),
			HistoryType = HistoryType.Last,
			SymbolType = SymbolType.Crypto,
			LotSize = 1.0,
			NotionalValueStep = num,
			MinLot = num,
			LotStep = num,
			AllowCalculateRealtimeChange = false,
			AllowCalculateRealtimeTicks = false,
			AllowCalculateRealtimeVolume = false,
			AllowAbbreviatePriceByTickSize = true,
			VariableTickList = new List<VariableTick> { new VariableTick(Math.Pow(10.0, -u.PriceDecimal), 1.0) },
			SymbolAdditionalInfo = new List<AdditionalInfoItem>
			{
				new AdditionalInfoItem
				{
					GroupInfo = a.o.낒낣(),
					SortIndex = 10,
					Id = a.o.냈(),
					NameKey = loc.key(a.o.낒냯()),
					ToolTipKey = loc.key(a.o.낒냯()),
					DataType = ComparingType.Bool,
					Value = u.MarginTradingEnabled,
					Hidden = false
				}
			}
		};
	}

	internal override bool 낿(string u)
	{
		return 냵냔.ContainsKey(u);
	}

	/// <summary>
	/// Returns null for an id not loaded by Connect.
	/// </summary>
	internal override ITradingInstrument 낒(string u)
	{
		if (냵냔.TryGetValue(u, out SpotPair value))
		{
			return value;
		}
		return null;
	}

	private MessageAsset CreateAsset(string currency)
	{
		return 낭(currency);
	}

	private MessageSymbol CreateSymbol(SpotPair symbol)
	{
		return 낿(symbol);
	}
}
