/*
 * Carries the fundamental figures for one symbol as deserialized by System.Text.Json, and sits in
 * an AmeritradeInstrument as its nested fundamental object. Each property passes straight through
 * to its private field and binds to the JSON key in its JsonPropertyName attribute, so the class
 * keeps numbers exactly as received and computes nothing from them. Three properties are strings
 * (symbol and the two dates) and the other 43 are doubles, and that split decides how missing,
 * null and quoted values behave.
 */
using System.Text.Json.Serialization;

namespace TDAmeritradeVendor.RestApi
{
    /// <summary>
    /// No setter checks its value or any relation between fields, so a low52 above high52, a
    /// negative marketCap or a dividendYield that does not match dividendAmount is kept as given.
    /// </summary>
    public class Fundamental
    {
        /// <summary>
        /// Filled from this object's own symbol key; nothing compares it with the symbol of the
        /// enclosing instrument, so the two can differ.
        /// </summary>
        private string _symbol;

        /// <summary>
        /// Double fields start at 0.0, and a key the payload leaves out keeps that value, so a
        /// missing figure cannot be told apart from a reported zero.
        /// </summary>
        private double _high52;

        private double _low52;

        private double _dividendAmount;

        private double _dividendYield;

        /// <summary>
        /// Kept as raw text with no parsing, so any date format passes through; under default
        /// options a JSON number sent here throws a JsonException instead of being converted.
        /// </summary>
        private string _dividendDate;

        private double _peRatio;

        private double _pegRatio;

        private double _pbRatio;

        private double _prRatio;

        private double _pcfRatio;

        private double _grossMarginTTM;

        private double _grossMarginMRQ;

        private double _netProfitMarginTTM;

        private double _netProfitMarginMRQ;

        private double _operatingMarginTTM;

        private double _operatingMarginMRQ;

        private double _returnOnEquity;

        private double _returnOnAssets;

        private double _returnOnInvestment;

        private double _quickRatio;

        private double _currentRatio;

        private double _interestCoverage;

        private double _totalDebtToCapital;

        private double _ltDebtToEquity;

        private double _totalDebtToEquity;

        private double _epsTTM;

        private double _epsChangePercentTTM;

        private double _epsChangeYear;

        private double _epsChange;

        private double _revChangeYear;

        private double _revChangeTTM;

        private double _revChangeIn;

        private double _sharesOutstanding;

        private double _marketCapFloat;

        private double _marketCap;

        private double _bookValuePerShare;

        private double _shortIntToFloat;

        private double _shortIntDayToCover;

        private double _divGrowthRate3Year;

        private double _dividendPayAmount;

        private string _dividendPayDate;

        private double _beta;

        private double _vol1DayAvg;

        private double _vol10DayAvg;

        private double _vol3MonthAvg;

        /// <summary>
        /// The serializer matches the attribute string, not the C# name, so renaming a property
        /// keeps the wire format, while editing the attribute string makes that value silently stay
        /// at its default.
        /// </summary>
        [JsonPropertyName("symbol")]
        public string symbol
        {
            get
            {
                return _symbol;
            }
            set
            {
                _symbol = value;
            }
        }

        /// <summary>
        /// Because this is a non-nullable double, a JSON null for high52 makes System.Text.Json
        /// throw a JsonException, which aborts the whole instrument parse rather than just this
        /// field; the same holds for every double property below.
        /// </summary>
        [JsonPropertyName("high52")]
        public double high52
        {
            get
            {
                return _high52;
            }
            set
            {
                _high52 = value;
            }
        }

        [JsonPropertyName("low52")]
        public double low52
        {
            get
            {
                return _low52;
            }
            set
            {
                _low52 = value;
            }
        }

        /// <summary>
        /// Default options read only JSON numbers into doubles: a quoted value such as "0.88"
        /// throws unless the caller's JsonSerializerOptions allow reading numbers from strings.
        /// </summary>
        [JsonPropertyName("dividendAmount")]
        public double dividendAmount
        {
            get
            {
                return _dividendAmount;
            }
            set
            {
                _dividendAmount = value;
            }
        }

        [JsonPropertyName("dividendYield")]
        public double dividendYield
        {
            get
            {
                return _dividendYield;
            }
            set
            {
                _dividendYield = value;
            }
        }

        /// <summary>
        /// Independent of dividendPayDate further down; neither setter touches the other, so the
        /// two dates may disagree.
        /// </summary>
        [JsonPropertyName("dividendDate")]
        public string dividendDate
        {
            get
            {
                return _dividendDate;
            }
            set
            {
                _dividendDate = value;
            }
        }

        /// <summary>
        /// The ratio properties hold whatever quotient the payload reports; no division happens in
        /// this class, so there is no divide-by-zero case to guard here.
        /// </summary>
        [JsonPropertyName("peRatio")]
        public double peRatio
        {
            get
            {
                return _peRatio;
            }
            set
            {
                _peRatio = value;
            }
        }

