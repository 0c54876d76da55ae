using GateIOVendor.API.REST.JsonConverters;
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models
{

    /// <summary>
    /// Tradable spot pair with its limits, read from the exchange's pair list. The JSON "id" binds
    /// to Name, which also serves as the instrument id.
    /// </summary>
    class GateIOSpotSymbol : IGateIOSymbol
    {
        /// <summary>
        /// Symbol name
        /// </summary>
        private string _name;

        /// <summary>
        /// Base currency
        /// </summary>
        private string _base;

        /// <summary>
        /// Quote currency
        /// </summary>
        private string _quote;

        /// <summary>
        /// Trading fee
        /// </summary>
        private string _fee;

        /// <summary>
        /// 	Minimum amount of base currency to trade
        /// </summary>
        private double _minBaseAmount;

        /// <summary>
        /// Minimum amounnt of quote currency to trade
        /// </summary>
        private double _minQuoteAmount;

        /// <summary>
        /// 	Maximum amount of base currency to trade. null means no limit.
        /// </summary>
        private double _maxBaseAmount;

        /// <summary>
        /// Maximum amount of quote currency to trade. null means no limit.
        /// </summary>
        private double _maxQuoteAmount;

        /// <summary>
        /// Amount scale
        /// </summary>
        private double _amountPrecision;

        /// <summary>
        /// 	Maximum precision (decimal places) of price. null means no limit.
        /// </summary>
        private int _precision;

        /// <summary>
        /// 	Whether trading is enabled
        /// </summary>
        private GateIOTradeStatus _tradeStatus;

        /// <summary>
        /// 	Start sell timestamp if not empty
        /// </summary>
        private string _sellStart;

        /// <summary>
        /// Start buy timestamp if not empty
        /// </summary>
        private string _buyStart;

        [JsonProperty("id")]
        public string Name { get => _name; set => _name = value; }
        [JsonProperty("base")]
        public string Base { get => _base; set => _base = value; }
        [JsonProperty("quote")]
        public string Quote { get => _quote; set => _quote = value; }
        [JsonProperty("fee")]
        public string Fee { get => _fee; set => _fee = value; }
        /// <summary>
        /// Same converter as MinQuoteAmount, so a JSON null ("no limit") reads as 0.
        /// </summary>
        [JsonProperty("min_base_amount")]
        [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter))]
        public double MinBaseAmount { get => _minBaseAmount; set => _minBaseAmount = value; }
        /// <summary>
        /// Read through the string-to-double-or-default converter, so a missing or unparsable value
        /// is left to that converter to replace with a default.
        /// </summary>
        [JsonProperty("min_quote_amount")]
        [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter))]
        public double MinQuoteAmount { get => _minQuoteAmount; set => _minQuoteAmount = value; }
        /// <summary>
        /// The field comment says null means no limit, but a non-nullable double cannot hold null.
        /// "No limit" cannot be told apart from a real value here.
        /// </summary>
        [JsonProperty("max_base_amount")]
        [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter))]
        public double MaxBaseAmount { get => _maxBaseAmount; set => _maxBaseAmount = value; }
        /// <summary>
        /// Same converter as MinQuoteAmount. A "no limit" value from the exchange surfaces as
        /// whatever default the converter yields.
        /// </summary>
        [JsonProperty("max_quote_amount")]
        [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter))]
        public double MaxQuoteAmount { get => _maxQuoteAmount; set => _maxQuoteAmount = value; }
        [JsonProperty("amount_precision")]
        public double AmountPrecision { get => _amountPrecision; set => _amountPrecision = value; }
        /// <summary>
        /// The number of decimal places allowed in the price.
        /// </summary>
        [JsonProperty("precision")]
        public int Precision { get => _precision; set => _precision = value; }
        /// <summary>
        /// Trade status arrives as text and is mapped to the enum by its own converter.
        /// </summary>
        [JsonProperty("trade_status")]
        [JsonConverter(typeof(JsonGateIOTradeStatusConverter))]
        public GateIOTradeStatus TradeStatus { get => _tradeStatus; set => _tradeStatus = value; }
        [JsonProperty("sell_start")]
        public string SellStart { get => _sellStart; set => _sellStart = value; }
        [JsonProperty("buy_start")]
        public string BuyStart { get => _buyStart; set => _buyStart = value; }

        /// <summary>
        /// Always Spot for this type.
        /// </summary>
        public GateIOInstrumentType InstrumentType => GateIOInstrumentType.Spot;

        public string GateIOInstrumentId => Name;
    }
}
