using System;
using Newtonsoft.Json;
using HuobiGlobalFullVendor.Misc;
using HuobiGlobalFullVendor.API;
using Utils;

namespace HuobiGlobalFullVendor.Protocol.REST
{
	/// <summary>
	/// Huobi spot symbol detailed information
	/// </summary>
	internal class HuobiSpotSymbol : HuobiSymbol
	{
		#region Private fields
		/// <summary>
		/// These fields back the overridden currency properties, so the base class's own currency
		/// fields stay unused for spot symbols.
		/// </summary>
		private string _baseCurrency;
		private string _quoteCurrency;
		private double _pricePrecesion;
		private double _amountPrecision;
		private string _symbolId;
		private HuobiSymbolState _state;
		private double _minOrderAmount;
		private double _maxOrderAmount;
		private double _maxOrderValue;
		#endregion
		#region Public properties
		/// <summary>
		/// Base currency
		/// </summary>
		[JsonProperty("bc")]
		public override string BaseCurrency
		{
			get { return _baseCurrency; }
			set { _baseCurrency = value; }
		}

		/// <summary>
		/// Quote currency
		/// </summary>
		[JsonProperty("qc")]
		public override string QuoteCurrency
		{
			get { return _quoteCurrency; }
			set { _quoteCurrency = value; }
		}

		/// <summary>
		/// Price precision valid decimal places of for symbol
		/// </summary>
		[JsonProperty("pp")]
		public double PricePrecision
		{
			get { return _pricePrecesion; }
			set { _pricePrecesion = value; }
		}
		
		/// <summary>
		/// Valid decimal places for amount
		/// </summary>
		[JsonProperty("ap")]
		public double AmountPrecision
		{
			get { return _amountPrecision; }
			set { _amountPrecision = value; }
		}

		/// <summary>
		/// Symbol id
		/// </summary>
		[JsonProperty("symbol")]
		public string SymbolId
		{
			get { return _symbolId; }
			set { _symbolId = value; }
		}

		/// <summary>
		/// Symbol state info
		/// </summary>
		[JsonProperty("state")]
		public HuobiSymbolState State
		{
			get { return _state; }
			set { _state = value; }
		}

		/// <summary>
		/// Minimum order amount
		/// </summary>
		[JsonProperty("minoa")]
		public double MinOrderAmount
		{
			get { return _minOrderAmount; }
			set { _minOrderAmount = value; }
		}

		/// <summary>
		/// Maximum order amount
		/// </summary>
		[JsonProperty("maxoa")]
		public double MaxOrderAmount
		{
			get { return _maxOrderAmount; }
			set { _maxOrderAmount = value; }
		}

		/// <summary>
		/// Minimum order value
		/// </summary>
		[JsonProperty("minov")]
		public double MinOrderValue
		{
			get { return _maxOrderValue; }
			set { _maxOrderValue = value; }
		}

		/// <summary>
		/// Fee has no JsonProperty and an internal setter, so code in this assembly assigns it
		/// after parsing rather than reading it from the reply.
		/// </summary>
		private HuobiFee _fee;
		public HuobiFee Fee
        {
			get { return _fee; }
			internal set { _fee = value; }
        }

		/// <summary>
		/// The raw "symbol" value is the exchange identifier, and UniqueSymbolId uses it unchanged
		/// for spot.
		/// </summary>
		public override string HuobiSymbolId => SymbolId;

		public override HuobiGlobalSymbolType SymbolType => HuobiGlobalSymbolType.Spot;

		/// <summary>
		/// Both currencies are upper-cased and joined by the pair divider, so "btc" and "usdt" give
		/// "BTC", divider, "USDT". A null currency throws here.
		/// </summary>
		public override string SymbolName => BaseCurrency.ToUpper() + Vars.CurrencyPair.Divider + QuoteCurrency.ToUpper();

		/// <summary>
		/// Every state other than Online counts as offline.
		/// </summary>
		public override bool IsOnline => State == HuobiSymbolState.Online;
		#endregion
	}
}
