/*
 * Models one futures contract as deserialized from JSON. Newtonsoft fills each attributed field or
 * property from its key, and computed getters turn the raw millisecond dates into DateTime values
 * and turn whether an expiry is present into a symbol type. Through the KuCoinSymbol overrides, a
 * contract reports Symbol as both its id and its name, Multiplier as its contract multiplier, and
 * the isInverse field as IsInverse. The constructor starts leverage at 5, and Newtonsoft changes
 * it only if the JSON has a key matching CurrentLeverage. Optional numbers are nullable, so a
 * missing key stays null instead of becoming zero.
 */
using System;
using KuCoinVendor.Api;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;

namespace KuCoinVendor.Futures
{
    internal class FuturesContract : KuCoinSymbol, IFundingRateInfo, ILeverageInfo
    {
        /// <summary>
        /// Equals the 5 that the constructor assigns to CurrentLeverage.
        /// </summary>
        private const int DefaultLeverage = 5;

        private string baseCurrency;
        /// <summary>
        /// Base currency.
        /// </summary>
        [JsonProperty("baseCurrency")]
        public string BaseCurrency
        {
            get
            {
                return baseCurrency;
            }
            set
            {
                baseCurrency = value;
            }
        }

        private string fairMethod;
        /// <summary>
        /// Fair price calculation method
        /// </summary>
        [JsonProperty("fairMethod")]
        public string FairMethod
        {
            get
            {
                return fairMethod;
            }
            set
            {
                fairMethod = value;
            }
        }

        /// <summary>
        /// FundingBaseSymbol, FundingQuoteSymbol and FundingRateSymbol are separate strings stored
        /// exactly as received, and no computed property in this class reads any of them.
        /// </summary>
        private string fundingBaseSymbol;
        /// <summary>
        /// Funding rate base currency
        /// </summary>
        [JsonProperty("fundingBaseSymbol")]
        public string FundingBaseSymbol
        {
            get
            {
                return fundingBaseSymbol;
            }
            set
            {
                fundingBaseSymbol = value;
            }
        }

        private string fundingQuoteSymbol;
        /// <summary>
        /// Funding rate quote currency
        /// </summary>
        [JsonProperty("fundingQuoteSymbol")]
        public string FundingQuoteSymbol
        {
            get
            {
                return fundingQuoteSymbol;
            }
            set
            {
                fundingQuoteSymbol = value;
            }
        }

        private string fundingRateSymbol;
        /// <summary>
        /// Funding rate symbol
        /// </summary>
        [JsonProperty("fundingRateSymbol")]
        public string FundingRateSymbol
        {
            get
            {
                return fundingRateSymbol;
            }
            set
            {
                fundingRateSymbol = value;
            }
        }

        /// <summary>
        /// Filled from the key fundingFeeRate, not fundingRate. The attribute, not the property
        /// name, decides which JSON value lands here.
        /// </summary>
        private double? fundingRate;
        /// <summary>
        /// Funding fee rate
        /// </summary>
        [JsonProperty("fundingFeeRate")]
        public double? FundingRate
        {
            get
            {
                return fundingRate;
            }
            set
            {
                fundingRate = value;
            }
        }

        /// <summary>
        /// Holds raw milliseconds since the Unix epoch. The lowercase public property
        /// nextFundingRateDateTime exposes this same raw number, and NextFundingTime is the
        /// converted form.
        /// </summary>
        private long? nextFundingRateMs;
        /// <summary>
        /// Next funding rate time in ms
        /// </summary>
        [JsonProperty("nextFundingRateDateTime")]
        public long? nextFundingRateDateTime
        {
            get
            {
                return nextFundingRateMs;
            }
            set
            {
                nextFundingRateMs = value;
            }
        }

        /// <summary>
        /// Converts the millisecond epoch value to UTC. When the field is absent this yields
        /// null; for example,
        /// 1700000000000 becomes 2023-11-14 22:13:20 UTC.
        /// </summary>
        public DateTime? NextFundingTime => nextFundingRateMs.HasValue ? DateTimeOffset.FromUnixTimeMilliseconds(nextFundingRateMs.Value).UtcDateTime : (DateTime?)null;

