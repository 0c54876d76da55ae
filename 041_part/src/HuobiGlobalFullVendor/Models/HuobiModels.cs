/*
 * Defines the Newtonsoft.Json data shapes exchanged with the Huobi API: order book, balance, order
 * and balance-update payloads, plus the socket auth message and the place-order body. Wire names
 * are bound through JsonProperty attributes, so the C# property names can differ freely from the
 * server's field names. HuobiResponse<T> wraps any payload with its status and error fields and
 * merges the two spellings the server may use for them. HuobiPlaceOrderRequest builds the outgoing
 * order body and picks the exchange order type from the platform's Side and TimeInForce plus a
 * post-only flag. Amounts and prices sent out are held as strings, while those read back are
 * double or decimal.
 */
using System;
using HuobiGlobalFullVendor.API;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;
using HuobiGlobalFullVendor.Misc;
using HuobiGlobalFullVendor.Protocol.REST;

namespace HuobiGlobalFullVendor.Models
{
    /// <summary>
    /// Order book levels bound to the JSON "ts", "bids" and "asks" fields; the level arrays are
    /// kept exactly as deserialized, with no sorting or checks.
    /// </summary>
    class HuobiOrderBook
    {
        /// <summary>
        /// Time reads this as Unix milliseconds, so a value of 1000 becomes one second after the
        /// Unix epoch in UTC.
        /// </summary>
        [JsonProperty("ts")]
        internal long timestamp;

        private double[][] bids;

        private double[][] asks;

        public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(timestamp).UtcDateTime;

        /// <summary>
        /// The setter stores the array reference it is given, so later changes to that array show
        /// through Bids.
        /// </summary>
        [JsonProperty("bids")]
        public double[][] Bids
        {
            get
            {
                return bids;
            }
            set
            {
                bids = value;
            }
        }

        [JsonProperty("asks")]
        public double[][] Asks
        {
            get
            {
                return asks;
            }
            set
            {
                asks = value;
            }
        }

        /// <summary>
        /// Always true in this class; being virtual, a derived type can override it to report a
        /// book that is not a snapshot.
        /// </summary>
        public virtual bool IsSnapshot => true;
    }
    /// <summary>
    /// Generic envelope around a payload of type T that pairs Status with error fields which may
    /// arrive under either dash or underscore names.
    /// </summary>
    class HuobiResponse<T> : HuobiResponseBase
    {
        private string status;

        private T data;

        /// <summary>
        /// Each spelling of the error code and message is bound to its own field because a response
        /// may use either one; ErrorCode and ErrorMessage below merge them.
        /// </summary>
        [JsonProperty("err-code")]
        internal string errorCodeDash;

        [JsonProperty("err_code")]
        internal string errorCodeUnderscore;

        [JsonProperty("err-msg")]
        internal string errorMessageDash;

        [JsonProperty("err_msg")]
        internal string errorMessageUnderscore;

        private int maxLimit;

        private int available;

        private DateTime timeReset;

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

        [JsonProperty("data")]
        public T Data
        {
            get
            {
                return data;
            }
            set
            {
                data = value;
            }
        }

        /// <summary>
        /// Prefers the dash-named value and falls back to the underscore one only when the dash
        /// field is null, so an empty dash value still wins.
        /// </summary>
        public string ErrorCode => errorCodeDash ?? errorCodeUnderscore;

        public string ErrorMessage => errorMessageDash ?? errorMessageUnderscore;

        /// <summary>
        /// Returns "[code] message" when both are non-empty, only the message when the code is null
        /// or empty, and an empty string whenever the message is null or empty, even if a code
        /// exists; for example, code "x1" with message "bad" gives "[x1] bad".
        /// </summary>
        public string FormattedErrorMessage
        {
            get
            {
                if (!string.IsNullOrEmpty(ErrorMessage))
                {
                    if (!string.IsNullOrEmpty(ErrorCode))
                    {
                        return "[" + ErrorCode + "] " + ErrorMessage;
                    }
                    return ErrorMessage;
                }
                return string.Empty;
            }
        }

