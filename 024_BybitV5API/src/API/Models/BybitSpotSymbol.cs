/*
 * Spot-market symbol that fixes its type and category to spot and reports support for realtime
 * quotes and order book but not mark price. It has no position mode. It builds its terminal id and
 * display name from the base fields on first read and caches them, so later changes to Symbol or
 * the coins are not reflected.
 */
using System;
using System.Text;

namespace BybitV5API.API.Models;

public class BybitSpotSymbol : BybitSymbol
{
	private const string SPOT_SUFFIX = "SPOT";

	private string? terminalSymbolId;

	private string? symbolName;

	public override string TerminalSymbolId
	{
		get
		{
			// The cached value is returned as-is after the first call, so Symbol must be set
			// before the first read.
			if (terminalSymbolId != null)
			{
				return terminalSymbolId;
			}
			StringBuilder stringBuilder = new StringBuilder();
			StringBuilder stringBuilder2 = stringBuilder.Append(base.Symbol).Append('_');
			// Symbol "BTCUSDT" yields "BTCUSDT_SPOT".
			return terminalSymbolId = stringBuilder2.Append(SPOT_SUFFIX).ToString();
		}
	}

	public override string SymbolName
	{
		get
		{
			if (symbolName != null)
			{
				return symbolName;
			}
			StringBuilder stringBuilder = new StringBuilder();
			// BaseCoin "BTC" and QuoteCoin "USDT" give "BTC/USDT"; a null coin appends nothing,
			// which leaves only the separator on that side.
			StringBuilder stringBuilder2 = stringBuilder.Append(base.BaseCoin).Append('/');
			string? text = base.QuoteCoin;
			return symbolName = stringBuilder2.Append(text).ToString();
		}
	}

	public override BybitSymbolType Type => BybitSymbolType.Spot;

	public override BybitCategory Category => BybitCategory.Spot;

	public override BybitPositionMode? PositionMode => null;

	public override bool IsSupportedRealtimeQuotes => true;

	public override bool IsSupportedRealtimeOrderBook => true;

	public override bool IsSupportedRealtimeMarkPrice => false;

	public BybitSpotSymbol()
	{
	}
}
