using Newtonsoft.Json;

namespace 냶
{
	/// <summary>
	/// Instrument description as returned by the exchange; its name also serves as the Id.
	/// </summary>
	class Instrument : 넌.InstrumentBase, ITradingInstrument
	{
		/// <summary>
		/// USD_EOS
		/// </summary>
		[JsonProperty("instrument_name")]
		public string Name
		{
			get { return name; }
			set { name = value; }
		}

		/// <summary>
		/// The currency to buy or sell, eg. 'EOS'
		/// </summary>
		[JsonProperty("base_currency")]
		public string BaseCurrency
		{
			get { return baseCurrency; }
			set { baseCurrency = value; }
		}

		/// <summary>
		/// The currency to pay with, eg 'USD'
		/// </summary>
		[JsonProperty("quote_currency")]
		public string QuoteCurrency
		{
			get { return quoteCurrency; }
			set { quoteCurrency = value; }
		}

		/// <summary>
		/// The quote currency passed through the inherited formatter; null QuoteCurrency goes to it
		/// unchanged.
		/// </summary>
		public string FormattedQuoteCurrencyName
		{
			get
			{
				return 낿(QuoteCurrency);
			}
		}

		/// <summary>
		/// Number of Price decimal, e.g. 2 for USD (ie. 2 decimals : 0.01 USD per Price tick))
		/// </summary>
		[JsonProperty("price_decimals")]
		public int PriceDecimal
		{
			get { return priceDecimal; }
			set { priceDecimal = value; }
		}

		/// <summary>
		/// Number of Quantity decimal, e.g. 3 for EOS
		/// </summary>
		[JsonProperty("quantity_decimals")]
		public int QuantityDecimal
		{
			get { return quantityDecimal; }
			set { quantityDecimal = value; }
		}

		/// <summary>
		/// Is 3x Margin Leverage enabled (value: true or false)
		/// </summary>
		[JsonProperty("margin_trading_enabled")]
		public bool MarginTradingEnabled
		{
			get { return marginTradingEnabled; }
			set { marginTradingEnabled = value; }
		}

		/// <summary>
		/// Same value as Name; no separate field is kept.
		/// </summary>
		public string Id
		{
			get
			{
				return Name;
			}
		}

		/// <summary>
		/// Fixed leverage derived from the margin flag: 3 when margin trading is enabled, otherwise
		/// 1, e.g. a margin instrument gives 3.
		/// </summary>
		public double Leverage
		{
			get
			{
				if (MarginTradingEnabled)
				{
					return 3;
				}
				else
				{
					return 1;
				}
			}
		}

		string name; //"instrument_name": "USD_EOS",
		string baseCurrency;
		string quoteCurrency;
		int priceDecimal;
		int quantityDecimal;
		bool marginTradingEnabled;
	}
}
