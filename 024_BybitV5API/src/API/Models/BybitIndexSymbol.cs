#region Using directives

using System.Text;
using System.Text.Json.Serialization;

using BybitV5API.API.REST;

#endregion
namespace BybitV5API.API.Models;

/// <summary>
/// Represents a Bybit spot index symbol
/// </summary>
public class BybitIndexSymbol : BybitSymbol
{
	#region Constants
	/// <summary>
	/// Terminal index ids have the form ".SYMBOL_INDEX", e.g. ".BTCUSDT_INDEX".
	/// </summary>
	private const string INDEX_SUFFIX = "INDEX";
	private const char INDEX_PREFFIX = '.';
	#endregion

	#region Fields
	private string terminalSymbolId;
	private string symbolName;
	#endregion

	#region Properties
	public BybitFutureSymbol Underlier { get; }

	/// <summary>
	/// Built once from Symbol, which is copied from the underlier in the constructor, then cached.
	/// </summary>
	public override string TerminalSymbolId
	{
		get
		{
			if (terminalSymbolId != null)
				return terminalSymbolId;

			terminalSymbolId = new StringBuilder()
				.Append(INDEX_PREFFIX)
				.Append(Symbol)
				.Append('_')
				.Append(INDEX_SUFFIX)
				.ToString();
			return terminalSymbolId;
		}
	}

	public override string SymbolName
	{
		get
		{
			if (symbolName != null)
				return symbolName;

			// Display name is the symbol with a leading dot, e.g. ".BTCUSDT".
			symbolName = new StringBuilder()
				.Append(INDEX_PREFFIX)
				.Append(Symbol)
				.ToString();
			return symbolName;
		}
	}

	/// <summary>
	/// Symbol type
	/// </summary>
	public override BybitSymbolType Type => BybitSymbolType.Index;
	public override string Description => "Spot index";

	/// <summary>
	/// Symbol category
	/// </summary>
	public override BybitCategory Category => Underlier.Category;

	/// <summary>
	/// An index cannot hold positions, so it has no position mode.
	/// </summary>
	public override BybitPositionMode? PositionMode => null;

	/// <summary>
	/// Quotes cannot be subscribed
	/// </summary>
	public override bool IsSupportedRealtimeQuotes => false;

	/// <summary>
	/// Order book cannot be subscribed
	/// </summary>
	public override bool IsSupportedRealtimeOrderBook => false;

	/// <summary>
	/// Mark price cannot be subscribed
	/// </summary>
	public override bool IsSupportedRealtimeMarkPrice => false;
	#endregion

	/// <summary>
	/// Copies identity and coins from the future so the index lines up with it; Category reads the
	/// underlier live and throws if its contract type is unsupported.
	/// </summary>
	public BybitIndexSymbol(BybitFutureSymbol symbol)
	{
		Underlier = symbol;
		Symbol = symbol.Symbol;
		BaseCoin = symbol.BaseCoin;
		QuoteCoin = symbol.QuoteCoin;
		SettleCoin = symbol.SettleCoin;
		Price = symbol.Price; // for compatibility
		// A fixed lot size of 1 gives callers a non-null lot size even though an index is not
		// traded.
		LotSize = new() // for compatibility
		{
			Min = 1,
			Max = 1,
			Step = 1
		};
	}
}
