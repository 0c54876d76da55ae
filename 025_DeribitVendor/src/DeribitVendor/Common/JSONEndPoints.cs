/*
 * Holds the data shapes that exchange JSON messages are read into with Newtonsoft.Json, plus a
 * small in-memory holder for an options chain. Trade, OrderBookNotification and Order map each
 * snake_case JSON key onto a property through JsonProperty attributes, so deserialization fills
 * their private backing fields through the setters. Order book levels arrive as three-element
 * arrays and are turned into OrderBookEntry objects by OrderBookEntryConverter. Order.Price goes
 * through DecimalNullableConverter, so price text that does not parse as a number becomes null.
 * OptionsChain is filled by calling AddStrike, which keeps the strike list sorted and the middle
 * strike current.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Direction = DeribitVendor.DeribitDirection;
using EntryType = DeribitVendor.DeribitOrderBookAction;
using OptionsChainStrike = DeribitVendor.Entities.Instrument;
using OrderState = DeribitVendor.DeribitOrderState;
using OrderType = 냎.DeribitOrderType;
using TIF = 냎.DeribitTimeInForce;
using TriggerType = 냎.DeribitTriggerType;

namespace DeribitVendor.Common
{
	/// <summary>
	/// One trade record. Each property passes straight through to a private field, and
	/// deserialization matches on the attribute strings, so renaming a property keeps the mapping
	/// but changing an attribute string breaks it.
	/// </summary>
	internal class Trade
	{
		/// <summary>
		/// Private backing fields for the properties below. A JSON key that is absent leaves its
		/// field at the default value: 0, null or the enum's zero value.
		/// </summary>
		private int tradeSequence;
		private string tradeId;
		private string blockTradeId;
		private long timestamp;
		private TickDirection tickDirection;
		private decimal price;
		private string instrumentName;
		private decimal indexPrice;
		private decimal amount;
		private Direction direction;
		private decimal optionImpliedVolatility;
		private string liquidation;
		[JsonProperty("trade_seq")]
		public int TradeSequence
		{
			get
			{
				return tradeSequence;
			}
			set
			{
				tradeSequence = value;
			}
		}
		[JsonProperty("trade_id")]
		public string TradeId
		{
			get
			{
				return tradeId;
			}
			set
			{
				tradeId = value;
			}
		}
		[JsonProperty("block_trade_id")]
		public string BlockTradeId
		{
			get
			{
				return blockTradeId;
			}
			set
			{
				blockTradeId = value;
			}
		}
		[JsonProperty("timestamp")]
		public long Timestamp
		{
			get
			{
				return timestamp;
			}
			set
			{
				timestamp = value;
			}
		}
		[JsonProperty("tick_direction")]
		public TickDirection TickDirection
		{
			get
			{
				return tickDirection;
			}
			set
			{
				tickDirection = value;
			}
		}
		[JsonProperty("price")]
		public decimal Price
		{
			get
			{
				return price;
			}
			set
			{
				price = value;
			}
		}
		[JsonProperty("instrument_name")]
		public string InstrumentName
		{
			get
			{
				return instrumentName;
			}
			set
			{
				instrumentName = value;
			}
		}
		[JsonProperty("index_price")]
		public decimal IndexPrice
		{
			get
			{
				return indexPrice;
			}
			set
			{
				indexPrice = value;
			}
		}
		[JsonProperty("amount")]
		public decimal Amount
		{
			get
			{
				return amount;
			}
			set
			{
				amount = value;
			}
		}
		[JsonProperty("direction")]
		public Direction Direction
		{
			get
			{
				return direction;
			}
			set
			{
				direction = value;
			}
		}
		/// <summary>
		/// Read from the short key iv. A trade without that key keeps 0 here.
		/// </summary>
		[JsonProperty("iv")]
		public decimal OptionImpliedVolatility
		{
			get
			{
				return optionImpliedVolatility;
			}
			set
			{
				optionImpliedVolatility = value;
			}
		}
		[JsonProperty("liquidation")]
		public string Liquidation
		{
			get
			{
				return liquidation;
			}
			set
			{
				liquidation = value;
			}
		}
	}
	/// <summary>
	/// One order book message for a single instrument. Type is kept as the raw string. Each element
	/// of Asks and Bids is decoded by OrderBookEntryConverter, through the attribute on
	/// OrderBookEntry.
	/// </summary>
	internal class OrderBookNotification
	{
		private string type;
		private long timestamp;
		private string instrumentName;
		/// <summary>
		/// ChangeId and PrevChangeId are stored as received, and nothing in this class compares
		/// them.
		/// </summary>
		private long changeId;
		private long prevChangeId;
		private OrderBookEntry[] asks;
		private OrderBookEntry[] bids;
		[JsonProperty("type")]
		public string Type
		{
			get
			{
				return type;
			}
			set
			{
				type = value;
			}
		}
		[JsonProperty("timestamp")]
		public long Timestamp
		{
			get
			{
				return timestamp;
			}
			set
			{
				timestamp = value;
			}
		}
		[JsonProperty("instrument_name")]
		public string InstrumentName
		{
			get
			{
				return instrumentName;
			}
			set
			{
				instrumentName = value;
			}
		}
		[JsonProperty("change_id")]
		public long ChangeId
		{
			get
			{
				return changeId;
			}
			set
			{
				changeId = value;
			}
		}
		[JsonProperty("prev_change_id")]
		public long PrevChangeId
		{
			get
			{
				return prevChangeId;
			}
			set
			{
				prevChangeId = value;
			}
		}
		[JsonProperty("asks")]
		public OrderBookEntry[] Asks
		{
			get
			{
				return asks;
			}
			set
			{
				asks = value;
			}
		}
		[JsonProperty("bids")]
		public OrderBookEntry[] Bids
		{
			get
			{
				return bids;
			}
			set
			{
				bids = value;
			}
		}
	}
	/// <summary>
	/// The class-level attribute makes the serializer use OrderBookEntryConverter wherever an
	/// OrderBookEntry is read, including inside the Asks and Bids arrays. The properties carry no
	/// JsonProperty names because the JSON form is positional.
	/// </summary>
	[JsonConverter(typeof(OrderBookEntryConverter))]
	internal class OrderBookEntry
	{
		public decimal Price { get; set; }
		public decimal Size { get; set; }
		public EntryType Type { get; set; }
	}
	internal class OrderBookEntryConverter : JsonConverter
	{
		/// <summary>
		/// Answers true for any type. The converter is attached through the attribute on
		/// OrderBookEntry, not chosen by this check.
		/// </summary>
		public override bool CanConvert(Type objectType)
		{
			return true;
		}
		public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
		{
			// Reads the whole element as a token and indexes it by position: slot 0 is the action
			// text, slot 1 the price and slot 2 the size. An element with fewer than three items
			// fails at the first missing index.
			JToken token = serializer.Deserialize<JToken>(reader);
			string entryType = token[0].Value<string>();
			// Only "new" and "change" are matched, and only exactly; any other action text,
			// including a differently cased word, maps to Delete. For example, ["change", 4120.5,
			// 30] becomes Type Change, Price 4120.5, Size 30.
			return new OrderBookEntry
			{
				Type = ((entryType == "new") ? EntryType.New : ((entryType == "change") ? EntryType.Change : EntryType.Delete)),
				Price = token[1].Value<decimal>(),
				Size = token[2].Value<decimal>()
			};
		}
		public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
		{
		}
	}
	/// <summary>
	/// Groups option instruments that share one expiration. Strikes must be added through AddStrike
	/// for StrikeForSynthetic to stay in step with the list.
	/// </summary>
	internal class OptionsChain
	{
		private DateTime expirationTime;
		private List<OptionsChainStrike> strikes;
		private OptionsChainStrike strikeForSynthetic;
		public DateTime ExpirationTime
		{
			get
			{
				return expirationTime;
			}
			set
			{
				expirationTime = value;
			}
		}
		/// <summary>
		/// Replacing the list through this setter does not recompute StrikeForSynthetic, which
		/// keeps the strike chosen by the last AddStrike call.
		/// </summary>
		public List<OptionsChainStrike> Strikes
		{
			get
			{
				return strikes;
			}
			set
			{
				strikes = value;
			}
		}
		/// <summary>
		/// Null until the first AddStrike call. The setter is private, so AddStrike is its only
		/// writer.
		/// </summary>
		public OptionsChainStrike StrikeForSynthetic
		{
			get
			{
				return strikeForSynthetic;
			}
			private set
			{
				strikeForSynthetic = value;
			}
		}
		/// <summary>
		/// Starts with an empty strike list, so AddStrike can be called right away.
		/// </summary>
		public OptionsChain(DateTime d)
		{
			ExpirationTime = d;
			Strikes = new List<OptionsChainStrike>();
		}
		internal void AddStrike(OptionsChainStrike s)
		{
			Strikes.Add(s);
			// Re-sorts the whole list by StrikePrice, ascending, on every add. Entries with equal
			// strike prices are all kept, and their order among themselves is not guaranteed
			// because List.Sort is not stable.
			Strikes.Sort((s1, s2) => s1.StrikePrice.CompareTo(s2.StrikePrice));
			// Count / 2 picks the exact middle for an odd count and the upper of the two middles
			// for an even count. With strikes 100, 200, 300 and 400 the index is 2, so 300 is
			// chosen; with a single strike the index is 0.
			int middleIndex = Strikes.Count / 2;
			StrikeForSynthetic = Strikes[middleIndex];
		}
	}
	/// <summary>
	/// One order as reported in JSON. As with Trade, each property passes straight through to its
	/// field, and keys missing from the JSON leave the default value: 0, false or null.
	/// </summary>
	internal class Order
	{
		private OrderState orderState;
		private decimal maxShow;
		private bool byApi;
		private decimal amount;
		private bool byWeb;
		private string instrumentName;
		private string advanced;
		private bool triggered;
		private bool blockTrade;
		private string originalOrderType;
		/// <summary>
		/// The only nullable number on Order, so a price that is unusable is held as null rather
		/// than 0.
		/// </summary>
		private decimal? price;
		private TIF timeInForce;
		private bool autoReplaced;
		private string stopOrderId;
		private long lastUpdateTimestamp;
		private bool postOnly;
		private bool replaced;
		private decimal filledAmount;
		private decimal averagePrice;
		private string orderId;
		private bool reduceOnly;
		private decimal commission;
		private string appName;
		private decimal stopPrice;
		private string label;
		private long creationTimestamp;
		private Direction direction;
		private bool isLiquidation;
		private OrderType orderType;
		private decimal inUsd;
		private decimal profitLoss;
		private decimal implv;
		private TriggerType triggerType;
		[JsonProperty("order_state")]
		public OrderState OrderState
		{
			get
			{
				return orderState;
			}
			set
			{
				orderState = value;
			}
		}
		[JsonProperty("max_show")]
		public decimal MaxShow
		{
			get
			{
				return maxShow;
			}
			set
			{
				maxShow = value;
			}
		}
		[JsonProperty("api")]
		public bool ByAPI
		{
			get
			{
				return byApi;
			}
			set
			{
				byApi = value;
			}
		}
		[JsonProperty("amount")]
		public decimal Amount
		{
			get
			{
				return amount;
			}
			set
			{
				amount = value;
			}
		}
		[JsonProperty("web")]
		public bool ByWEB
		{
			get
			{
				return byWeb;
			}
			set
			{
				byWeb = value;
			}
		}
		[JsonProperty("instrument_name")]
		public string InstrumentName
		{
			get
			{
				return instrumentName;
			}
			set
			{
				instrumentName = value;
			}
		}
		[JsonProperty("advanced")]
		public string Advanced
		{
			get
			{
				return advanced;
			}
			set
			{
				advanced = value;
			}
		}
		[JsonProperty("triggered")]
		public bool Triggered
		{
			get
			{
				return triggered;
			}
			set
			{
				triggered = value;
			}
		}
		[JsonProperty("block_trade")]
		public bool BlockTrade
		{
			get
			{
				return blockTrade;
			}
			set
			{
				blockTrade = value;
			}
		}
		[JsonProperty("original_order_type")]
		public string OriginalOrderType
		{
			get
			{
				return originalOrderType;
			}
			set
			{
				originalOrderType = value;
			}
		}
		/// <summary>
		/// The converter attribute routes only this key through DecimalNullableConverter. Every
		/// other decimal on Order uses the serializer's normal number handling.
		/// </summary>
		[JsonProperty("price")]
		[JsonConverter(typeof(DecimalNullableConverter))]
		public decimal? Price
		{
			get
			{
				return price;
			}
			set
			{
				price = value;
			}
		}
		[JsonProperty("time_in_force")]
		public TIF TIF
		{
			get
			{
				return timeInForce;
			}
			set
			{
				timeInForce = value;
			}
		}
		[JsonProperty("auto_replaced")]
		public bool AutoReplaced
		{
			get
			{
				return autoReplaced;
			}
			set
			{
				autoReplaced = value;
			}
		}
		[JsonProperty("stop_order_id")]
		public string StopOrderId
		{
			get
			{
				return stopOrderId;
			}
			set
			{
				stopOrderId = value;
			}
		}
		[JsonProperty("last_update_timestamp")]
		public long LastUpdateTimestamp
		{
			get
			{
				return lastUpdateTimestamp;
			}
			set
			{
				lastUpdateTimestamp = value;
			}
		}
		[JsonProperty("post_only")]
		public bool PostOnly
		{
			get
			{
				return postOnly;
			}
			set
			{
				postOnly = value;
			}
		}
		[JsonProperty("replaced")]
		public bool Replaced
		{
			get
			{
				return replaced;
			}
			set
			{
				replaced = value;
			}
		}
		[JsonProperty("filled_amount")]
		public decimal FilledAmount
		{
			get
			{
				return filledAmount;
			}
			set
			{
				filledAmount = value;
			}
		}
		[JsonProperty("average_price")]
		public decimal AveragePrice
		{
			get
			{
				return averagePrice;
			}
			set
			{
				averagePrice = value;
			}
		}
		[JsonProperty("order_id")]
		public string OrderId
		{
			get
			{
				return orderId;
			}
			set
			{
				orderId = value;
			}
		}
		[JsonProperty("reduce_only")]
		public bool ReduceOnly
		{
			get
			{
				return reduceOnly;
			}
			set
			{
				reduceOnly = value;
			}
		}
		[JsonProperty("commission")]
		public decimal Commission
		{
			get
			{
				return commission;
			}
			set
			{
				commission = value;
			}
		}
		[JsonProperty("app_name")]
		public string AppName
		{
			get
			{
				return appName;
			}
			set
			{
				appName = value;
			}
		}
		[JsonProperty("stop_price")]
		public decimal StopPrice
		{
			get
			{
				return stopPrice;
			}
			set
			{
				stopPrice = value;
			}
		}
		[JsonProperty("label")]
		public string Label
		{
			get
			{
				return label;
			}
			set
			{
				label = value;
			}
		}
		[JsonProperty("creation_timestamp")]
		public long CreationTimestamp
		{
			get
			{
				return creationTimestamp;
			}
			set
			{
				creationTimestamp = value;
			}
		}
		[JsonProperty("direction")]
		public Direction Direction
		{
			get
			{
				return direction;
			}
			set
			{
				direction = value;
			}
		}
		[JsonProperty("is_liquidation")]
		public bool IsLiquidation
		{
			get
			{
				return isLiquidation;
			}
			set
			{
				isLiquidation = value;
			}
		}
		[JsonProperty("order_type")]
		public OrderType OrderType
		{
			get
			{
				return orderType;
			}
			set
			{
				orderType = value;
			}
		}
		[JsonProperty("usd")]
		public decimal InUSD
		{
			get
			{
				return inUsd;
			}
			set
			{
				inUsd = value;
			}
		}
		[JsonProperty("profit_loss")]
		public decimal PL
		{
			get
			{
				return profitLoss;
			}
			set
			{
				profitLoss = value;
			}
		}
		[JsonProperty("implv")]
		public decimal InIMPLV
		{
			get
			{
				return implv;
			}
			set
			{
				implv = value;
			}
		}
		[JsonProperty("trigger")]
		public TriggerType TriggerType
		{
			get
			{
				return triggerType;
			}
			set
			{
				triggerType = value;
			}
		}
		/// <summary>
		/// True for any nonzero profit or loss, including a negative one. An exact 0 counts as
		/// none, so a flat result and a missing profit_loss key look the same.
		/// </summary>
		public bool HasProfitLoss
		{
			get
			{
				return PL != 0m;
			}
		}
	}
	/// <summary>
	/// Converts a JSON value to a decimal? by parsing its text, and returns null instead of
	/// throwing when the text is not a number.
	/// </summary>
	internal class DecimalNullableConverter : JsonConverter
	{
		public override bool CanConvert(Type objectType)
		{
			return true;
		}
		public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
		{
			decimal result;
			// The token is read as a string and parsed with the invariant culture, so a dot is the
			// decimal separator whatever the machine's locale. NumberStyles.Any also accepts
			// signs, exponents and thousands separators. For example, "4120.5" gives 4120.5, while
			// a word that is not a number gives null.
			if (!decimal.TryParse(serializer.Deserialize<JToken>(reader).Value<string>(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out result))
			{
				return null;
			}
			return result;
		}
		public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
		{
		}
	}
}