        /// <summary>
        /// MaxLimit, Available and TimeReset carry no JsonProperty attribute, so Newtonsoft fills
        /// them only from JSON members matching their names; otherwise they keep zero and the
        /// default DateTime.
        /// </summary>
        public int MaxLimit
        {
            get
            {
                return maxLimit;
            }
            set
            {
                maxLimit = value;
            }
        }

        public int Available
        {
            get
            {
                return available;
            }
            set
            {
                available = value;
            }
        }

        public DateTime TimeReset
        {
            get
            {
                return timeReset;
            }
            set
            {
                timeReset = value;
            }
        }
    }
    /// <summary>
    /// Socket auth message in which Action and Channel are fixed get-only values, serialized as
    /// "req" and "auth", so only Params changes between requests.
    /// </summary>
    class HuobiAuthRequest : HuobiSocketRequest
	{
		/// <summary>
		/// Signing parameters sent under "params"; every value, the timestamp included, is a
		/// string, so callers format each one before assigning it.
		/// </summary>
		internal class AuthParams
		{
			private string authType;

			private string accessKey;

			private string signatureMethod;

			private string signatureVersion;

			private string timestamp;

			private string signature;

			[JsonProperty("authType")]
			public string AuthType
			{
				get
				{
					return authType;
				}
				set
				{
					authType = value;
				}
			}

			[JsonProperty("accessKey")]
			public string AccessKey
			{
				get
				{
					return accessKey;
				}
				set
				{
					accessKey = value;
				}
			}

			[JsonProperty("signatureMethod")]
			public string SignatureMethod
			{
				get
				{
					return signatureMethod;
				}
				set
				{
					signatureMethod = value;
				}
			}

			[JsonProperty("signatureVersion")]
			public string SignatureVersion
			{
				get
				{
					return signatureVersion;
				}
				set
				{
					signatureVersion = value;
				}
			}

			[JsonProperty("timestamp")]
			public string Timestamp
			{
				get
				{
					return timestamp;
				}
				set
				{
					timestamp = value;
				}
			}

			[JsonProperty("signature")]
			public string Signature
			{
				get
				{
					return signature;
				}
				set
				{
					signature = value;
				}
			}
		}

		private AuthParams parameters;

		[JsonProperty("action")]
		public string Action => "req";

		[JsonProperty("ch")]
		public string Channel => "auth";

		[JsonProperty("params")]
		public AuthParams Params
		{
			get
			{
				return parameters;
			}
			set
			{
				parameters = value;
			}
		}
	}
    /// <summary>
    /// Per-currency balance with its total and available amounts held as double.
    /// </summary>
    class HuobiBalance
    {
        private string currency;

        private string accountId;

        private double balance;

        private double available;

        [JsonProperty("currency")]
        public string Currency
        {
            get
            {
                return currency;
            }
            set
            {
                currency = value;
            }
        }

        [JsonProperty("accountId")]
        public string AccountId
        {
            get
            {
                return accountId;
            }
            set
            {
                accountId = value;
            }
        }

        [JsonProperty("balance")]
        public double Balance
        {
            get
            {
                return balance;
            }
            set
            {
                balance = value;
            }
        }

        [JsonProperty("available")]
        public double Available
        {
            get
            {
                return available;
            }
            set
            {
                available = value;
            }
        }
    }
    /// <summary>
    /// Holds only the order type bound to "type", which HuobiOrder inherits.
    /// </summary>
    class HuobiOrderBase
	{
		private HuobiSpotOrderType originalOrderType;

		[JsonProperty("type")]
		public HuobiSpotOrderType OriginalOrderType
		{
			get
			{
				return originalOrderType;
			}
			set
			{
				originalOrderType = value;
			}
		}
	}
    /// <summary>
    /// Order as reported back, with money fields as decimal so that exact digits are kept; Operator
    /// is stored in orderOperator because operator is a C# keyword.
    /// </summary>
    class HuobiOrder : HuobiOrderBase
	{
		private string id;

		private long accountId;

		private string symbolId;

		private decimal price;

		private decimal stopPrice;

		private decimal amount;

		private long createdAt;

		private HuobiSpotOrderState state;

		private decimal filledAmount;

		private decimal filledFees;

		private decimal filledCashAmount;

		private string orderOperator;

		private string clientOrderId;

		[JsonProperty("id")]
		public string Id
		{
			get
			{
				return id;
			}
			set
			{
				id = value;
			}
		}

