/*
 * Defines a candle symbol attribute that holds a true/false flag. ChangeAttributeForSymbol
 * rewrites the symbol string, setting one attribute key to the flag's text, and the check hook
 * does no validation.
 */
using System;
using com.dxfeed.api.candle;
using com.dxfeed.api.events.market;

using TradingPlatform.BusinessLayer;


namespace DxFeedVendor.API;
	/// <summary>
	///  Specified to filter history candle prices
	/// </summary>
	public class HistoryCandleClosePriceTypeAttribute : ICandleSymbolAttribute
	{
		private const string ISLASTPRICEATTRIBUTEKEY = "tho";
		readonly bool HASLASTPRICE;

		/// <summary>
		/// Ctor
		/// </summary>
		public HistoryCandleClosePriceTypeAttribute(bool isLastPrice)
		{
			HASLASTPRICE = isLastPrice;
		}

		/// <inheritdoc/>
		public string ChangeAttributeForSymbol(string symbol) =>
			MarketEventSymbols.ChangeAttributeStringByKey(symbol, 
						a.z.낚날(), 
						HASLASTPRICE.ToString().ToLower());

		/// <inheritdoc/>
		public void CheckInAttributeImpl(CandleSymbol candleSymbol) { }
	}
