/*
 * Maps one row of a symbol CSV to an object. Each property is bound by its Name attribute to the
 * header column with the same text. Every value is kept as a raw string, with no parsing or
 * validation.
 */
using CsvHelper.Configuration.Attributes;

namespace ZalteVik.HistoryCache
{
	/// <summary>
	/// Header names decide the binding, not column order, so the file's columns may appear in any
	/// order. Renaming a property leaves the mapping alone, but editing a Name string changes which
	/// column the property reads.
	/// </summary>
	internal class SymbolCsvRecord
	{
		/// <summary>
		/// Plain backing fields: the properties add no logic, so a cell's text lands here
		/// unchanged. An empty cell gives an empty string.
		/// </summary>
		private string _id;

		private string _name;

		private string _localId;

		private string _description;

		private string _feedName;

		private string _state;

		private string _type;

		private string _lotSize;

		private string _tickSize;

		private string _exchangeId;

		private string _sessionSetGroupId;

		private string _defaultHistoryType;

		private string _deltaCalculationType;

		private string _baseAssetName;

		private string _baseAssetPrecision;

		private string _quoteAssetName;

		private string _quoteAssetPrecision;

		private string _futuresInfoSpotId;

		private string _futuresInfoUnderlierId;

		private string _futuresInfoExpirationDate;

		private string _futuresInfoRoot;

		private string _optionInfoUnderlierId;

		private string _optionInfoStrikePrice;

		private string _optionInfoStrikeMultiplier;

		private string _optionInfoSeriesName;

		private string _optionInfoOptionType;

		private string _optionInfoExpirationDate;

		private string _exchangeToken;

		/// <summary>
		/// With CsvHelper's default settings, a header that lacks any of these names fails header
		/// validation when records are read. Adding a property therefore adds a required column.
		/// </summary>
		[Name("Id")]
		public string Id
		{
			get
			{
				return _id;
			}
			set
			{
				_id = value;
			}
		}

		[Name("Name")]
		public string Name
		{
			get
			{
				return _name;
			}
			set
			{
				_name = value;
			}
		}

		[Name("LocalId")]
		public string LocalId
		{
			get
			{
				return _localId;
			}
			set
			{
				_localId = value;
			}
		}

		[Name("Description")]
		public string Description
		{
			get
			{
				return _description;
			}
			set
			{
				_description = value;
			}
		}

		[Name("FeedName")]
		public string FeedName
		{
			get
			{
				return _feedName;
			}
			set
			{
				_feedName = value;
			}
		}

		[Name("State")]
		public string State
		{
			get
			{
				return _state;
			}
			set
			{
				_state = value;
			}
		}

		[Name("Type")]
		public string Type
		{
			get
			{
				return _type;
			}
			set
			{
				_type = value;
			}
		}

		/// <summary>
		/// Lot and tick sizes stay as text, so any numeric conversion, and the culture it uses, is
		/// up to the code that reads this record.
		/// </summary>
		[Name("LotSize")]
		public string LotSize
		{
			get
			{
				return _lotSize;
			}
			set
			{
				_lotSize = value;
			}
		}

		[Name("TickSize")]
		public string TickSize
		{
			get
			{
				return _tickSize;
			}
			set
			{
				_tickSize = value;
			}
		}

		[Name("ExchangeId")]
		public string ExchangeId
		{
			get
			{
				return _exchangeId;
			}
			set
			{
				_exchangeId = value;
			}
		}

		[Name("SessionSetGroupId")]
		public string SessionSetGroupId
		{
			get
			{
				return _sessionSetGroupId;
			}
			set
			{
				_sessionSetGroupId = value;
			}
		}

		[Name("DefaultHistoryType")]
		public string DefaultHistoryType
		{
			get
			{
				return _defaultHistoryType;
			}
			set
			{
				_defaultHistoryType = value;
			}
		}

		[Name("DeltaCalculationType")]
		public string DeltaCalculationType
		{
			get
			{
				return _deltaCalculationType;
			}
			set
			{
				_deltaCalculationType = value;
			}
		}

