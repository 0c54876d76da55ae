/*
 * Abstract base for exchange symbols. Subclasses supply the raw id, the SymbolType and the online
 * flag. UniqueSymbolId and SymbolName are derived from the id by switching on SymbolType, and
 * subclasses may override either one.
 */
using HuobiGlobalFullVendor.API;
using HuobiGlobalFullVendor.Misc;
using System;

namespace HuobiGlobalFullVendor.Protocol.REST
{
	internal abstract class HuobiSymbol : HuobiBaseSymbol
    {
		#region Private fields
		private string _baseCurrency;
		private string _quoteCurrency;
		#endregion
		#region Public properties
		public abstract string HuobiSymbolId { get; }

		public abstract HuobiGlobalSymbolType SymbolType { get; }

		/// <summary>
		/// Swap types append the USDT prefix value and futures append the CoinSwap prefix value.
		/// Every other type returns the raw id, so a spot id and a contract id stay distinct.
		/// </summary>
		public virtual string UniqueSymbolId => SymbolType switch
		{
			HuobiGlobalSymbolType.CoinSwapContractSymbol or HuobiGlobalSymbolType.UsdtSwapContractSymbol =>
				HuobiSymbolId + Vars.Prefixes._USDT(),
			HuobiGlobalSymbolType.UsdtFuturesSymbol => HuobiSymbolId + Vars.Prefixes._CoinSwap(),
			_ => HuobiSymbolId
		};
		/// <summary>
		/// Contract types turn the id into pair form and append a swap or futures suffix;
		/// HuobiSpotSymbol overrides this with its own currency-pair name.
		/// </summary>
		public virtual string SymbolName => SymbolType switch
		{
			HuobiGlobalSymbolType.CoinSwapContractSymbol or HuobiGlobalSymbolType.UsdtSwapContractSymbol => SwapHuobiSymbolId() + Vars.Prefixes._Swap(),
			HuobiGlobalSymbolType.UsdtFuturesSymbol => SwapHuobiSymbolId() + Vars.Prefixes._Futures(),
			_ => HuobiSymbolId
		};

		public virtual string BaseCurrency { get => _baseCurrency; set => _baseCurrency = value; }

		public virtual string QuoteCurrency { get => _quoteCurrency; set => _quoteCurrency = value; }
		#endregion
		/// <summary>
		/// String.Replace swaps every underscore occurrence, not just the first, and a null
		/// HuobiSymbolId throws here.
		/// </summary>
		protected string SwapHuobiSymbolId() => HuobiSymbolId.Replace(Vars.Prefixes._UnderScore(), Vars.CurrencyPair.Divider);
		public abstract bool IsOnline { get; }
	}
}
