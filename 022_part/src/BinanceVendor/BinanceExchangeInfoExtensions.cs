/*
 * Reads a symbol's exchange limits from its Filters list. Every getter takes the first filter
 * whose Type matches a filter-type constant and returns one field of it, so if several filters
 * share a type only the earliest counts. When no filter matches, the price, lot-size and most
 * market lot-size getters return 1e-08, the market maximum quantity returns NaN, the maximum
 * amount returns null and the trailing-stop getters return 0. Two further helpers build a symbol
 * name and test for a perpetual contract using resource strings.
 */
using BinanceAPI.Models.MarketData;
using System.Linq;
using HHH = BinanceVendor.Resources;

namespace BinanceVendor
{
	internal static class BinanceExchangeInfoExtensions
	{
		/// <summary>
		/// The three price getters share the price filter; a missing filter gives 1e-08 for the
		/// minimum, the maximum and the tick size alike.
		/// </summary>
		public static double GetMinPrice(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForPrice)?.MinPrice ?? 1e-08;
		public static double GetMaxPrice(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForPrice)?.MaxPrice ?? 1e-08;
		public static double GetPriceStep(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForPrice)?.TickSize ?? 1e-08;

		public static double GetMinQuantity(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForLotSize)?.MinQuantity ?? 1e-08;
		public static double GetMaxQuantity(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForLotSize)?.MaxQuantity ?? 1e-08;
		public static double GetQuantityStep(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForLotSize)?.StepSize ?? 1e-08;

		public static double GetMinQuantityForMarket(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForMarketLotSize)?.MinQuantity ?? 1e-08;
		/// <summary>
		/// Unlike its siblings this falls back to NaN, so a missing market lot-size filter yields
		/// no usable maximum.
		/// </summary>
		public static double GetMaxQuantityForMarket(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForMarketLotSize)?.MaxQuantity ?? double.NaN;
		public static double GetQuantityStepForMarket(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForMarketLotSize)?.StepSize ?? 1e-08;

		/// <summary>
		/// Either filter type matches, so whichever of the two comes first in Filters supplies
		/// MinNotional.
		/// </summary>
		public static double GetMinAmount(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForMinNotional || f.Type == BinanceSymbolFilter.FilterTypeForNotional)?.MinNotional ?? 1e-08;
		/// <summary>
		/// Returns null when neither filter exists, with no numeric default applied.
		/// </summary>
		public static double? GetMaxAmount(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForMaxNotional || f.Type == BinanceSymbolFilter.FilterTypeForNotional)?.MaxNotional;

		public static long GetMinTrailingStopAbovePercent(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForTrailingStopDelta)?.MinTrailingAboveDelta ?? 0;
		public static long GetMaxTrailingStopAbovePercent(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForTrailingStopDelta)?.MaxTrailingAboveDelta ?? 0;
		public static long GetMinTrailingStopBelowPercent(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForTrailingStopDelta)?.MinTrailingBelowDelta ?? 0;
		public static long GetMaxTrailingStopBelowPercent(this BinanceSymbol symbol) => symbol.Filters.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForTrailingStopDelta)?.MaxTrailingBelowDelta ?? 0;

		public static string GetSymbol(this BinanceSymbol symbol) => symbol.BaseAsset + HHH.SymbolConnector + symbol.QuoteAsset;
		/// <summary>
		/// Compares the string exactly with the resource value, so any difference in case or
		/// spacing gives false.
		/// </summary>
		public static bool IsPerpetual(this BinanceSymbol symbol) => symbol.ContractType == HHH.PerpetualContractType;
	}
}