		[JsonProperty("account-id")]
		public long AccountId
		{
			get
			{
				return accountId;
			}
			set
			{
				accountId = value;
			}
		}

		[JsonProperty("symbol")]
		public string SymbolId
		{
			get
			{
				return symbolId;
			}
			set
			{
				symbolId = value;
			}
		}

		[JsonProperty("price")]
		public decimal Price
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

		[JsonProperty("stop-price")]
		public decimal StopPrice
		{
			get
			{
				return stopPrice;
			}
			set
			{
				stopPrice = value;
			}
		}

		[JsonProperty("amount")]
		public decimal Amount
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

		[JsonProperty("created-at")]
		public long CreatedAt
		{
			get
			{
				return createdAt;
			}
			set
			{
				createdAt = value;
			}
		}

		[JsonProperty("state")]
		public HuobiSpotOrderState State
		{
			get
			{
				return state;
			}
			set
			{
				state = value;
			}
		}

		[JsonProperty("filled-amount")]
		public decimal FilledAmount
		{
			get
			{
				return filledAmount;
			}
			set
			{
				filledAmount = value;
			}
		}

		[JsonProperty("filled-fees")]
		public decimal FilledFees
		{
			get
			{
				return filledFees;
			}
			set
			{
				filledFees = value;
			}
		}

		[JsonProperty("filled-cash-amount")]
		public decimal FilledCashAmount
		{
			get
			{
				return filledCashAmount;
			}
			set
			{
				filledCashAmount = value;
			}
		}

		[JsonProperty("operator")]
		public string Operator
		{
			get
			{
				return orderOperator;
			}
			set
			{
				orderOperator = value;
			}
		}

		[JsonProperty("client-order-id")]
		public string ClientOrderId
		{
			get
			{
				return clientOrderId;
			}
			set
			{
				clientOrderId = value;
			}
		}
	}
    /// <summary>
    /// Outgoing order body in which amount, price and stop price are strings made by
    /// HuobiExtensions.ToHuobiString; Type and Operator are nullable, so values that are never
    /// assigned stay null.
    /// </summary>
    class HuobiPlaceOrderRequest
	{
		private string accountId;

		private string symbol;

		private HuobiSpotOrderType? type;

		private string amount;

		private string price;

		private string source;

		private string clientOrderId;

		private string stopPrice;

		private HuobiStopOperator? stopOperator;

		[JsonProperty("account-id")]
		public string AccountId
		{
			get
			{
				return accountId;
			}
			set
			{
				accountId = value;
			}
		}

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

		[JsonProperty("type")]
		public HuobiSpotOrderType? Type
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

		[JsonProperty("amount")]
		public string Amount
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

		[JsonProperty("price")]
		public string Price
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

		[JsonProperty("source")]
		public string Source
		{
			get
			{
				return source;
			}
			set
			{
				source = value;
			}
		}

		[JsonProperty("client-order-id")]
		public string ClientOrderId
		{
			get
			{
				return clientOrderId;
			}
			set
			{
				clientOrderId = value;
			}
		}

		[JsonProperty("stop-price")]
		public string StopPrice
		{
			get
			{
				return stopPrice;
			}
			set
			{
				stopPrice = value;
			}
		}

		[JsonProperty("operator")]
		public HuobiStopOperator? Operator
		{
			get
			{
				return stopOperator;
			}
			set
			{
				stopOperator = value;
			}
		}

		/// <summary>
		/// Parameterless constructor for object initializers and deserialization, leaving every
		/// field null.
		/// </summary>
		public HuobiPlaceOrderRequest()
		{
		}

		/// <summary>
		/// Fills the fields every order needs; Symbol comes from symbolInfo.HuobiSymbolId, so a
		/// null symbolInfo throws NullReferenceException here.
		/// </summary>
		public HuobiPlaceOrderRequest(HuobiSymbol symbolInfo, string accountIdValue, double amountValue)
		{
			AccountId = accountIdValue;
			Symbol = symbolInfo.HuobiSymbolId;
			Amount = HuobiExtensions.ToHuobiString(amountValue);
		}

