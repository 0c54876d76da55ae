/*
 * Holds one income-statement record as a flat data object that System.Text.Json fills and writes.
 * Each public property maps one JSON key, named by its [JsonPropertyName] attribute, to a private
 * backing field, through a getter and setter that do nothing else. The properties share no state
 * and no setter depends on another, so keys can arrive in any order and each value is stored as
 * sent. Totals, margins and tax figures are never computed or cross-checked here. Every value is
 * only what the input supplied, or the type's default when its key is absent.
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Fundamentals
{
    /// <summary>
    /// Declares no constructor, so the implicit public parameterless one is used. System.Text.Json
    /// relies on that constructor together with the public setters to create and fill an instance.
    /// </summary>
    public class IncomeStatement
    {
        /// <summary>
        /// Backing fields are declared in two groups, here and again after number_of_share_holders.
        /// A new property needs its own field in one of the groups, and each getter and setter must
        /// name the same field, or values will land in the wrong place.
        /// </summary>
        private string _currencyId;
        private string _fiscalYearEnd;
        private string _period;
        private string _reportType;
        /// <summary>
        /// Float fields start at 0, so an absent key and a reported 0 are indistinguishable once
        /// deserialized. A JSON null for any float property makes the serializer throw instead of
        /// storing 0.
        /// </summary>
        private float _costOfRevenue;
        private float _dilutedNiAvailToComStockholders;
        private float _ebit;
        private float _ebitda;
        /// <summary>
        /// The file dates are plain strings, kept exactly as received without date parsing.
        /// Comparing them compares text, so two formats of the same day do not match.
        /// </summary>
        private string _fileDate;
        private bool _fiscalYearEndChange;
        private float _gainOnSaleOfSecurity;
        private float _generalAndAdministrativeExpense;
        private float _grossProfit;
        private float _interestExpense;
        private float _interestExpenseNonOperating;
        /// <summary>
        /// Held apart from _fileDate. Nothing here copies one into the other, so each is filled
        /// only by its own key, and either can be null while the other is set.
        /// </summary>
        private string _isFileDate;
        private float _netIncome;
        private float _netIncomeCommonStockholders;
        private float _netIncomeContinuousOperations;
        private float _netIncomeFromContinuingAndDiscontinuedOperation;
        private float _netIncomeFromContinuingOperationNetMinorityInterest;
        private float _netIncomeIncludingNoncontrollingInterests;
        private float _netInterestIncome;
        private float _netNonOperatingInterestIncomeExpense;
        private float _normalizedEbitda;
        private float _normalizedIncome;
        private float _normalizedPreTaxIncome;
        /// <summary>
        /// The only int field. A JSON value with a fraction, such as 12.5, or one above 2147483647
        /// makes deserialization throw instead of rounding or clamping.
        /// </summary>
        private int _numberOfShareHolders;

        /// <summary>
        /// Because the attribute pins the key, a renamed property still reads and writes
        /// "currency_id". Matching is case-sensitive unless the serializer options say otherwise.
        /// </summary>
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
        public  string fiscal_year_end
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
        public  string period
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
       
        [JsonPropertyName("cost_of_revenue")]
        public float cost_of_revenue
        {
            get
            {
                return _costOfRevenue;
            }

            set
            {
                _costOfRevenue = value;
            }
        }
        
        /// <summary>
        /// The name and key stand exactly as written, including the joined "availto". The input
        /// must spell the key the same way, or this property keeps its default of 0.
        /// </summary>
        [JsonPropertyName("diluted_n_i_availto_com_stockholders")]
        public float diluted_n_i_availto_com_stockholders
        {
            get
            {
                return _dilutedNiAvailToComStockholders;
            }

            set
            {
                _dilutedNiAvailToComStockholders = value;
            }
        }
       
        /// <summary>
        /// Keys built from separated letters, like "e_b_i_t", must appear in the JSON with the same
        /// underscores. A key written "ebit" is ignored and the value stays 0.
        /// </summary>
        [JsonPropertyName("e_b_i_t")]
        public float e_b_i_t
        {
            get
            {
                return _ebit;
            }

            set
            {
                _ebit = value;
            }
        }
       
        /// <summary>
        /// Stored separately from normalized_e_b_i_t_d_a and e_b_i_t. No code here derives one from
        /// another, so all three hold whatever the input sent.
        /// </summary>
        [JsonPropertyName("e_b_i_t_d_a")]
        public float e_b_i_t_d_a
        {
            get
            {
                return _ebitda;
            }

            set
            {
                _ebitda = value;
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
       
        [JsonPropertyName("gain_on_sale_of_security")]
        public float gain_on_sale_of_security
        {
            get
            {
                return _gainOnSaleOfSecurity;
            }

            set
            {
                _gainOnSaleOfSecurity = value;
            }
        }
        
        /// <summary>
        /// Kept independently of selling_general_and_administration and other_gn_a. No property
        /// here adds the parts up or checks them against a total.
        /// </summary>
        [JsonPropertyName("general_and_administrative_expense")]
        public  float general_and_administrative_expense
        {
            get
            {
                return _generalAndAdministrativeExpense;
            }

            set
            {
                _generalAndAdministrativeExpense = value;
            }
        }
        
        /// <summary>
        /// Not computed from total_revenue minus cost_of_revenue. With inputs of 100, 60 and 50 for
        /// those three keys, all three are stored as given with no error.
        /// </summary>
        [JsonPropertyName("gross_profit")]
        public float gross_profit
        {
            get
            {
                return _grossProfit;
            }

            set
            {
                _grossProfit = value;
            }
        }
        
        [JsonPropertyName("interest_expense")]
        public float interest_expense
        {
            get
            {
                return _interestExpense;
            }

            set
            {
                _interestExpense = value;
            }
        }
        
        [JsonPropertyName("interest_expense_non_operating")]
        public float interest_expense_non_operating
        {
            get
            {
                return _interestExpenseNonOperating;
            }

            set
            {
                _interestExpenseNonOperating = value;
            }
        }
      
        [JsonPropertyName("i_s_file_date")]
        public string i_s_file_date
        {
            get
            {
                return _isFileDate;
            }

            set
            {
                _isFileDate = value;
            }
        }
        
        /// <summary>
        /// Several net-income variants sit side by side in this class, each filled only from its
        /// own key. None falls back to another when its key is missing; it simply stays 0.
        /// </summary>
        [JsonPropertyName("net_income")]
        public float net_income
        {
            get
            {
                return _netIncome;
            }

            set
            {
                _netIncome = value;
            }
        }
        
        [JsonPropertyName("net_income_common_stockholders")]
        public float net_income_common_stockholders
        {
            get
            {
                return _netIncomeCommonStockholders;
            }

            set
            {
                _netIncomeCommonStockholders = value;
            }
        }
        
        [JsonPropertyName("net_income_continuous_operations")]
        public float net_income_continuous_operations
        {
            get
            {
                return _netIncomeContinuousOperations;
            }

            set
            {
                _netIncomeContinuousOperations = value;
            }
        }
     
        [JsonPropertyName("net_income_from_continuing_and_discontinued_operation")]
        public float net_income_from_continuing_and_discontinued_operation
        {
            get
            {
                return _netIncomeFromContinuingAndDiscontinuedOperation;
            }

            set
            {
                _netIncomeFromContinuingAndDiscontinuedOperation = value;
            }
        }
        
        [JsonPropertyName("net_income_from_continuing_operation_net_minority_interest")]
        public  float net_income_from_continuing_operation_net_minority_interest
        {
            get
            {
                return _netIncomeFromContinuingOperationNetMinorityInterest;
            }

            set
            {
                _netIncomeFromContinuingOperationNetMinorityInterest = value;
            }
        }
      
        [JsonPropertyName("net_income_including_noncontrolling_interests")]
        public float net_income_including_noncontrolling_interests
        {
            get
            {
                return _netIncomeIncludingNoncontrollingInterests;
            }

            set
            {
                _netIncomeIncludingNoncontrollingInterests = value;
            }
        }

        [JsonPropertyName("net_interest_income")]
        public float net_interest_income
        {
            get
            {
                return _netInterestIncome;
            }

            set
            {
                _netInterestIncome = value;
            }
        }
        
        [JsonPropertyName("net_non_operating_interest_income_expense")]
        public float net_non_operating_interest_income_expense
        {
            get
            {
                return _netNonOperatingInterestIncomeExpense;
            }

            set
            {
                _netNonOperatingInterestIncomeExpense = value;
            }
        }
     
        [JsonPropertyName("normalized_e_b_i_t_d_a")]
        public float normalized_e_b_i_t_d_a
        {
            get
            {
                return _normalizedEbitda;
            }

            set
            {
                _normalizedEbitda = value;
            }
        }
      
        [JsonPropertyName("normalized_income")]
        public float normalized_income
        {
            get
            {
                return _normalizedIncome;
            }

            set
            {
                _normalizedIncome = value;
            }
        }
       
        [JsonPropertyName("normalized_pre_tax_income")]
        public float normalized_pre_tax_income
        {
            get
            {
                return _normalizedPreTaxIncome;
            }

            set
            {
                _normalizedPreTaxIncome = value;
            }
        }
      
        /// <summary>
        /// Share-holder counts larger than int can hold cannot be read into this property; the
        /// serializer raises an error for them.
        /// </summary>
        [JsonPropertyName("number_of_share_holders")]
        public int number_of_share_holders
        {
            get
            {
                return _numberOfShareHolders;
            }

            set
            {
                _numberOfShareHolders = value;
            }
        }
        /// <summary>
        /// Second group of backing fields, for the properties declared below. They follow the same
        /// default rules as the first group: 0 for floats and null for strings.
        /// </summary>
        private float _operatingExpense;
        private float _operatingIncome;
        private float _operatingRevenue;
        private float _otherGnA;
        private float _otherIncomeExpense;
        private float _otherNonOperatingIncomeExpenses;
        private string _periodEndingDate;
        private float _pretaxIncome;
        private float _reconciledCostOfRevenue;
        private float _reconciledDepreciation;
        private float _researchAndDevelopment;
        private float _sellingAndMarketingExpense;
        private float _sellingGeneralAndAdministration;
        private float _taxEffectOfUnusualItems;
        private float _taxProvision;
        /// <summary>
        /// A rate is stored exactly as sent, with no scaling between fractions and percentages. A
        /// value of 0.21 becomes the nearest float, about 0.2099999934, so an exact equality test
        /// against the double 0.21 fails.
        /// </summary>
        private float _taxRateForCalcs;
        private float _totalExpenses;
        private float _totalOperatingIncomeAsReported;
        private float _totalRevenue;
        private float _totalUnusualItems;
        private float _totalUnusualItemsExcludingGoodwill;

        [JsonPropertyName("operating_expense")]
        public float operating_expense
        {
            get
            {
                return _operatingExpense;
            }

            set
            {
                _operatingExpense = value;
            }
        }
        
        [JsonPropertyName("operating_income")]
        public float operating_income
        {
            get
            {
                return _operatingIncome;
            }

            set
            {
                _operatingIncome = value;
            }
        }
      
        [JsonPropertyName("operating_revenue")]
        public float operating_revenue
        {
            get
            {
                return _operatingRevenue;
            }

            set
            {
                _operatingRevenue = value;
            }
        }
     
        [JsonPropertyName("other_gn_a")]
        public float other_gn_a
        {
            get
            {
                return _otherGnA;
            }

            set
            {
                _otherGnA = value;
            }
        }
      
        [JsonPropertyName("other_income_expense")]
        public float other_income_expense
        {
            get
            {
                return _otherIncomeExpense;
            }

            set
            {
                _otherIncomeExpense = value;
            }
        }
        
        [JsonPropertyName("other_non_operating_income_expenses")]
        public float other_non_operating_income_expenses
        {
            get
            {
                return _otherNonOperatingIncomeExpenses;
            }

            set
            {
                _otherNonOperatingIncomeExpenses = value;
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
       
        [JsonPropertyName("pretax_income")]
        public float pretax_income
        {
            get
            {
                return _pretaxIncome;
            }

            set
            {
                _pretaxIncome = value;
            }
        }
      
        [JsonPropertyName("reconciled_cost_of_revenue")]
        public float reconciled_cost_of_revenue
        {
            get
            {
                return _reconciledCostOfRevenue;
            }

            set
            {
                _reconciledCostOfRevenue = value;
            }
        }
     
        [JsonPropertyName("reconciled_depreciation")]
        public float reconciled_depreciation
        {
            get
            {
                return _reconciledDepreciation;
            }

            set
            {
                _reconciledDepreciation = value;
            }
        }
     
        [JsonPropertyName("research_and_development")]
        public float research_and_development
        {
            get
            {
                return _researchAndDevelopment;
            }

            set
            {
                _researchAndDevelopment = value;
            }
        }
     
        [JsonPropertyName("selling_and_marketing_expense")]
        public float selling_and_marketing_expense
        {
            get
            {
                return _sellingAndMarketingExpense;
            }

            set
            {
                _sellingAndMarketingExpense = value;
            }
        }
        
        /// <summary>
        /// A separate stored figure. Nothing here sums selling_and_marketing_expense and
        /// general_and_administrative_expense to fill or verify it.
        /// </summary>
        [JsonPropertyName("selling_general_and_administration")]
        public float selling_general_and_administration
        {
            get
            {
                return _sellingGeneralAndAdministration;
            }

            set
            {
                _sellingGeneralAndAdministration = value;
            }
        }
       
        [JsonPropertyName("tax_effect_of_unusual_items")]
        public float tax_effect_of_unusual_items
        {
            get
            {
                return _taxEffectOfUnusualItems;
            }

            set
            {
                _taxEffectOfUnusualItems = value;
            }
        }
        
        [JsonPropertyName("tax_provision")]
        public float tax_provision
        {
            get
            {
                return _taxProvision;
            }

            set
            {
                _taxProvision = value;
            }
        }
       
        [JsonPropertyName("tax_rate_for_calcs")]
        public float tax_rate_for_calcs
        {
            get
            {
                return _taxRateForCalcs;
            }

            set
            {
                _taxRateForCalcs = value;
            }
        }
      
        /// <summary>
        /// Taken from the input as-is, not derived from operating_expense or cost_of_revenue.
        /// </summary>
        [JsonPropertyName("total_expenses")]
        public float total_expenses
        {
            get
            {
                return _totalExpenses;
            }

            set
            {
                _totalExpenses = value;
            }
        }

        [JsonPropertyName("total_operating_income_as_reported")]
        public float total_operating_income_as_reported
        {
            get
            {
                return _totalOperatingIncomeAsReported;
            }

            set
            {
                _totalOperatingIncomeAsReported = value;
            }
        }

        /// <summary>
        /// Large amounts lose precision in a float. A total revenue of 1234567890 is stored as
        /// 1234567936, because floats at that size are spaced 128 apart. Sums built from these
        /// properties inherit the error.
        /// </summary>
        [JsonPropertyName("total_revenue")]
        public float total_revenue
        {
            get
            {
                return _totalRevenue;
            }

            set
            {
                _totalRevenue = value;
            }
        }
      
        [JsonPropertyName("total_unusual_items")]
        public float total_unusual_items
        {
            get
            {
                return _totalUnusualItems;
            }

            set
            {
                _totalUnusualItems = value;
            }
        }
     
        /// <summary>
        /// No setter in this class checks sign or range, so negative amounts pass through
        /// unchanged, and so do infinities or NaN if the serializer options let them through.
        /// </summary>
        [JsonPropertyName("total_unusual_items_excluding_goodwill")]
        public float total_unusual_items_excluding_goodwill
        {
            get
            {
                return _totalUnusualItemsExcludingGoodwill;
            }

            set
            {
                _totalUnusualItemsExcludingGoodwill = value;
            }
        }
      

    }
}
