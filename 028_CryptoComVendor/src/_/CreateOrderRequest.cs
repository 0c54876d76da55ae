/*
 * Builds the body of a create-order request from a trading instrument and order parameters, with
 * Newtonsoft.Json key names on each property. Instances come only from the four static Create
 * overloads (market, limit, stop, stop-limit), because the constructor is private. Most setters
 * are private too, so outside this class only ClientOrderId and IsMarginTradingRequest can change
 * after creation. Fields a factory doesn't set stay null, and the two stop overloads derive the
 * order type from the side.
 */
using CryptoComVendor.API.Enums;
using Newtonsoft.Json;

namespace 넌
{
	//https://crypto.com/exch/v2_reference#private_create_order
	class CreateOrderRequest
	{
		/// <summary>
		/// Serialized as instrument_name even though it is internal, because the attribute opts it
		/// in. It reads the instrument's Id on every access and has no setter.
		/// </summary>
		[JsonProperty("instrument_name")]
		internal string SymbolId
		{
			get { return symbol.Id; }
		}

		[JsonProperty("side")]
		public CryptoComSide Side
		{
			get { return side; }
			private set { side = value; }
		}

		[JsonProperty("type")]
		public CryptoComOrderType Type
		{
			get { return type; }
			private set { type = value; }
		}

		[JsonProperty("price")]
		public double? Price
		{
			get { return price; }
			private set { price = value; }
		}

		[JsonProperty("quantity")]
		public double? Quantity
		{
			get { return quantity; }
			private set { quantity = value; }
		}

		[JsonProperty("notional")]
		public double? Notional
		{
			get { return notional; }
			private set { notional = value; }
		}

		[JsonProperty("trigger_price")]
		public double? TriggerPrice
		{
			get { return triggerPrice; }
			private set { triggerPrice = value; }
		}

		[JsonProperty("time_in_force")]
		public CryptoComTimeInForce? Tif
		{
			get { return timeInForce; }
			private set { timeInForce = value; }
		}

		[JsonProperty("exec_inst")]
		public string ExecInst
		{
			get { return execInst; }
			private set { execInst = value; }
		}

		[JsonProperty("client_oid")]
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

		/// <summary>
		/// Kept out of the JSON body, so it only steers the code that handles the request.
		/// </summary>
		[JsonIgnore]
		public bool IsMarginTradingRequest
		{
			get
			{
				return isMarginTradingRequest;
			}
			set
			{
				isMarginTradingRequest = value;
			}
		}
		
		
		CryptoComSide side;
		CryptoComOrderType type;
		double? price; //limit, stop limit price
		double? quantity; //quantity
		double? notional; //notional
		double? triggerPrice; //stop, stop limit price
		CryptoComTimeInForce? timeInForce;
		string execInst;
		string clientOrderId;
		bool isMarginTradingRequest;

		readonly 냶.ITradingInstrument symbol;

		private CreateOrderRequest(냶.ITradingInstrument symbol)
		{
			this.symbol = symbol;
		}

		#region Market
		/// <summary>
		/// Market order: sets side, type Market and quantity, and leaves price, trigger price and
		/// time in force null.
		/// </summary>
		internal static CreateOrderRequest Create(냶.ITradingInstrument symbol, CryptoComSide side, double quantity)
		{
			CreateOrderRequest request = new CreateOrderRequest(symbol)
			{
				Side = side,
				Type = CryptoComOrderType.Market,
				Quantity = quantity
			};
			return request;
		}
		#endregion Market

		#region Limit
		internal static CreateOrderRequest Create(냶.ITradingInstrument symbol, CryptoComSide side, double price, double quantity, CryptoComTimeInForce timeInForce, bool withExecInst = false)
		{
			CreateOrderRequest request = new CreateOrderRequest(symbol)
			{
				Side = side,
				Price = price,
				Type = CryptoComOrderType.Limit,
				Tif = timeInForce,
				Quantity = quantity,
			};

			// Only when withExecInst is true does exec_inst get the value from a.o.낽(); otherwise
			// it stays null.
			if (withExecInst)
			{
				request.ExecInst = a.o.낽();
			}
			return request;
		}
		#endregion Limit

		#region Stop
		/// <summary>
		/// Stop order without a limit price. A call Create(symbol, side, x, y) binds here, so x is
		/// the trigger price and y the quantity.
		/// </summary>
		internal static CreateOrderRequest Create(냶.ITradingInstrument symbol, CryptoComSide side, double triggerPrice, double quantity, bool alternateTypeMapping = false)
		{
			CreateOrderRequest request = new CreateOrderRequest(symbol)
			{
				Side = side,
				TriggerPrice = triggerPrice,
				Quantity = quantity,
			};

			// The type comes from the side. By default Sell gives StopLoss and Buy gives
			// TakeProfit, and alternateTypeMapping swaps this, e.g. a Buy with the flag set
			// becomes StopLoss.
			if (alternateTypeMapping)
			{
				if (request.Side == CryptoComSide.Buy)
				{
					request.Type = CryptoComOrderType.StopLoss;
				}
				else
				{
					request.Type = CryptoComOrderType.TakeProfit;
				}
			}
			else
			{
				// pick the type by Sell/Buy only
				if (request.Side == CryptoComSide.Sell)
				{
					request.Type = CryptoComOrderType.StopLoss;
				}
				else
				{
					request.Type = CryptoComOrderType.TakeProfit;
				}
			}

			return request;
		}
		#endregion Stop

		#region StopLimit
		/// <summary>
		/// Stop-limit order: uses the same side-to-type rule as the stop overload, with StopLimit
		/// in place of StopLoss and TakeProfitLimit in place of TakeProfit, so a Sell becomes
		/// StopLimit by default.
		/// </summary>
		internal static CreateOrderRequest Create(냶.ITradingInstrument symbol, CryptoComSide side, double price, double triggerPrice, double quantity, bool alternateTypeMapping = false)
		{
			CreateOrderRequest request = new CreateOrderRequest(symbol)
			{
				Side = side,
				Price = price,
				TriggerPrice = triggerPrice,
				Quantity = quantity,
			};

			if (alternateTypeMapping)
			{
				if (request.Side == CryptoComSide.Buy)
				{
					request.Type = CryptoComOrderType.StopLimit;
				}
				else
				{
					request.Type = CryptoComOrderType.TakeProfitLimit;
				}
			}
			else
			{
				// pick the type by Sell/Buy only
				if (request.Side == CryptoComSide.Sell)
				{
					request.Type = CryptoComOrderType.StopLimit;
				}
				else
				{
					request.Type = CryptoComOrderType.TakeProfitLimit;
				}
			}
			return request;
		}
		#endregion StopLimit
	}
}