        /// <summary>
        /// Kept as the raw long from the JSON, with no conversion to a TimeSpan or DateTime.
        /// </summary>
        private long? fundingRateGranularity;
        /// <summary>
        /// Funding interval
        /// </summary>
        [JsonProperty("fundingRateGranularity")]
        public long? FundingRateGranularity
        {
            get
            {
                return fundingRateGranularity;
            }
            set
            {
                fundingRateGranularity = value;
            }
        }

        /// <summary>
        /// Only a stored string: whatever it holds, this contract's SymbolType is never Index or
        /// PremiumIndex, so IsIndex stays false.
        /// </summary>
        private string indexSymbol;
        /// <summary>
        /// Index symbol
        /// </summary>
        [JsonProperty("indexSymbol")]
        public string IndexSymbol
        {
            get
            {
                return indexSymbol;
            }
            set
            {
                indexSymbol = value;
            }
        }

        /// <summary>
        /// InitialMargin and MaintainMargin are stored as given, and nothing in this class compares
        /// them or requires either to be present.
        /// </summary>
        private double? initialMargin;
        /// <summary>
        /// Initial margin requirement
        /// </summary>
        [JsonProperty("initialMargin")]
        public double? InitialMargin
        {
            get
            {
                return initialMargin;
            }
            set
            {
                initialMargin = value;
            }
        }

        /// <summary>
        /// A plain bool, not a nullable one, so a payload without isDeleverage leaves it false.
        /// False therefore covers both an absent key and an explicit false, and the same holds for
        /// isQuanto.
        /// </summary>
        private bool isDeleverage;
        [JsonProperty("isDeleverage")]
        public bool IsDeleverage
        {
            get
            {
                return isDeleverage;
            }
            set
            {
                isDeleverage = value;
            }
        }

        /// <summary>
        /// Whether the contract is inverse
        /// </summary>
        [JsonProperty("isInverse")]
        public bool isInverse;
        /// <summary>
        /// Satisfies the abstract base member by returning the public field that Newtonsoft fills
        /// from isInverse, which reads false when the key is absent.
        /// </summary>
        public override bool IsInverse => isInverse;

        private bool isQuanto;
        [JsonProperty("isQuanto")]
        public bool IsQuanto
        {
            get
            {
                return isQuanto;
            }
            set
            {
                isQuanto = value;
            }
        }

        private double? lotSize;
        /// <summary>
        /// Minimum lot size
        /// </summary>
        [JsonProperty("lotSize")]
        public double? LotSize
        {
            get
            {
                return lotSize;
            }
            set
            {
                lotSize = value;
            }
        }

        private double? maintainMargin;
        /// <summary>
        /// Maintenance margin requirement
        /// </summary>
        [JsonProperty("maintainMargin")]
        public double? MaintainMargin
        {
            get
            {
                return maintainMargin;
            }
            set
            {
                maintainMargin = value;
            }
        }

        private double? indexPriceTickSize;
        /// <summary>
        /// Tick size for index
        /// </summary>
        [JsonProperty("indexPriceTickSize")]
        public double? IndexPriceTickSize
        {
            get
            {
                return indexPriceTickSize;
            }
            set
            {
                indexPriceTickSize = value;
            }
        }

        /// <summary>
        /// A public nullable field filled from expireDate in Unix milliseconds. Whether it holds a
        /// value decides SymbolType, whatever that value is.
        /// </summary>
        [JsonProperty("expireDate")]
        public long? expireDate;


        public DateTime ExpireDate
        {
            get
            {
                // Unlike NextFundingTime, a missing expiry gives default(DateTime), the minimum
                // DateTime, rather than null. A caller that needs to detect absence must check
                // expireDate itself.
                if (!expireDate.HasValue)
                {
                    return default(DateTime);
                }
                // For example, 86400000 ms becomes 1970-01-02 00:00:00 UTC.
                // FromUnixTimeMilliseconds throws ArgumentOutOfRangeException for values outside
                // the range DateTimeOffset supports.
                return DateTimeOffset.FromUnixTimeMilliseconds(expireDate.Value).UtcDateTime;
            }
        }

