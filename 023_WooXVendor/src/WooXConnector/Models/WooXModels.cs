/*
 * Two plain data holders for one token's account amounts, filled from JSON by Newtonsoft.Json.
 * Both carry much the same amounts but bind different key spellings: the holding item uses
 * snake_case keys such as outstanding_holding and average_open_price, and the balance item uses
 * camelCase keys such as outstandingHolding, markPx and avgOpenPrice. Every numeric amount is a
 * nullable double, so a key missing from the payload leaves the property null rather than zero.
 * Each property is a bare get/set over its private field, with no checks or conversion.
 */
namespace WooXConnector.Models
{
    using Newtonsoft.Json;
    
    /// <summary>
    /// Shape bound through snake_case keys, plus the camelCase "markPrice" and "availableBalance";
    /// it alone has Unbonding and Vault.
    /// </summary>
    internal class WooXHoldingItem : global::WooXVendor.API.Core.WooXModelBase
    {
        [JsonProperty("token")]
        public string Token
        {
            get
            {
                return token;
            }
            set
            {
                token = value;
            }
        }

        [JsonProperty("holding")]
        public double? Holding
        {
            get
            {
                return holding;
            }
            set
            {
                holding = value;
            }
        }

        [JsonProperty("frozen")]
        public double? Frozen
        {
            get
            {
                return frozen;
            }
            set
            {
                frozen = value;
            }
        }

        /// <summary>
        /// Keyed "outstanding_holding" here but "outstandingHolding" in the balance item, so each
        /// class only reads the spelling its own payload uses.
        /// </summary>
        [JsonProperty("outstanding_holding")]
        public double? OutstandingHolding
        {
            get
            {
                return outstandingHolding;
            }
            set
            {
                outstandingHolding = value;
            }
        }

        [JsonProperty("pending_exposure")]
        public double? PendingExposure
        {
            get
            {
                return pendingExposure;
            }
            set
            {
                pendingExposure = value;
            }
        }

        [JsonProperty("unbonding")]
        public double? Unbonding
        {
            get
            {
                return unbonding;
            }
            set
            {
                unbonding = value;
            }
        }

        [JsonProperty("vault")]
        public double? Vault
        {
            get
            {
                return vault;
            }
            set
            {
                vault = value;
            }
        }

        [JsonProperty("interest")]
        public double? Interest
        {
            get
            {
                return interest;
            }
            set
            {
                interest = value;
            }
        }

        /// <summary>
        /// Bound to "markPrice"; the balance item reads the same value from "markPx".
        /// </summary>
        [JsonProperty("markPrice")]
        public double? MarkPrice
        {
            get
            {
                return markPrice;
            }
            set
            {
                markPrice = value;
            }
        }

        [JsonProperty("average_open_price")]
        public double? AverageOpenPrice
        {
            get
            {
                return averageOpenPrice;
            }
            set
            {
                averageOpenPrice = value;
            }
        }

        /// <summary>
        /// Has no JsonProperty name, so any JSON binding falls to the serializer's default rules
        /// and the base class settings, not an explicit key.
        /// </summary>
        public double? TotalInUSD
        {
            get
            {
                return totalInUSD;
            }
            set
            {
                totalInUSD = value;
            }
        }

        [JsonProperty("availableBalance")]
        public double? AvailableBalance
        {
            get
            {
                return availableBalance;
            }
            set
            {
                availableBalance = value;
            }
        }

        private string token;
        private double? holding;
        private double? frozen;
        private double? outstandingHolding;
        private double? pendingExposure;
        private double? unbonding;
        private double? vault;
        private double? interest;
        private double? markPrice;
        private double? averageOpenPrice;
        private double? totalInUSD;
        private double? availableBalance;
    }

    /// <summary>
    /// Same amounts as the holding item under camelCase and short keys; Token, TotalInUSD and
    /// AvailableBalance carry no key names here.
    /// </summary>
    internal class WooXBalanceItem : global::WooXVendor.API.Core.WooXModelBase
    {
        [JsonProperty("holding")]
        public double? Holding
        {
            get
            {
                return holding;
            }
            set
            {
                holding = value;
            }
        }

        [JsonProperty("frozen")]
        public double? Frozen
        {
            get
            {
                return frozen;
            }
            set
            {
                frozen = value;
            }
        }

        /// <summary>
        /// A payload with "outstanding_holding" will not fill this property, because only the
        /// camelCase key is mapped.
        /// </summary>
        [JsonProperty("outstandingHolding")]
        public double? OutstandingHolding
        {
            get
            {
                return outstandingHolding;
            }
            set
            {
                outstandingHolding = value;
            }
        }

        [JsonProperty("pendingExposure")]
        public double? PendingExposure
        {
            get
            {
                return pendingExposure;
            }
            set
            {
                pendingExposure = value;
            }
        }

        [JsonProperty("interest")]
        public double? Interest
        {
            get
            {
                return interest;
            }
            set
            {
                interest = value;
            }
        }

        /// <summary>
        /// Short key "markPx" is mapped onto the longer MarkPrice name used by both classes.
        /// </summary>
        [JsonProperty("markPx")]
        public double? MarkPrice
        {
            get
            {
                return markPrice;
            }
            set
            {
                markPrice = value;
            }
        }

        /// <summary>
        /// Reads "avgOpenPrice", whereas the holding item reads "average_open_price" for the same
        /// property.
        /// </summary>
        [JsonProperty("avgOpenPrice")]
        public double? AverageOpenPrice
        {
            get
            {
                return averageOpenPrice;
            }
            set
            {
                averageOpenPrice = value;
            }
        }

        /// <summary>
        /// Unlike the holding item, Token has no "token" mapping here, so it depends on default
        /// binding or on being assigned after parsing.
        /// </summary>
        public string Token
        {
            get
            {
                return token;
            }
            set
            {
                token = value;
            }
        }

        public double? TotalInUSD
        {
            get
            {
                return totalInUSD;
            }
            set
            {
                totalInUSD = value;
            }
        }

        public double? AvailableBalance
        {
            get
            {
                return availableBalance;
            }
            set
            {
                availableBalance = value;
            }
        }

        private double? holding;
        private double? frozen;
        private double? outstandingHolding;
        private double? pendingExposure;
        private double? interest;
        private double? markPrice;
        private double? averageOpenPrice;
        private string token;
        private double? totalInUSD;
        private double? availableBalance;
    }
}
