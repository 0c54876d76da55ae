/*
 * Defines the fields shared by order requests, each tied to a JSON key through a Newtonsoft
 * JsonProperty attribute so a derived request serializes into an order body with those names. Size
 * and Price are nullable so a request can leave them unset, and Price is virtual so a subclass can
 * replace how its price is supplied. Each derived class must provide OrderId, OrderType and
 * IsStopOrder. Because these are internal and carry no attribute, Newtonsoft's default rules,
 * which pick up only public members, keep them out of the JSON.
 */
using Newtonsoft.Json;

namespace KuCoinVendor.Api
{
    internal abstract class OrderRequestBase
    {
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

        private KuCoinOrderSide side;
        [JsonProperty("side")]
        public KuCoinOrderSide Side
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

        /// <summary>
        /// A double? rather than a double, so null stands for no size given while zero remains a
        /// distinct, explicit size.
        /// </summary>
        private double? size;
        [JsonProperty("size")]
        public double? Size
        {
            get
            {
                return size;
            }
            set
            {
                size = value;
            }
        }

        private double? price;
        [JsonProperty("price")]
        public virtual double? Price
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

        private string clientOid;
        [JsonProperty("clientOid")]
        public string ClientOid
        {
            get
            {
                return clientOid;
            }
            set
            {
                clientOid = value;
            }
        }

        private string remark;
        [JsonProperty("remark")]
        public string Remark
        {
            get
            {
                return remark;
            }
            set
            {
                remark = value;
            }
        }

        private string tags;
        [JsonProperty("tags")]
        public string Tags
        {
            get
            {
                return tags;
            }
            set
            {
                tags = value;
            }
        }

        internal abstract string OrderId { get; }

        internal abstract KuCoinOrderType OrderType { get; }

        internal abstract bool IsStopOrder { get; }
    }
}