		/// <summary>
		/// Maps Side and TimeInForce onto a market order type: IOC gives Buy_IOC or Sell_IOC, and
		/// GTC gives BuyMarket or SellMarket. Any other pair, such as Sell with FOK, returns the
		/// request with Type still null, and no price is set.
		/// </summary>
		internal static HuobiPlaceOrderRequest CreateMarketOrder(HuobiSymbol symbolInfo, string accountIdValue, double amountValue, Side side, TimeInForce timeInForce)
		{
			HuobiPlaceOrderRequest request = new HuobiPlaceOrderRequest(symbolInfo, accountIdValue, amountValue);
			switch (side)
			{
				case Side.Buy:
					switch (timeInForce)
					{
						case TimeInForce.IOC:
							request.Type = HuobiSpotOrderType.Buy_IOC;
							break;
						case TimeInForce.GTC:
							request.Type = HuobiSpotOrderType.BuyMarket;
							break;
					}
					break;

				case Side.Sell:
					switch (timeInForce)
					{
						case TimeInForce.IOC:
							request.Type = HuobiSpotOrderType.Sell_IOC;
							break;
						case TimeInForce.GTC:
							request.Type = HuobiSpotOrderType.SellMarket;
							break;
					}
					break;
			}
			return request;
		}

		/// <summary>
		/// Sets Price, then picks the order type, checking postOnly first so that it overrides
		/// timeInForce; Buy with FOK and postOnly true yields BuyLimitMaker. Without postOnly, FOK
		/// and GTC map to the _FOK and plain limit types, and any other value, such as IOC, leaves
		/// Type null.
		/// </summary>
		internal static HuobiPlaceOrderRequest CreateLimitOrder(HuobiSymbol symbolInfo, string accountIdValue, double priceValue, double amountValue, Side side, TimeInForce timeInForce, bool postOnly = false)
		{
			HuobiPlaceOrderRequest request = new HuobiPlaceOrderRequest(symbolInfo, accountIdValue, amountValue)
			{
				Price = HuobiExtensions.ToHuobiString(priceValue)
			};
			switch (side)
			{
				case Side.Buy:
					if (postOnly)
					{
						request.Type = HuobiSpotOrderType.BuyLimitMaker;
						// This break leaves the whole Buy case, so the time-in-force switch below
						// is skipped.
						break;
					}
					switch (timeInForce)
					{
						case TimeInForce.FOK:
							request.Type = HuobiSpotOrderType.BuyLimit_FOK;
							break;
						case TimeInForce.GTC:
							request.Type = HuobiSpotOrderType.BuyLimit;
							break;
					}
					break;

				case Side.Sell:
					if (postOnly)
					{
						request.Type = HuobiSpotOrderType.SellLimitMaker;
						break;
					}
					switch (timeInForce)
					{
						case TimeInForce.FOK:
							request.Type = HuobiSpotOrderType.SellLimit_FOK;
							break;
						case TimeInForce.GTC:
							request.Type = HuobiSpotOrderType.SellLimit;
							break;
					}
					break;
			}
			return request;
		}
	}
    /// <summary>
    /// Balance-change event that adds error, change and account details to HuobiBalance; every
    /// added field is nullable, so JSON members that are absent stay null rather than zero.
    /// </summary>
    class HuobiBalanceUpdate : HuobiBalance
	{
		private int? errorCode;

		private string? errorMessage;

		private string? changeType;

		private string? accountType;

		private long? changeTime;

		[JsonProperty("errCode")]
		public int? ErrorCode
		{
			get
			{
				return errorCode;
			}
			set
			{
				errorCode = value;
			}
		}

		[JsonProperty("errMessage")]
		public string? ErrorMessage
		{
			get
			{
				return errorMessage;
			}
			set
			{
				errorMessage = value;
			}
		}

		[JsonProperty("changeType")]
		public string? ChangeType
		{
			get
			{
				return changeType;
			}
			set
			{
				changeType = value;
			}
		}

		[JsonProperty("accountType")]
		public string? AccountType
		{
			get
			{
				return accountType;
			}
			set
			{
				accountType = value;
			}
		}

		[JsonProperty("changeTime")]
		public long? ChangeTime
		{
			get
			{
				return changeTime;
			}
			set
			{
				changeTime = value;
			}
		}
	}
}
