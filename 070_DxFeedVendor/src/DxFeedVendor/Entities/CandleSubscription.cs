/*
 * Holds the settings of one candle subscription: a symbol id, dxFeed candle symbol attributes for
 * period, price type and price level, an XNAS flag, an optional symbol type and an optional close
 * price type. The four-argument constructor first chains to the one-argument one, which sets
 * SymbolId, and then fills period, symbol type and price type. SymbolId is fixed after
 * construction. PriceLevel and CandleClosePriceType can be set only within the assembly.
 */
using TradingPlatform.BusinessLayer;
using com.dxfeed.api.candle;

namespace DxFeedVendor.Entities
{
	internal class CandleSubscription
	{
		private string symbolId;

		private ICandleSymbolAttribute period;

		private ICandleSymbolAttribute priceType;

		private ICandleSymbolAttribute priceLevel;

		private bool isXnas;

		/// <summary>
		/// This field is readonly, so only the four-argument constructor can give it a value; with
		/// the other constructor it stays null for good.
		/// </summary>
		private readonly SymbolType? symbolType;

		private ClosePriceType? candleClosePriceType;

		public string SymbolId
		{
			get
			{
				return symbolId;
			}
			private set
			{
				symbolId = value;
			}
		}

		public ICandleSymbolAttribute Period
		{
			get
			{
				return period;
			}
			set
			{
				period = value;
			}
		}

		public ICandleSymbolAttribute PriceType
		{
			get
			{
				return priceType;
			}
			set
			{
				priceType = value;
			}
		}

		public ICandleSymbolAttribute PriceLevel
		{
			get
			{
				return priceLevel;
			}
			internal set
			{
				priceLevel = value;
			}
		}

		public bool IsXNAS
		{
			get
			{
				return isXnas;
			}
			set
			{
				isXnas = value;
			}
		}

		public SymbolType? SymbolType => symbolType;

		public ClosePriceType? CandleClosePriceType
		{
			get
			{
				return candleClosePriceType;
			}
			internal set
			{
				candleClosePriceType = value;
			}
		}

		public CandleSubscription(string symbolId, SymbolType symbolType, ICandleSymbolAttribute period, ICandleSymbolAttribute priceType)
			: this(symbolId)
		{
			Period = period;
			this.symbolType = symbolType;
			PriceType = priceType;
		}

		public CandleSubscription(string symbolId)
		{
			SymbolId = symbolId;
		}
	}
}
