/*
 * Abstract base for exchange trading symbols. It binds the instrument fields from JSON, such as
 * status, coins, launch and delivery times, and the leverage, price and lot-size filters. It also
 * adds account-side settings like margin mode, leverage and fee rates. Subclasses supply the
 * terminal id, display name, type, category and realtime support flags. Derived values such as the
 * description and the currency names are built from the bound coin fields.
 */
using System;
using System.Text.Json.Serialization;
using BybitV5API.Utils;

namespace BybitV5API.API.Models;

public abstract class BybitSymbol
{
	protected const char CURRENCY_SEPARATOR = '/';

	protected const char WHITESPACE_SEPARATOR = ' ';

	protected const char UNDERSCORE_CHAR = '_';

	[JsonPropertyName("symbol")]
	public string Symbol { get; set; }

	[JsonPropertyName("status")]
	public BybitSymbolStatus? Status { get; set; }

	[JsonPropertyName("baseCoin")]
	public string BaseCoin { get; set; }

	[JsonPropertyName("quoteCoin")]
	public string QuoteCoin { get; set; }

	[JsonPropertyName("settleCoin")]
	public string SettleCoin { get; set; }

	/// <summary>
	/// Raw millisecond timestamp, read through LaunchTime as a UTC DateTime.
	/// </summary>
	[JsonPropertyName("launchTime")]
	public long? launchTime;

	/// <summary>
	/// Raw millisecond timestamp, read through DeliveryDateTime as a UTC DateTime.
	/// </summary>
	[JsonPropertyName("deliveryTime")]
	public long? deliveryTime;

	public DateTime LaunchTime => launchTime.FromMillisecondsToUtcDateTime();

	public DateTime DeliveryDateTime => deliveryTime.FromMillisecondsToUtcDateTime();

	[JsonPropertyName("priceScale")]
	public double? PriceScale { get; set; }

	[JsonPropertyName("leverageFilter")]
	public BybitSymbolLeverageFilter? Leverage { get; set; }

	[JsonPropertyName("priceFilter")]
	public BybitSymbolPriceFilter? Price { get; set; }

	[JsonPropertyName("lotSizeFilter")]
	public BybitSymbolLotSizeFilter? LotSize { get; set; }

	[JsonPropertyName("unifiedMarginTrade")]
	public bool SupportUnifiedMarginTrade { get; set; }

	/// <summary>
	/// True only when the symbol type is Perpetual.
	/// </summary>
	public bool HasSpotIndexSymbol => Type == BybitSymbolType.Perpetual;

	/// <summary>
	/// The request converters send this value as "symbol", so an override changes what goes out in
	/// order bodies.
	/// </summary>
	public virtual string BybitSymbolId => Symbol;

	public virtual string? Description
	{
		get
		{
			// BaseCoin "BTC" with QuoteCurrency "USDT" gives "BTC vs USDT"; the text uses the
			// virtual QuoteCurrency, so a subclass override changes the quote side.
			object arg = BaseCoin;
			string? quoteCurrency = QuoteCurrency;
			return $"{arg} vs {quoteCurrency}";
		}
	}

	public virtual bool HasOptions => false;

	public virtual string? BaseCurrency => BaseCoin;

	public virtual string? QuoteCurrency => QuoteCoin;

	public virtual BybitPositionMode? PositionMode { get; set; }

	public virtual BybitTpSlMode SlTpMode { get; set; }

	public BybitMarginMode? MarginMode { get; set; }

	/// <summary>
	/// Only this class and its subclasses can replace the leverage objects; outside code can only
	/// change their values.
	/// </summary>
	public BybitLeverage CrossLeverage { get; protected set; }

	public BybitLeverage IsolatedLeverage { get; protected set; }

	public double? TakerFeeRate { get; set; }

	public double? MakerFeeRate { get; set; }

	public abstract string TerminalSymbolId { get; }

	public abstract string? SymbolName { get; }

	public abstract BybitSymbolType Type { get; }

	public abstract BybitCategory Category { get; }

	public virtual bool IsInverse => false;

	public virtual bool IsLinear => true;

	public abstract bool IsSupportedRealtimeQuotes { get; }

	public abstract bool IsSupportedRealtimeOrderBook { get; }

	public abstract bool IsSupportedRealtimeMarkPrice { get; }

	protected BybitSymbol()
	{
	}
}
