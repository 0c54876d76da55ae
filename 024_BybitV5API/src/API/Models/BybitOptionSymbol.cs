#region Using directives

using System;
using System.Globalization;
using System.Text;
using System.Text.Json.Serialization;
using System.Text.RegularExpressions;

using BybitV5API.API.REST;

#endregion
namespace BybitV5API.API.Models;

/// <summary>
/// Represents a Bybit options symbol
/// </summary>
public class BybitOptionSymbol : BybitSymbol
{
	#region Constants
	private const string OPTION_SUFFIX = "OPTION";
	#endregion

	#region Fields
	private string underlierId;
	private string terminalSymbolId;
	private double? strikePrice;
	private bool isPopulated;
	#endregion

	#region Properties
	/// <summary>
	/// Option type (Call, Put)
	/// </summary>
	[JsonPropertyName("optionsType")]
	public BybitOptionType? OptionsType { get; set; }

	/// <summary>
	/// Parsed lazily from Symbol on first access, together with StrikePrice.
	/// </summary>
	public string UnderlierBybitId
	{
		get
		{
			if (isPopulated == false)
				PopulateFields();
			return underlierId;
		}
	}
	public BybitSymbol Underlier { get; set; }
	public override BybitSymbolType Type => BybitSymbolType.Option;
	public override BybitCategory Category => BybitCategory.Option;

	public override string TerminalSymbolId
	{
		get
		{
			if (terminalSymbolId != null)
				return terminalSymbolId;

			// Terminal id is the exchange symbol plus "_OPTION", e.g.
			// "BTC-29MAR24-60000-C_OPTION".
			terminalSymbolId = new StringBuilder()
					.Append(Symbol) // no change
					.Append('_')
					.Append(OPTION_SUFFIX)
					.ToString();
			return terminalSymbolId;
		}
	}

	public override string SymbolName => Symbol;
	public double? StrikePrice
	{
		get
		{
			if (isPopulated == false)
				PopulateFields();
			return strikePrice;
		}
	}

	/// <summary>
	/// Quotes can be subscribed
	/// </summary>
	public override bool IsSupportedRealtimeQuotes => true;

	/// <summary>
	/// Order book can be subscribed
	/// </summary>
	public override bool IsSupportedRealtimeOrderBook => true;

	/// <summary>
	/// Mark price can be subscribed
	/// </summary>
	public override bool IsSupportedRealtimeMarkPrice => false; // because it has no underlier perpetual symbol for which it can be subscribed
	#endregion

	/// <summary>
	/// Runs at most once; isPopulated is set even when the symbol does not match, so both fields
	/// then stay null and are not parsed again.
	/// </summary>
	private void PopulateFields()
	{
		// Group 1 is the first two dash parts, group 2 the strike, group 3 a single letter from C
		// to P. For "BTC-29MAR24-60000-C" with QuoteCoin "USDT" the underlier id is
		// "BTC-29MAR24USDT" and the strike 60000.
		var match = Regex.Match(Symbol, @"^(\w+-\w+)-(\d+(?:\.\d+)?)-([C-P])(?:.*)?$");
		if (match.Success)
		{
			// Underlier Bybit ID
			underlierId = match.Groups[1].Value + QuoteCoin;

			// Strike price
			bool success = double.TryParse(match.Groups[2].ValueSpan,
				NumberStyles.Float, CultureInfo.InvariantCulture, out double price);
			// A strike that fails to parse leaves StrikePrice null while the underlier id is still
			// set.
			if (success)
				strikePrice = price;
		}

		isPopulated = true;
	}
}
