#region Using directives

using System;
using System.Text.Json.Serialization;

using BybitV5API.Utils;

#endregion
namespace BybitV5API.API.Models;

/// <summary>
/// Represents a realtime ticker
/// </summary>
public class BybitRealtimeTicker : IBybitMarkPrice, IBybitTimeBased, IBybitIndexPrice, IBybitOptionUnderlierPrice
{
	#region Properties
	/// <summary>
	/// Percent
	/// </summary>
	[JsonPropertyName("price24hPcnt")]
	public double? Price24hPercent { get; set; }

	/// <summary>
	/// Last price
	/// </summary>
	[JsonPropertyName("lastPrice")]
	public double? LastPrice { get; set; }

	/// <summary>
	/// Previous price 24 hours ago
	/// </summary>
	[JsonPropertyName("prevPrice24h")]
	public double? PrevPrice24h { get; set; }

	/// <summary>
	/// High price during the last 24 hours
	/// </summary>
	[JsonPropertyName("highPrice24h")]
	public double? HighPrice24h { get; set; }

	/// <summary>
	/// Low price during the last 24 hours
	/// </summary>
	[JsonPropertyName("lowPrice24h")]
	public double? LowPrice24h { get; set; }

	/// <summary>
	/// Mark price
	/// </summary>
	[JsonPropertyName("markPrice")]
	public double? MarkPrice { get; set; }

	/// <summary>
	/// Index price
	/// </summary>
	[JsonPropertyName("indexPrice")]
	public double? IndexPrice { get; set; }

	/// <summary>
	/// Open interest
	/// </summary>
	[JsonPropertyName("openInterest")]
	public double? OpenInterest { get; set; }

	/// <summary>
	/// Turnover during the last 24 hours
	/// </summary>
	[JsonPropertyName("turnover24h")]
	public double? Turnover24h { get; set; }

	/// <summary>
	/// Volume traded during the last 24 hours
	/// </summary>
	[JsonPropertyName("volume24h")]
	public double? Volume24h { get; set; }

	/// <summary>
	/// Current funding rate
	/// </summary>
	[JsonPropertyName("fundingRate")]
	public double? FundingRate { get; set; }

	/// <summary>
	/// Epoch timestamp for next funding time
	/// </summary>
	[JsonPropertyName("nextFundingTime")]
	public long? NextFundingTimeMs { get; set; }

	/// <summary>
	/// Conversion from <see cref="NextFundingTimeMs"/>
	/// </summary>
	public DateTime? NextFundingTime => NextFundingTimeMs.FromMillisecondsToUtcDateTime();

	/// <summary>
	/// Best bid price for only linear and inverse
	/// </summary>
	[JsonPropertyName("bidPrice")]
	public double? BidPriceGeneral { get; set; }

	/// <summary>
	/// Best bid price for only Option
	/// </summary>
	[JsonPropertyName("bid1Price")]
	public double? Bid1PriceOption { get; set; }

	/// <summary>
	/// Best bid price for linear, inverse and option. 
	/// Note: for option, the value is <see cref="Bid1PriceOption"/>, which may be 0, indicating there are no bids in the current market
	/// </summary>
	public double? BidPrice
	{
		// Linear and inverse replies fill bidPrice, option replies fill bid1Price; the general
		// field wins when both are present.
		get => BidPriceGeneral ?? Bid1PriceOption;
		// Setting writes only the general field, which then hides any option value on reads.
		set => BidPriceGeneral = value;
	}

	/// <summary>
	/// Best bid size for only linear and inverse
	/// </summary>
	[JsonPropertyName("bidSize")]
	public double? BidSizeGeneral { get; set; }

	/// <summary>
	/// Best bid size for only Option
	/// </summary>
	[JsonPropertyName("bid1Size")]
	public double? Bid1SizeOption { get; set; }

	/// <summary>
	/// Best bid size for linear, inverse and option
	/// </summary>
	public double? BidSize
	{
		// Same fallback rule as BidPrice: general size first, then the option size.
		get => BidSizeGeneral ?? Bid1SizeOption;
		set => BidSizeGeneral = value;
	}

	/// <summary>
	/// Best ask price for only linear and inverse
	/// </summary>
	[JsonPropertyName("askPrice")]
	public double? AskPriceGeneral { get; set; }

	/// <summary>
	/// Best ask price for only Option
	/// </summary>
	[JsonPropertyName("ask1Price")]
	public double? Ask1PriceOption { get; set; }

	/// <summary>
	/// Best ask price for linear, inverse and option. 
	/// Note: for option, the value is <see cref="Ask1PriceOption"/>, which may be 0, indicating there are no asks in the current market
	/// </summary>
	public double? AskPrice
	{
		// Linear and inverse ask first, option ask1 as fallback; an option value of 0 means no
		// asks and is returned as 0, not null.
		get => AskPriceGeneral ?? Ask1PriceOption;
		// Writes only the general field, so once set it takes precedence over Ask1PriceOption.
		set => AskPriceGeneral = value;
	}

	/// <summary>
	/// Best ask size for only linear and inverse
	/// </summary>
	[JsonPropertyName("askSize")]
	public double? AskSizeGeneral { get; set; }

	/// <summary>
	/// Best ask size for only Option
	/// </summary>
	[JsonPropertyName("ask1Size")]
	public double? Ask1SizeOption { get; set; }

	/// <summary>
	/// Best ask size for linear, inverse and option
	/// </summary>
	public double? AskSize
	{
		// Same fallback and setter rule as the other best-price properties.
		get => AskSizeGeneral ?? Ask1SizeOption;
		set => AskSizeGeneral = value;
	}

	/// <summary>
	/// The mark price of the underlying asset for which the option contract is based on
	/// </summary>
	[JsonPropertyName("underlyingPrice")]
	public double? UnderlyingPrice { get; set; }

	/// <summary>
	/// A value from -1 to 1, indicating an option contract's price change compared to the underlying asset's price change
	/// </summary>
	[JsonPropertyName("delta")]
	public double? Delta { get; set; }

	/// <summary>
	/// Delta changes with the expiration time
	/// </summary>
	[JsonPropertyName("gamma")]
	public double? Gamma { get; set; }

	/// <summary>
	/// Vega measures what impact 1% change in implied volatility will have on the option price
	/// </summary>
	[JsonPropertyName("vega")]
	public double? Vega { get; set; }

	/// <summary>
	/// Premium decay
	/// </summary>
	[JsonPropertyName("theta")]
	public double? Theta { get; set; }

	/// <summary>
	/// Percentage change of market price over the last 24 hours
	/// </summary>
	[JsonPropertyName("change24h")]
	public double? Change24h { get; set; }

	/// <summary>
	/// UTC time
	/// </summary>
	public DateTime Time { get; set; }
	#endregion
}