        /// <summary>
        /// Uses the same millisecond encoding as expireDate, but it feeds only the read-only
        /// SettleDate and has no effect on SymbolType.
        /// </summary>
        [JsonProperty("settleDate")]
        public long? settleDate;


        public DateTime SettleDate
        {
            get
            {
                // A missing or null settleDate likewise yields default(DateTime) instead of null.
                if (!settleDate.HasValue)
                {
                    return default(DateTime);
                }
                return DateTimeOffset.FromUnixTimeMilliseconds(settleDate.Value).UtcDateTime;
            }
        }

        /// <summary>
        /// The maker and taker rates and fixed fees are four independent nullable values, and
        /// nothing in this class combines them into a total fee.
        /// </summary>
        private double? makerFeeRate;
        /// <summary>
        /// Maker fee rate
        /// </summary>
        [JsonProperty("makerFeeRate")]
        public double? MakerFeeRate
        {
            get
            {
                return makerFeeRate;
            }
            set
            {
                makerFeeRate = value;
            }
        }

        private double? makerFixFee;
        /// <summary>
        /// Maker fixed fee
        /// </summary>
        [JsonProperty("makerFixFee")]
        public double? MakerFixFee
        {
            get
            {
                return makerFixFee;
            }
            set
            {
                makerFixFee = value;
            }
        }

        private string markMethod;
        /// <summary>
        /// Mark price calculation method
        /// </summary>
        [JsonProperty("markMethod")]
        public string MarkMethod
        {
            get
            {
                return markMethod;
            }
            set
            {
                markMethod = value;
            }
        }

        /// <summary>
        /// MaxOrderQty and MaxPrice are stored limits only, and no order quantity or price is
        /// checked against them in this class.
        /// </summary>
        private double? maxOrderQty;
        /// <summary>
        /// Maximum order quantity
        /// </summary>
        [JsonProperty("maxOrderQty")]
        public double? MaxOrderQty
        {
            get
            {
                return maxOrderQty;
            }
            set
            {
                maxOrderQty = value;
            }
        }

        private double? maxPrice;
        /// <summary>
        /// Maximum price
        /// </summary>
        [JsonProperty("maxPrice")]
        public double? MaxPrice
        {
            get
            {
                return maxPrice;
            }
            set
            {
                maxPrice = value;
            }
        }

        /// <summary>
        /// MinRiskLimit, MaxRiskLimit and RiskStep arrive independently, and nothing here keeps the
        /// minimum below the maximum or the step positive.
        /// </summary>
        private double? maxRiskLimit;
        /// <summary>
        /// Maximum risk limit(unit:lots)
        /// </summary>
        [JsonProperty("maxRiskLimit")]
        public double? MaxRiskLimit
        {
            get
            {
                return maxRiskLimit;
            }
            set
            {
                maxRiskLimit = value;
            }
        }

        private double? minRiskLimit;
        /// <summary>
        /// Minimum risk limit(unit:lots)
        /// </summary>
        [JsonProperty("minRiskLimit")]
        public double? MinRiskLimit
        {
            get
            {
                return minRiskLimit;
            }
            set
            {
                minRiskLimit = value;
            }
        }

        private double? multiplier;
        /// <summary>
        /// Contract multiplier
        /// </summary>
        [JsonProperty("multiplier")]
        public double? Multiplier
        {
            get
            {
                return multiplier;
            }
            set
            {
                multiplier = value;
            }
        }

        /// <summary>
        /// Passes Multiplier through unchanged, including null when the payload has no multiplier
        /// key.
        /// </summary>
        public override double? ContractMultiplier => Multiplier;

        private string quoteCurrency;
        /// <summary>
        /// Quote currency
        /// </summary>
        [JsonProperty("quoteCurrency")]
        public string QuoteCurrency
        {
            get
            {
                return quoteCurrency;
            }
            set
            {
                quoteCurrency = value;
            }
        }

        private double? riskStep;
        /// <summary>
        /// Risk limit increment value(unit:lots)
        /// </summary>
        [JsonProperty("riskStep")]
        public double? RiskStep
        {
            get
            {
                return riskStep;
            }
            set
            {
                riskStep = value;
            }
        }

