/*
 * Maps a Poloniex trade record from JSON. PoloniexTradeBase holds the common fields, bound from
 * currencyPair, date, type, rate, amount and total, and leaves AccountType to subclasses.
 * PoloniexTrade adds trade and order ids, fee and category, and derives its account type from the
 * category. Account turns that account type into an uppercase label, and Ticker links the trade to
 * a PoloniexTicker and has no JSON name of its own.
 */
namespace PoloniexVendor.PoloniexAPI
{
    using Newtonsoft.Json;
    using global::PoloniexVendor.PoloniexAPI.Models;

    class PoloniexTrade : PoloniexTradeBase
    {
        long globalTradeId;
        [JsonProperty(PropertyName = "globalTradeID")]
        public long GlobalTradeId
        {
            get
            {
                return globalTradeId;
            }
            set
            {
                globalTradeId = value;
            }
        }

        long tradeId;
        [JsonProperty(PropertyName = "tradeID")]
        public long TradeId
        {
            get
            {
                return tradeId;
            }
            set
            {
                tradeId = value;
            }
        }

        /// <summary>
        /// Non-nullable here, unlike OrderId in PoloniexOrderResult, so a missing orderNumber reads
        /// as 0.
        /// </summary>
        long orderId;
        [JsonProperty(PropertyName = "orderNumber")]
        public long OrderId
        {
            get
            {
                return orderId;
            }
            set
            {
                orderId = value;
            }
        }

        /// <summary>
        /// Stored as received; nothing here applies it to Amount or Total.
        /// </summary>
        double fee;
        [JsonProperty(PropertyName = "fee")]
        public double Fee
        {
            get
            {
                return fee;
            }
            set
            {
                fee = value;
            }
        }

        PoloniexTradeCategory category;
        [JsonProperty(PropertyName = "category")]
        public PoloniexTradeCategory Category
        {
            get
            {
                return category;
            }
            set
            {
                category = value;
            }
        }

        /// <summary>
        /// Only MarginTrade maps to Margin. Every other category, including the enum's default
        /// value, maps to Exchange, so this class never reports Lending.
        /// </summary>
        public override PoloniexAccountType AccountType
        {
            get
            {
                if (Category == PoloniexTradeCategory.MarginTrade)
                {
                    return PoloniexAccountType.Margin;
                }
                else
                {
                    return PoloniexAccountType.Exchange;
                }
            }
        }
    }

    /// <summary>
    /// Base Class for a trade of poloniex
    /// </summary>
    abstract class PoloniexTradeBase
    {
        string symbol;
        [JsonProperty(PropertyName = "currencyPair")]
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

        /// <summary>
        /// Filled by Json.NET's own date parsing; the Kind of the result depends on the serializer
        /// settings in use, not on this class.
        /// </summary>
        System.DateTime date;
        [JsonProperty(PropertyName = "date")]
        public System.DateTime Date
        {
            get
            {
                return date;
            }
            set
            {
                date = value;
            }
        }

        PoloniexSide side;
        /// <summary>
        /// The JSON key is type, mapped onto the same PoloniexSide enum the order-book classes use.
        /// </summary>
        [JsonProperty(PropertyName = "type")]
        public PoloniexSide Side
        {
            get
            {
                return side;
            }
            set
            {
                side = value;
            }
        }

        double price;
        [JsonProperty(PropertyName = "rate")]
        public double Price
        {
            get
            {
                return price;
            }
            set
            {
                price = value;
            }
        }

        double amount;
        [JsonProperty(PropertyName = "amount")]
        public double Amount
        {
            get
            {
                return amount;
            }
            set
            {
                amount = value;
            }
        }

        /// <summary>
        /// Kept as received and not recomputed from Price and Amount.
        /// </summary>
        double total;
        [JsonProperty(PropertyName = "total")]
        public double Total
        {
            get
            {
                return total;
            }
            set
            {
                total = value;
            }
        }

        /// <summary>
        /// Derived on each read from the subclass's AccountType: Margin gives MARGIN, Lending gives
        /// LENDING and any other value falls back to EXCHANGE. For PoloniexTrade this yields only
        /// MARGIN or EXCHANGE.
        /// </summary>
        public string Account
        {
            get
            {
                switch (AccountType)
                {
                    case PoloniexAccountType.Margin:
                        return "MARGIN";
                    case PoloniexAccountType.Lending:
                        return "LENDING";
                    default:
                        return "EXCHANGE";
                }
            }
        }

        /// <summary>
        /// Type of account changing
        /// </summary>
        public abstract PoloniexAccountType AccountType { get; }

        /// <summary>
        /// No JsonProperty attribute, unlike the trade fields above, so Json.NET binds it only to a
        /// key named like the property; otherwise it stays null until code assigns it.
        /// </summary>
        PoloniexTicker ticker;
        public PoloniexTicker Ticker
        {
            get
            {
                return ticker;
            }
            set
            {
                ticker = value;
            }
        }
    }
}