        [JsonPropertyName("pegRatio")]
        public double pegRatio
        {
            get
            {
                return _pegRatio;
            }
            set
            {
                _pegRatio = value;
            }
        }

        [JsonPropertyName("pbRatio")]
        public double pbRatio
        {
            get
            {
                return _pbRatio;
            }
            set
            {
                _pbRatio = value;
            }
        }

        [JsonPropertyName("prRatio")]
        public double prRatio
        {
            get
            {
                return _prRatio;
            }
            set
            {
                _prRatio = value;
            }
        }

        [JsonPropertyName("pcfRatio")]
        public double pcfRatio
        {
            get
            {
                return _pcfRatio;
            }
            set
            {
                _pcfRatio = value;
            }
        }

        /// <summary>
        /// The TTM and MRQ pairs are separate keys and separate fields; setting one never updates
        /// its partner.
        /// </summary>
        [JsonPropertyName("grossMarginTTM")]
        public double grossMarginTTM
        {
            get
            {
                return _grossMarginTTM;
            }
            set
            {
                _grossMarginTTM = value;
            }
        }

        [JsonPropertyName("grossMarginMRQ")]
        public double grossMarginMRQ
        {
            get
            {
                return _grossMarginMRQ;
            }
            set
            {
                _grossMarginMRQ = value;
            }
        }

        [JsonPropertyName("netProfitMarginTTM")]
        public double netProfitMarginTTM
        {
            get
            {
                return _netProfitMarginTTM;
            }
            set
            {
                _netProfitMarginTTM = value;
            }
        }

        [JsonPropertyName("netProfitMarginMRQ")]
        public double netProfitMarginMRQ
        {
            get
            {
                return _netProfitMarginMRQ;
            }
            set
            {
                _netProfitMarginMRQ = value;
            }
        }

        [JsonPropertyName("operatingMarginTTM")]
        public double operatingMarginTTM
        {
            get
            {
                return _operatingMarginTTM;
            }
            set
            {
                _operatingMarginTTM = value;
            }
        }

        [JsonPropertyName("operatingMarginMRQ")]
        public double operatingMarginMRQ
        {
            get
            {
                return _operatingMarginMRQ;
            }
            set
            {
                _operatingMarginMRQ = value;
            }
        }

        /// <summary>
        /// Return and margin figures are stored in whatever scale the payload uses; the class does
        /// not convert between fractions and percentages, so 12.5 stays 12.5.
        /// </summary>
        [JsonPropertyName("returnOnEquity")]
        public double returnOnEquity
        {
            get
            {
                return _returnOnEquity;
            }
            set
            {
                _returnOnEquity = value;
            }
        }

        [JsonPropertyName("returnOnAssets")]
        public double returnOnAssets
        {
            get
            {
                return _returnOnAssets;
            }
            set
            {
                _returnOnAssets = value;
            }
        }

        [JsonPropertyName("returnOnInvestment")]
        public double returnOnInvestment
        {
            get
            {
                return _returnOnInvestment;
            }
            set
            {
                _returnOnInvestment = value;
            }
        }

        /// <summary>
        /// A very large or negative value is stored as given; assigning a double never throws, so
        /// the only failure point for these fields is the JSON read itself.
        /// </summary>
        [JsonPropertyName("quickRatio")]
        public double quickRatio
        {
            get
            {
                return _quickRatio;
            }
            set
            {
                _quickRatio = value;
            }
        }

        [JsonPropertyName("currentRatio")]
        public double currentRatio
        {
            get
            {
                return _currentRatio;
            }
            set
            {
                _currentRatio = value;
            }
        }

        [JsonPropertyName("interestCoverage")]
        public double interestCoverage
        {
            get
            {
                return _interestCoverage;
            }
            set
            {
                _interestCoverage = value;
            }
        }

        [JsonPropertyName("totalDebtToCapital")]
        public double totalDebtToCapital
        {
            get
            {
                return _totalDebtToCapital;
            }
            set
            {
                _totalDebtToCapital = value;
            }
        }

        [JsonPropertyName("ltDebtToEquity")]
        public double ltDebtToEquity
        {
            get
            {
                return _ltDebtToEquity;
            }
            set
            {
                _ltDebtToEquity = value;
            }
        }

        [JsonPropertyName("totalDebtToEquity")]
        public double totalDebtToEquity
        {
            get
            {
                return _totalDebtToEquity;
            }
            set
            {
                _totalDebtToEquity = value;
            }
        }

        [JsonPropertyName("epsTTM")]
        public double epsTTM
        {
            get
            {
                return _epsTTM;
            }
            set
            {
                _epsTTM = value;
            }
        }

        /// <summary>
        /// epsChangePercentTTM, epsChangeYear and epsChange are three distinct keys; only exact
        /// names bind, so a payload spelling such as epsChangePercentTtm would leave this at 0.
        /// </summary>
        [JsonPropertyName("epsChangePercentTTM")]
        public double epsChangePercentTTM
        {
            get
            {
                return _epsChangePercentTTM;
            }
            set
            {
                _epsChangePercentTTM = value;
            }
        }