        private string rootSymbol;
        /// <summary>
        /// Contract group
        /// </summary>
        [JsonProperty("rootSymbol")]
        public string RootSymbol
        {
            get
            {
                return rootSymbol;
            }
            set
            {
                rootSymbol = value;
            }
        }

        private string status;
        /// <summary>
        /// Contract status
        /// </summary>
        [JsonProperty("status")]
        public string Status
        {
            get
            {
                return status;
            }
            set
            {
                status = value;
            }
        }

        /// <summary>
        /// The only source for SymbolId and Name, since both overrides return it; a null Symbol
        /// makes both of them null.
        /// </summary>
        private string symbol;
        /// <summary>
        /// Symbol of the contract
        /// </summary>
        [JsonProperty("symbol")]
        public string Symbol
        {
            get
            {
                return symbol;
            }
            set
            {
                symbol = value;
            }
        }

        private double? takerFeeRate;
        /// <summary>
        /// Taker fee rate
        /// </summary>
        [JsonProperty("takerFeeRate")]
        public double? TakerFeeRate
        {
            get
            {
                return takerFeeRate;
            }
            set
            {
                takerFeeRate = value;
            }
        }

        private double? takerFixFee;
        /// <summary>
        /// Taker fixed fee
        /// </summary>
        [JsonProperty("takerFixFee")]
        public double? TakerFixFee
        {
            get
            {
                return takerFixFee;
            }
            set
            {
                takerFixFee = value;
            }
        }

        private double? tickSize;
        /// <summary>
        /// Order price must be a multiple of this increment
        /// </summary>
        [JsonProperty("tickSize")]
        public double? TickSize
        {
            get
            {
                return tickSize;
            }
            set
            {
                tickSize = value;
            }
        }

        /// <summary>
        /// The raw type string from the payload. SymbolType does not read it and relies on
        /// expireDate instead.
        /// </summary>
        private string type;
        /// <summary>
        /// Type of the contract
        /// </summary>
        [JsonProperty("type")]
        public string Type
        {
            get
            {
                return type;
            }
            set
            {
                type = value;
            }
        }

        /// <summary>
        /// An int? with no rule tying it to CurrentLeverage, so a contract can hold a
        /// CurrentLeverage of 5 even when MaxLeverage is lower or null.
        /// </summary>
        private int? maxLeverage;
        [JsonProperty("maxLeverage")]
        public int? MaxLeverage
        {
            get
            {
                return maxLeverage;
            }
            set
            {
                maxLeverage = value;
            }
        }

        /// <summary>
        /// Has no JsonProperty attribute, so Newtonsoft matches it by the property name alone. The
        /// constructor's 5 survives any payload that lacks such a key.
        /// </summary>
        private int currentLeverage;
        public int CurrentLeverage
        {
            get
            {
                return currentLeverage;
            }
            set
            {
                currentLeverage = value;
            }
        }

        private string premiumsSymbol1M;
        [JsonProperty("premiumsSymbol1M")]
        public string PremiumsSymbol1M
        {
            get
            {
                return premiumsSymbol1M;
            }
            set
            {
                premiumsSymbol1M = value;
            }
        }

        /// <summary>
        /// For example, a payload with any expireDate value gives Futures, while one where
        /// expireDate is missing or null gives Perpetual. Index and PremiumIndex are never returned
        /// here, so the inherited IsIndex is always false for a contract.
        /// </summary>
        internal override KuCoinSymbolType SymbolType
        {
            get
            {
                if (expireDate.HasValue)
                {
                    return KuCoinSymbolType.Futures;
                }
                return KuCoinSymbolType.Perpetual;
            }
        }

        /// <summary>
        /// SymbolId and Name both forward Symbol, so a contract's id and display name are always
        /// the same string.
        /// </summary>
        internal override string SymbolId => Symbol;

        internal override string Name => Symbol;

        /// <summary>
        /// Returns true for every instance without checking any field.
        /// </summary>
        public bool IsValid => true;

        public FuturesContract()
        {
            // Newtonsoft runs the default constructor before it assigns any JSON values, so this 5
            // acts as a default that payload data can replace.
            CurrentLeverage = 5;
        }
    }
}
