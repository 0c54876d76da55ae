/*
 * Describes a USDT-margined swap contract symbol, and a futures variant that inherits everything
 * from it and changes only the reported SymbolType. The quote currency is fixed rather than
 * deserialized, and the margin mode and leverage settings sit in plain fields behind the
 * properties.
 */
using HuobiGlobalFullVendor.API;
using HuobiGlobalFullVendor.Misc;
using Newtonsoft.Json;

namespace HuobiGlobalFullVendor.Protocol.REST
{
	/// <summary>
	/// Symbol info
	/// </summary>
	internal class HuobiSwapSymbol : HuobiContractSymbol, IHuobiSwapSymbol
	{
		internal const string USDT = "USDT";
		#region Private fields
		private HuobiGlobalSymbolUsdtSwapMarginMode _supportedMardinMode;
		private int[] _availableCrossLeverageRates;
		private int _crossLeverageRate;
		#endregion
		#region Public properties
		/// <summary>
		/// Supporting margin mode
		/// </summary>
		[JsonProperty("support_margin_mode")]
		public HuobiGlobalSymbolUsdtSwapMarginMode SupportedMardinMode
        {
			get { return _supportedMardinMode; }
			set { _supportedMardinMode = value; }
        }
		public override HuobiGlobalSymbolType SymbolType => HuobiGlobalSymbolType.UsdtSwapContractSymbol;
		public override bool IsInverseContract => false;

		/// <summary>
		/// Always returns the USDT constant, whatever the payload holds, so every swap or futures
		/// symbol of this class is quoted in USDT.
		/// </summary>
		public override string QuoteCurrency => HuobiSwapSymbol.USDT;

		/// <summary>
		/// Cross leverage
		/// </summary>
		public int[] AvailableCrossLeverageRates
        {
			get { return _availableCrossLeverageRates; }
			set { _availableCrossLeverageRates = value; }
        }

		public int CrossLeverageRate
        {
			get { return _crossLeverageRate; }
			set { _crossLeverageRate = value; }
        }
        #endregion
    }

	/// <summary>
	/// Only SymbolType differs, which moves the symbol into the futures branches of the naming
	/// switches.
	/// </summary>
	class HuobiFuturesSymbol : HuobiSwapSymbol
    {
		public override HuobiGlobalSymbolType SymbolType => HuobiGlobalSymbolType.UsdtFuturesSymbol;
    }
}