        [JsonPropertyName("epsChangeYear")]
        public double epsChangeYear
        {
            get
            {
                return _epsChangeYear;
            }
            set
            {
                _epsChangeYear = value;
            }
        }

        [JsonPropertyName("epsChange")]
        public double epsChange
        {
            get
            {
                return _epsChange;
            }
            set
            {
                _epsChange = value;
            }
        }

        [JsonPropertyName("revChangeYear")]
        public double revChangeYear
        {
            get
            {
                return _revChangeYear;
            }
            set
            {
                _revChangeYear = value;
            }
        }

        [JsonPropertyName("revChangeTTM")]
        public double revChangeTTM
        {
            get
            {
                return _revChangeTTM;
            }
            set
            {
                _revChangeTTM = value;
            }
        }

        [JsonPropertyName("revChangeIn")]
        public double revChangeIn
        {
            get
            {
                return _revChangeIn;
            }
            set
            {
                _revChangeIn = value;
            }
        }

        /// <summary>
        /// A double holds whole numbers exactly up to 2^53 (9,007,199,254,740,992), so a share
        /// count of 16,000,000,000 round-trips unchanged, while counts beyond that limit would lose
        /// low digits.
        /// </summary>
        [JsonPropertyName("sharesOutstanding")]
        public double sharesOutstanding
        {
            get
            {
                return _sharesOutstanding;
            }
            set
            {
                _sharesOutstanding = value;
            }
        }

        [JsonPropertyName("marketCapFloat")]
        public double marketCapFloat
        {
            get
            {
                return _marketCapFloat;
            }
            set
            {
                _marketCapFloat = value;
            }
        }

        /// <summary>
        /// Not derived from sharesOutstanding or any price; marketCap and marketCapFloat are read
        /// from the payload as separate numbers and can be inconsistent.
        /// </summary>
        [JsonPropertyName("marketCap")]
        public double marketCap
        {
            get
            {
                return _marketCap;
            }
            set
            {
                _marketCap = value;
            }
        }

        [JsonPropertyName("bookValuePerShare")]
        public double bookValuePerShare
        {
            get
            {
                return _bookValuePerShare;
            }
            set
            {
                _bookValuePerShare = value;
            }
        }

        [JsonPropertyName("shortIntToFloat")]
        public double shortIntToFloat
        {
            get
            {
                return _shortIntToFloat;
            }
            set
            {
                _shortIntToFloat = value;
            }
        }

        /// <summary>
        /// Read as a double, so a fractional day count such as 2.35 is kept rather than truncated.
        /// </summary>
        [JsonPropertyName("shortIntDayToCover")]
        public double shortIntDayToCover
        {
            get
            {
                return _shortIntDayToCover;
            }
            set
            {
                _shortIntDayToCover = value;
            }
        }

        [JsonPropertyName("divGrowthRate3Year")]
        public double divGrowthRate3Year
        {
            get
            {
                return _divGrowthRate3Year;
            }
            set
            {
                _divGrowthRate3Year = value;
            }
        }

        /// <summary>
        /// Separate from dividendAmount near the top; the class keeps both as received and never
        /// derives one from the other.
        /// </summary>
        [JsonPropertyName("dividendPayAmount")]
        public double dividendPayAmount
        {
            get
            {
                return _dividendPayAmount;
            }
            set
            {
                _dividendPayAmount = value;
            }
        }

        /// <summary>
        /// Like dividendDate, stored as unparsed text; a JSON null simply leaves it null because
        /// string is a reference type.
        /// </summary>
        [JsonPropertyName("dividendPayDate")]
        public string dividendPayDate
        {
            get
            {
                return _dividendPayDate;
            }
            set
            {
                _dividendPayDate = value;
            }
        }

        /// <summary>
        /// Any sign is accepted, so a negative beta from the payload is stored unchanged.
        /// </summary>
        [JsonPropertyName("beta")]
        public double beta
        {
            get
            {
                return _beta;
            }
            set
            {
                _beta = value;
            }
        }

        /// <summary>
        /// The three volume averages are doubles, so fractional averages survive without rounding,
        /// and an absent key leaves 0.
        /// </summary>
        [JsonPropertyName("vol1DayAvg")]
        public double vol1DayAvg
        {
            get
            {
                return _vol1DayAvg;
            }
            set
            {
                _vol1DayAvg = value;
            }
        }

        [JsonPropertyName("vol10DayAvg")]
        public double vol10DayAvg
        {
            get
            {
                return _vol10DayAvg;
            }
            set
            {
                _vol10DayAvg = value;
            }
        }

        /// <summary>
        /// When an instance is serialized back with default options, every property is written,
        /// including zero doubles and null strings, so the output carries all 46 keys.
        /// </summary>
        [JsonPropertyName("vol3MonthAvg")]
        public double vol3MonthAvg
        {
            get
            {
                return _vol3MonthAvg;
            }
            set
            {
                _vol3MonthAvg = value;
            }
        }
    }
}
