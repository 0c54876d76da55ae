/*
 * Holds one instrument's description, filled by Newtonsoft.Json from snake_case JSON fields, and
 * derives Id and IsUSDCBased from the stored values each time they are read. IsSynthetic has no
 * JSON mapping and a private setter, so only a constructor sets it; the parameterless constructor,
 * which Json.NET uses, passes false.
 */
namespace DeribitVendor.Entities
{
	internal class Instrument
	{
		public Instrument()
			: this(false)
		{
		}

		/// <summary>
		/// The flag is fixed for the object's lifetime; Id depends on it.
		/// </summary>
		public Instrument(bool isSynthetic)
		{
			IsSynthetic = isSynthetic;
		}

		[Newtonsoft.Json.JsonProperty("tick_size")]
		public decimal TickSize { get; set; }

		[Newtonsoft.Json.JsonProperty("taker_commission")]
		public decimal TakerCommission { get; set; }

		[Newtonsoft.Json.JsonProperty("settlement_period")]
		public string SettlementPeriod { get; set; }

		[Newtonsoft.Json.JsonProperty("quote_currency")]
		public string QuoteCurrency { get; set; }

		[Newtonsoft.Json.JsonProperty("min_trade_amount")]
		public decimal MinTradeAmount { get; set; }

		[Newtonsoft.Json.JsonProperty("maker_commission")]
		public decimal MakerCommission { get; set; }

		[Newtonsoft.Json.JsonProperty("leverage")]
		public decimal Leverage { get; set; }

		[Newtonsoft.Json.JsonProperty("kind")]
		public InstrumentKind Kind { get; set; }

		[Newtonsoft.Json.JsonProperty("is_active")]
		public bool IsActive { get; set; }

		[Newtonsoft.Json.JsonProperty("instrument_name")]
		public string Name { get; set; }

		/// <summary>
		/// Both timestamps are kept as raw numbers with no conversion here.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("expiration_timestamp")]
		public long ExpirationTimestamp { get; set; }

		[Newtonsoft.Json.JsonProperty("creation_timestamp")]
		public long CreationTimestamp { get; set; }

		[Newtonsoft.Json.JsonProperty("contract_size")]
		public decimal ContractSize { get; set; }

		[Newtonsoft.Json.JsonProperty("base_currency")]
		public string BaseCurrency { get; set; }

		/// <summary>
		/// A field missing from the JSON keeps its type's default, e.g. StrikePrice stays 0.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("option_type")]
		public OptionType OptionType { get; set; }

		[Newtonsoft.Json.JsonProperty("strike")]
		public decimal StrikePrice { get; set; }

		/// <summary>
		/// The initializer runs before the constructor body, which then assigns the real value.
		/// </summary>
		public bool IsSynthetic { get; private set; } = false;

		public string Id
		{
			get
			{
				// For a synthetic instrument the StringTable.SyntheticPrefix() text is put before
				// Name; otherwise Id equals Name, so the same Name yields two different Ids
				// depending on the flag.
				return IsSynthetic ? StringTable.SyntheticPrefix() + Name : Name;
			}
		}

		public bool IsUSDCBased
		{
			get
			{
				// String == is ordinal and case-sensitive, so a quote currency differing only in
				// letter case gives false, as does a null QuoteCurrency.
				return QuoteCurrency == StringTable.UsdcCurrency();
			}
		}
	}
}