		[Name("BaseAssetName")]
		public string BaseAssetName
		{
			get
			{
				return _baseAssetName;
			}
			set
			{
				_baseAssetName = value;
			}
		}

		/// <summary>
		/// The precision columns are text as well, and nothing here checks their range or whether
		/// they hold integers.
		/// </summary>
		[Name("BaseAssetPrecision")]
		public string BaseAssetPrecision
		{
			get
			{
				return _baseAssetPrecision;
			}
			set
			{
				_baseAssetPrecision = value;
			}
		}

		[Name("QuoteAssetName")]
		public string QuoteAssetName
		{
			get
			{
				return _quoteAssetName;
			}
			set
			{
				_quoteAssetName = value;
			}
		}

		[Name("QuoteAssetPrecision")]
		public string QuoteAssetPrecision
		{
			get
			{
				return _quoteAssetPrecision;
			}
			set
			{
				_quoteAssetPrecision = value;
			}
		}

		/// <summary>
		/// For rows where a FuturesInfo column is blank, the property holds an empty string rather
		/// than null.
		/// </summary>
		[Name("FuturesInfoSpotId")]
		public string FuturesInfoSpotId
		{
			get
			{
				return _futuresInfoSpotId;
			}
			set
			{
				_futuresInfoSpotId = value;
			}
		}

		[Name("FuturesInfoUnderlierId")]
		public string FuturesInfoUnderlierId
		{
			get
			{
				return _futuresInfoUnderlierId;
			}
			set
			{
				_futuresInfoUnderlierId = value;
			}
		}

		/// <summary>
		/// Expiration dates are stored exactly as written in the file, with no date format or time
		/// zone applied.
		/// </summary>
		[Name("FuturesInfoExpirationDate")]
		public string FuturesInfoExpirationDate
		{
			get
			{
				return _futuresInfoExpirationDate;
			}
			set
			{
				_futuresInfoExpirationDate = value;
			}
		}

		[Name("FuturesInfoRoot")]
		public string FuturesInfoRoot
		{
			get
			{
				return _futuresInfoRoot;
			}
			set
			{
				_futuresInfoRoot = value;
			}
		}

		/// <summary>
		/// The OptionInfo columns follow the same pattern as the FuturesInfo ones: raw text, with
		/// blank cells read as empty strings.
		/// </summary>
		[Name("OptionInfoUnderlierId")]
		public string OptionInfoUnderlierId
		{
			get
			{
				return _optionInfoUnderlierId;
			}
			set
			{
				_optionInfoUnderlierId = value;
			}
		}

		[Name("OptionInfoStrikePrice")]
		public string OptionInfoStrikePrice
		{
			get
			{
				return _optionInfoStrikePrice;
			}
			set
			{
				_optionInfoStrikePrice = value;
			}
		}

		[Name("OptionInfoStrikeMultiplier")]
		public string OptionInfoStrikeMultiplier
		{
			get
			{
				return _optionInfoStrikeMultiplier;
			}
			set
			{
				_optionInfoStrikeMultiplier = value;
			}
		}

		[Name("OptionInfoSeriesName")]
		public string OptionInfoSeriesName
		{
			get
			{
				return _optionInfoSeriesName;
			}
			set
			{
				_optionInfoSeriesName = value;
			}
		}

		[Name("OptionInfoOptionType")]
		public string OptionInfoOptionType
		{
			get
			{
				return _optionInfoOptionType;
			}
			set
			{
				_optionInfoOptionType = value;
			}
		}

		/// <summary>
		/// The option expiration date is also plain text, so comparing it with
		/// FuturesInfoExpirationDate means parsing both first.
		/// </summary>
		[Name("OptionInfoExpirationDate")]
		public string OptionInfoExpirationDate
		{
			get
			{
				return _optionInfoExpirationDate;
			}
			set
			{
				_optionInfoExpirationDate = value;
			}
		}

		/// <summary>
		/// The last mapped column, whose value is copied verbatim like all the others.
		/// </summary>
		[Name("ExchangeToken")]
		public string ExchangeToken
		{
			get
			{
				return _exchangeToken;
			}
			set
			{
				_exchangeToken = value;
			}
		}
	}
}
