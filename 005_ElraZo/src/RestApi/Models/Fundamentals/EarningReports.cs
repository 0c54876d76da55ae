/*
 * Holds one earnings-per-share and dividend record as a plain data object for System.Text.Json.
 * Every public property reads and writes its own private backing field, with no checks, no
 * conversion and no state shared with other properties. A [JsonPropertyName] attribute fixes each
 * property's JSON key. When deserializing, the serializer creates the object and then calls the
 * setter for each key present, in whatever order the keys appear. Keys with no matching property
 * are ignored by default. Serializing calls every getter and writes all 23 values, including ones
 * still at their defaults.
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Fundamentals
{
    public partial class EarningReports
    {
        /// <summary>
        /// Text fields start as null. When a key is absent from the input, the matching getter
        /// returns null, so callers that format or compare these values must allow for that.
        /// </summary>
        private string _shareClassId;
        private string _asOfDate;
        private string _currencyId;
        private string _fiscalYearEnd;
        private string _period;
        private string _reportType;
        /// <summary>
        /// Numeric fields are single-precision float and start at 0. A missing key and a key sent
        /// as 0 both end up as 0. Re-serializing writes 0 either way, so after a round trip the two
        /// cases cannot be told apart. A JSON null for any of these value-type properties makes
        /// System.Text.Json throw rather than store 0.
        /// </summary>
        private float _basicAverageShares;
        private float _basicContinuousOperations;
        private float _basicEps;
        private float _continuingAndDiscontinuedBasicEps;
        private float _continuingAndDiscontinuedDilutedEps;
        private float _dilutedAverageShares;
        private float _dilutedContinuousOperations;
        private float _dilutedEps;
        private float _dividendCoverageRatio;
        private float _dividendPerShare;
        /// <summary>
        /// Dates are kept as raw strings with no parsing. Whatever format the input uses comes back
        /// unchanged, and sorting by them compares text, not time.
        /// </summary>
        private string _fileDate;
        /// <summary>
        /// Starts as false, so after deserializing, a missing key and an explicit false look the
        /// same.
        /// </summary>
        private bool _fiscalYearEndChange;
        private float _normalizedBasicEps;
        private float _normalizedDilutedEps;
        private string _periodEndingDate;
        private float _reportedNormalizedDilutedEps;
        private float _totalDividendPerShare;

        /// <summary>
        /// The attribute's key equals the property name, so renaming the C# property later keeps
        /// the JSON key unchanged. System.Text.Json matches keys case-sensitively by default, so
        /// "Share_Class_Id" would not fill this property unless the options turn on
        /// case-insensitive matching.
        /// </summary>
        [JsonPropertyName("share_class_id")]
        public string share_class_id
        {
            get
            {
                return _shareClassId;
            }

            set
            {
                _shareClassId = value;
            }
        }
        
        [JsonPropertyName("as_of_date")]
        public string as_of_date
        {
            get
            {
                return _asOfDate;
            }

            set
            {
                _asOfDate = value;
            }
        }
        
        [JsonPropertyName("currency_id")]
        public string currency_id
        {
            get
            {
                return _currencyId;
            }

            set
            {
                _currencyId = value;
            }
        }
        
        [JsonPropertyName("fiscal_year_end")]
        public string fiscal_year_end
        {
            get
            {
                return _fiscalYearEnd;
            }

            set
            {
                _fiscalYearEnd = value;
            }
        }
        
        [JsonPropertyName("period")]
        public string period
        {
            get
            {
                return _period;
            }

            set
            {
                _period = value;
            }
        }
       
        [JsonPropertyName("report_type")]
        public string report_type
        {
            get
            {
                return _reportType;
            }

            set
            {
                _reportType = value;
            }
        }
        
        /// <summary>
        /// A float keeps only about seven significant digits, so large share counts come back
        /// slightly changed: a value of 123456789 is stored as 123456792, the nearest float.
        /// </summary>
        [JsonPropertyName("basic_average_shares")]
        public float basic_average_shares
        {
            get
            {
                return _basicAverageShares;
            }

            set
            {
                _basicAverageShares = value;
            }
        }
      
        [JsonPropertyName("basic_continuous_operations")]
        public float basic_continuous_operations
        {
            get
            {
                return _basicContinuousOperations;
            }

            set
            {
                _basicContinuousOperations = value;
            }
        }
        
        /// <summary>
        /// The property and its key use the name as it stands, with underscores between the
        /// letters. The JSON input must spell the key exactly this way for the value to land here.
        /// </summary>
        [JsonPropertyName("basic_e_p_s")]
        public float  basic_e_p_s
        {
            get
            {
                return _basicEps;
            }

            set
            {
                _basicEps = value;
            }
        }
       
        [JsonPropertyName("continuing_and_discontinued_basic_e_p_s")]
        public float continuing_and_discontinued_basic_e_p_s
        {
            get
            {
                return _continuingAndDiscontinuedBasicEps;
            }

            set
            {
                _continuingAndDiscontinuedBasicEps = value;
            }
        }
       
        [JsonPropertyName("continuing_and_discontinued_diluted_e_p_s")]
        public float continuing_and_discontinued_diluted_e_p_s
        {
            get
            {
                return _continuingAndDiscontinuedDilutedEps;
            }

            set
            {
                _continuingAndDiscontinuedDilutedEps = value;
            }
        }
        
        [JsonPropertyName("diluted_average_shares")]
        public float diluted_average_shares
        {
            get
            {
                return _dilutedAverageShares;
            }

            set
            {
                _dilutedAverageShares = value;
            }
        }
      
        [JsonPropertyName("diluted_continuous_operations")]
        public float diluted_continuous_operations
        {
            get
            {
                return _dilutedContinuousOperations;
            }

            set
            {
                _dilutedContinuousOperations = value;
            }
        }
       
        [JsonPropertyName("diluted_e_p_s")]
        public float diluted_e_p_s
        {
            get
            {
                return _dilutedEps;
            }

            set
            {
                _dilutedEps = value;
            }
        }
      
        [JsonPropertyName("dividend_coverage_ratio")]
        public float dividend_coverage_ratio
        {
            get
            {
                return _dividendCoverageRatio;
            }

            set
            {
                _dividendCoverageRatio = value;
            }
        }
       
        /// <summary>
        /// Values must arrive as JSON numbers. A quoted value such as "1.5" throws unless the
        /// serializer options allow reading numbers from strings.
        /// </summary>
        [JsonPropertyName("dividend_per_share")]
        public float dividend_per_share
        {
            get
            {
                return _dividendPerShare;
            }

            set
            {
                _dividendPerShare = value;
            }
        }
        
        [JsonPropertyName("file_date")]
        public string file_date
        {
            get
            {
                return _fileDate;
            }

            set
            {
                _fileDate = value;
            }
        }
        
        /// <summary>
        /// Accepts only the JSON literals true and false. A quoted "true" or a number such as 1
        /// makes deserialization throw.
        /// </summary>
        [JsonPropertyName("fiscal_year_end_change")]
        public  bool fiscal_year_end_change
        {
            get
            {
                return _fiscalYearEndChange;
            }

            set
            {
                _fiscalYearEndChange = value;
            }
        }
       
        [JsonPropertyName("normalized_basic_e_p_s")]
        public float normalized_basic_e_p_s
        {
            get
            {
                return _normalizedBasicEps;
            }

            set
            {
                _normalizedBasicEps = value;
            }
        }
        
        [JsonPropertyName("normalized_diluted_e_p_s")]
        public float normalized_diluted_e_p_s
        {
            get
            {
                return _normalizedDilutedEps;
            }

            set
            {
                _normalizedDilutedEps = value;
            }
        }
       
        [JsonPropertyName("period_ending_date")]
        public string period_ending_date
        {
            get
            {
                return _periodEndingDate;
            }

            set
            {
                _periodEndingDate = value;
            }
        }
        
        [JsonPropertyName("reported_normalized_diluted_e_p_s")]
        public float reported_normalized_diluted_e_p_s
        {
            get
            {
                return _reportedNormalizedDilutedEps;
            }

            set
            {
                _reportedNormalizedDilutedEps = value;
            }
        }
       
        /// <summary>
        /// Stored independently of dividend_per_share. No code here derives one from the other or
        /// checks that they agree.
        /// </summary>
        [JsonPropertyName("total_dividend_per_share")]
        public float total_dividend_per_share
        {
            get
            {
                return _totalDividendPerShare;
            }

            set
            {
                _totalDividendPerShare = value;
            }
        }
    }
}
