/*
 * Builds order request parameters as a string dictionary. Each write-only property stores one
 * named parameter, formatting numbers with the invariant culture and enums by their EnumMember
 * text, and setting the same property twice overwrites its entry. The private constructor forces
 * creation through CreatePlaceOrder or CreateModifyOrder, which return the same class behind
 * narrower interfaces, so callers see only the fields of that request kind. BuildUriString can
 * then turn the dictionary into a query string.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Bitmex.Api.Extensions;

namespace Bitmex.Api.Business.Requests
{
	public class BitmexRequest : Dictionary<string, string>, IBitmexPlaceOrderRequest, IBitmexModifyOrderRequest
	{
		public string Symbol { set => SetParameter("symbol", value); }

		public string OrderId { set => SetParameter("orderID", value); }

		/// <summary>
		/// Side uses ToString, which matches the wire text because the BitmexSide member names
		/// equal their EnumMember values.
		/// </summary>
		public BitmexSide Side { set => SetParameter("side", value.ToString()); }

		public BitmexOrderType OrderType { set => SetParameter("ordType", ((Enum)value).GetEnumMember()); }

		public BitmexTimeInForce TimeInForce { set => SetParameter("timeInForce", ((Enum)value).GetEnumMember()); }

		public string Strategy { set => SetParameter("strategy", value.ToString()); }

		/// <summary>
		/// The invariant culture keeps a dot as the decimal separator, so 0.5 is sent as 0.5 on any
		/// machine.
		/// </summary>
		public double OrderQuantity { set => SetParameter("orderQty", value.ToString(CultureInfo.InvariantCulture)); }

		public double DisplayQuantity { set => SetParameter("displayQty", value.ToString(CultureInfo.InvariantCulture)); }

		public double Price { set => SetParameter("price", value.ToString(CultureInfo.InvariantCulture)); }

		public double StopPrice { set => SetParameter("stopPx", value.ToString(CultureInfo.InvariantCulture)); }

		public BitmexPegPriceType PegPriceType { set => SetParameter("pegPriceType", ((Enum)value).GetEnumMember()); }

		public double PegOffsetValue { set => SetParameter("pegOffsetValue", value.ToString(CultureInfo.InvariantCulture)); }

		/// <summary>
		/// The instructions are joined with commas, so two items a and b become the single value
		/// a,b.
		/// </summary>
		public string[] ExecutionInstructions { set => SetParameter("execInst", string.Join(",", value)); }

		public string Text { set => SetParameter("text", value); }

		private BitmexRequest()
		{
		}


		private void SetParameter(string key, string value)
		{
			this[key] = value;
		}


		public static IBitmexPlaceOrderRequest CreatePlaceOrder()
		{
			return new BitmexRequest();
		}

		public static IBitmexModifyOrderRequest CreateModifyOrder()
		{
			return new BitmexRequest();
		}
	}

	public interface IBitmexOrderRequest: IDictionary<string, string>
	{
		string Text { set; }
	}

	public interface IBitmexPlaceOrderRequest: IBitmexOrderRequest
	{
		string Symbol { set; }
		BitmexSide Side { set; }
		BitmexOrderType OrderType { set; }
		BitmexTimeInForce TimeInForce { set; }
		string Strategy { set; }
		double OrderQuantity { set; }
		double DisplayQuantity { set; }
		double Price { set; }
		double StopPrice { set; }
		BitmexPegPriceType PegPriceType { set; }
		double PegOffsetValue { set; }
		string[] ExecutionInstructions { set; }
	}

	public interface IBitmexModifyOrderRequest: IBitmexOrderRequest
	{
		string OrderId { set; }
		double OrderQuantity { set; }
		double Price { set; }
		double StopPrice { set; }
		BitmexPegPriceType PegPriceType { set; }
		double PegOffsetValue { set; }
	}
}
