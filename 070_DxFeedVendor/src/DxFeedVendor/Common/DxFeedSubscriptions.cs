/*
 * Turns an array of subscription codes into feature flags and builds the candle symbol for a
 * history request. GetCandleSymbol collects the request's period, price level, price type and
 * close-price flag. For non-index XNAS requests without the CTA/UTP flag, it also adds an exchange
 * attribute. It then passes the first attribute as the leading one and the rest as extras.
 */
using System.Linq;
using System.Collections.Generic;
using System.Text.Json;

using TradingPlatform.BusinessLayer;
using DxFeedVendor.API;
using DxFeedVendor.Utils;
using DxFeedVendor.Models;

using com.dxfeed.api.candle;

namespace DxFeedVendor.Common
{
	class DxFeedSubscriptions
	{
		#region Constants
		internal const string NtvCode = "NTV";
		internal const string NBasicCode = "NBASIC";
		internal const string CtaUtpCode = "CTAUTP";
		internal const string CtaUtpNtvCode = "ctautpNTV";
		internal const string EdgxFodCode = "EDGXfod";
		internal const string CboeOneScanCode = "CBOEONE-SCAN";
		#endregion

		#region Vars
		/// <summary>
		/// Defaults to empty, so the parameterless constructor leaves every flag false.
		/// </summary>
		private readonly string[] exchangeCodes = [];

		private readonly bool hasNtv = default;
		private readonly bool hasCtaUtp = default;
		private readonly bool hasNBasic = default;
		private readonly bool hasEdgxFod = default;
		private readonly bool supportScanner = default;
		#endregion

		public bool HasNTV => hasNtv;

		public bool HasCTAUTP => hasCtaUtp;

		public bool HasNBASIC => hasNBasic;

		public bool HasEDGXfod => hasEdgxFod;

		public bool SupportScanner => supportScanner;

		public DxFeedSubscriptions() { }

		public DxFeedSubscriptions(string[] exchangeCodes) : this()
		{
			this.exchangeCodes = exchangeCodes;
			foreach (var exchange in this.exchangeCodes)
			{
				// Each code is compared exactly and case-sensitively. Unknown codes are ignored,
				// and a duplicate just sets the same flag again. Two different codes set the
				// CTA/UTP flag.
				if (exchange == a.z.낚냖()) hasNtv = true;
				else if (exchange == a.z.낚냄()) hasNBasic = true;
				else if (exchange == a.z.낚냋() || exchange == a.z.낚낟()) hasCtaUtp = true;
				else if (exchange == a.z.낚냆()) hasEdgxFod = true;
				else if (exchange == a.z.낚냘()) supportScanner = true;
			}
		}


		internal CandleSymbol GetCandleSymbol(DxFeedCandleRequest request)
		{
			var parameters = new List<ICandleSymbolAttribute>();

			if (request.Period != null) parameters.Add(request.Period);
			if (request.PriceLevel != null) parameters.Add(request.PriceLevel);
			if (request.PriceType != null) parameters.Add(request.PriceType);

			// Only the last-price close type adds an attribute; any other close type leaves the
			// symbol's default.
			if (request.CandleClosePriceType == DxFeedClosePriceType.LastPrice)
				parameters.Add(new HistoryCandleClosePriceTypeAttribute(true));

			if (request.SymbolType != SymbolType.Indexes && request.IsXNAS && !HasCTAUTP)
			{
				char exchangeCode = DxFeedConst.Exchanges[a.z.냔()].Code;
				parameters.Add(CandleSymbolAttributes.Exchange.NewExchange(exchangeCode));
			}

			// CandleSymbol.ValueOf takes one leading attribute plus an array of the rest, so the
			// list is split. For example, a period and a price type become ValueOf(id, period,
			// [priceType]).
			if (parameters.Count > 1)
			{
				var generalAttribute = parameters.First();
				parameters.Remove(generalAttribute);
				return CandleSymbol.ValueOf(request.SymbolId, generalAttribute, [.. parameters]);
			}

			// Exactly one attribute is passed alone; with none, the plain symbol is built.
			if (parameters.Count == 1)
				return CandleSymbol.ValueOf(request.SymbolId, parameters[default]);

			return CandleSymbol.ValueOf(request.SymbolId);
		}
	}
}
