/*
 * Models derivative contracts read from contract JSON. HuobiGlobalDirectionSymbol fills the
 * HuobiGlobalSymbol members: the exchange id is the contract code, the base currency is the symbol
 * field, the quote currency is fixed to USD, and the symbol always reports itself online. The
 * subclasses change only the reported SymbolType or the id source: HuobiSwapSymbol reports Swap,
 * HuobiGlobalDirectionFutureSymbol adds contract_type and reports Futures, and HuobiSwapCoinSymbol
 * keeps ContractType but uses Symbol for both ids and reports Swap. HuobiGlobalPriceTickerData is
 * a separate holder for a symbol's maker and taker fees.
 */
using Newtonsoft.Json;
using Tai = HuobiGlobalFullVendor.API.HuobiGlobalFutureContractType;
using Tas = HuobiGlobalFullVendor.API.HuobiGlobalFutureContractStatus;

namespace HuobiGlobalFullVendor.API
{
    class HuobiGlobalDirectionSymbol : HuobiGlobalSymbol, HuobiGlobalDirectionMode, IHuobiGlobalSymbol
    {
        /// <summary>
        /// QuoteCurrency returns this constant, and none of the subclasses here override it, so all
        /// of them quote in USD.
        /// </summary>
        internal const string HuobiBaseCurrency = "USD";

        private string symbol;
        private string contractCode;
        private double contractSize;
        private double priceTick;
        /// <summary>
        /// Nullable, so a missing or null delivery_time reads without error and DelivetyTimeUTC can
        /// fall back to default.
        /// </summary>
        private long? deliveryTime;
        private string createDate;
        private Tas contractStatus;
        private long? settlementTime;
        private int[] availableLeverageRates;
        private int leverageRate;

        [JsonProperty("symbol")]
        public string Symbol
        {
            get => symbol;
            set => symbol = value;
        }

        [JsonProperty("contract_code")]
        public string ContractCode
        {
            get => contractCode;
            set => contractCode = value;
        }

        [JsonProperty("contract_size")]
        public double ContractSize
        {
            get => contractSize;
            set => contractSize = value;
        }

        [JsonProperty("price_tick")]
        public double PriceTick
        {
            get => priceTick;
            set => priceTick = value;
        }

        [JsonProperty("delivery_time")]
        public long? DeliveryTime
        {
            get => deliveryTime;
            set => deliveryTime = value;
        }
        
        /// <summary>
        /// Unlike the candle Id, this timestamp is in milliseconds, so 1000 gives one second after
        /// the epoch. With no value it returns default(DateTime), which is DateTime.MinValue with
        /// Kind Unspecified, not a UTC time.
        /// </summary>
        public System.DateTime DelivetyTimeUTC
        {
            get
            {
                if (!DeliveryTime.HasValue)
                    return default;
                return System.DateTimeOffset.FromUnixTimeMilliseconds(DeliveryTime.Value).UtcDateTime;
            }
        }

        [JsonProperty("create_date")]
        public string CreateDate
        {
            get => createDate;
            set => createDate = value;
        }

        [JsonProperty("contract_status")]
        public Tas ContractStatus
        {
            get => contractStatus;
            set => contractStatus = value;
        }

        [JsonProperty("settlement_time")]
        public long? SettlementTime
        {
            get => settlementTime;
            set => settlementTime = value;
        }
        
        /// <summary>
        /// Same conversion as DelivetyTimeUTC, in milliseconds, with default(DateTime) when
        /// settlement_time is absent.
        /// </summary>
        public System.DateTime SettlementTimeUTC
        {
            get
            {
                if (!SettlementTime.HasValue)
                    return default;
                return System.DateTimeOffset.FromUnixTimeMilliseconds(SettlementTime.Value).UtcDateTime;
            }
        }

        public override HuobiGlobalSymbolType SymbolType => HuobiGlobalSymbolType.Derivative;

        /// <summary>
        /// These two properties have no JsonProperty attribute, so Json.NET can fill them only by
        /// their own property names.
        /// </summary>
        public int[] AvailableLeverageRates
        {
            get => availableLeverageRates;
            set => availableLeverageRates = value;
        }

        public int LeverageRate
        {
            get => leverageRate;
            set => leverageRate = value;
        }

        /// <summary>
        /// Virtual and true here; none of the subclasses here override it.
        /// </summary>
        public virtual bool IsInverseContract => true;

        /// <summary>
        /// The exchange-side id is the contract code rather than the symbol; HuobiSwapCoinSymbol
        /// overrides this to use Symbol.
        /// </summary>
        public override string HuobiSymbolId => ContractCode;

        public override string BaseCurrency => Symbol;

        public override string QuoteCurrency => HuobiBaseCurrency;

        /// <summary>
        /// Reports online whatever ContractStatus holds.
        /// </summary>
        public override bool IsOnline => true;
    }

    class HuobiSwapSymbol : HuobiGlobalDirectionSymbol
    {
        public override HuobiGlobalSymbolType SymbolType => HuobiGlobalSymbolType.Swap;
    }

    /// <summary>
    /// The fees are decimal rather than double, and their wire keys use hyphens, unlike the
    /// underscore keys of the contract classes.
    /// </summary>
    class HuobiGlobalPriceTickerData
    {
        private string symbolId;
        private decimal makerFee;
        private decimal takerFee;

        [JsonProperty("symbol")]
        public string SymbolId
        {
            get => symbolId;
            set => symbolId = value;
        }

        [JsonProperty("maker-fee")]
        public decimal MakerFee
        {
            get => makerFee;
            set => makerFee = value;
        }

        [JsonProperty("taker-fee")]
        public decimal TakerFee
        {
            get => takerFee;
            set => takerFee = value;
        }
    }

    class HuobiGlobalDirectionFutureSymbol : HuobiGlobalDirectionSymbol
    {
        private Tai contractType;

        [JsonProperty("contract_type")]
        public Tai ContractType
        {
            get => contractType;
            set => contractType = value;
        }

        public override HuobiGlobalSymbolType SymbolType => HuobiGlobalSymbolType.Futures;
    }

    /// <summary>
    /// Inherits ContractType from the future class yet reports Swap, and uses Symbol rather than
    /// ContractCode for both HuobiSymbolId and UniqueSymbolId.
    /// </summary>
    class HuobiSwapCoinSymbol : HuobiGlobalDirectionFutureSymbol
    {
        public override string HuobiSymbolId => Symbol;
        public override string UniqueSymbolId => Symbol;
        public override HuobiGlobalSymbolType SymbolType => HuobiGlobalSymbolType.Swap;
    }
}
