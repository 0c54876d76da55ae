/*
 * Serializes a place-order request into a flat JSON object whose values are all written as
 * strings, and refuses to deserialize one. Only symbol and category are always written, both taken
 * from the request's Symbol. Every other field is added only when it is set: enums go out as their
 * enum-member strings and numbers as invariant-culture text. Booleans go out as the strings "true"
 * and "false", except isLeverage, which is written as "1" or "0".
 */
using System;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;
using BybitV5API.API.Requests;
using BybitV5API.Utils;

namespace BybitV5API.API.JsonConverters;

public class BybitPlaceOrderRequestJsonConverter : JsonConverter<BybitPlaceOrderRequest>
{
	public override BybitPlaceOrderRequest Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
	{
		throw new NotSupportedException("Deserialization is not supported for BybitPlaceOrderRequest.");
	}

	public override void Write(Utf8JsonWriter writer, BybitPlaceOrderRequest request, JsonSerializerOptions options)
	{
		// A null request produces a JSON null literal instead of an object.
		if (request == null)
		{
			writer.WriteNullValue();
			return;
		}
		writer.WriteStartObject();
		writer.WriteString("symbol", request.Symbol.BybitSymbolId);
		writer.WriteString("category", request.Symbol.Category.GetEnumMember());
		if (request.Side.HasValue)
		{
			writer.WriteString("side", request.Side.GetEnumMember());
		}
		if (request.OrderType.HasValue)
		{
			writer.WriteString("orderType", request.OrderType.GetEnumMember());
		}
		if (request.TimeInForce.HasValue)
		{
			writer.WriteString("timeInForce", request.TimeInForce.GetEnumMember());
		}
		// The position index is cast to short and written as its number in text, so an enum value
		// of 1 is sent as "1" rather than as its name.
		if (request.PositionIdx.HasValue)
		{
			writer.WriteString("positionIdx", ToInvariantString((short)request.PositionIdx.Value));
		}
		if (request.Quantity.HasValue)
		{
			writer.WriteString("qty", ToInvariantString(request.Quantity.Value));
		}
		if (request.Price.HasValue)
		{
			writer.WriteString("price", ToInvariantString(request.Price.Value));
		}
		if (request.TriggerPrice.HasValue)
		{
			writer.WriteString("triggerPrice", ToInvariantString(request.TriggerPrice.Value));
		}
		// Unlike the nullable fields, the link id is skipped when it is an empty string as well as
		// when it is null.
		if (!string.IsNullOrEmpty(request.OrderLinkId))
		{
			writer.WriteString("orderLinkId", request.OrderLinkId);
		}
		if (request.StopLoss.HasValue)
		{
			writer.WriteString("stopLoss", ToInvariantString(request.StopLoss.Value));
		}
		if (request.TakeProfit.HasValue)
		{
			writer.WriteString("takeProfit", ToInvariantString(request.TakeProfit.Value));
		}
		// The trigger direction is sent as the string form of its underlying integer value, not as
		// an enum-member name.
		if (request.TriggerDirection.HasValue)
		{
			writer.WriteString("triggerDirection", ToInvariantString((int)request.TriggerDirection.Value));
		}
		if (request.OrderFilter.HasValue)
		{
			writer.WriteString("orderFilter", request.OrderFilter.GetEnumMember());
		}
		if (request.TriggerPriceType.HasValue)
		{
			writer.WriteString("triggerBy", request.TriggerPriceType.GetEnumMember());
		}
		if (request.TakeProfitTriggerType.HasValue)
		{
			writer.WriteString("tpTriggerBy", request.TakeProfitTriggerType.GetEnumMember());
		}
		if (request.StopLossTriggerType.HasValue)
		{
			writer.WriteString("slTriggerBy", request.StopLossTriggerType.GetEnumMember());
		}
		if (request.ReduceOnly.HasValue)
		{
			// These flags are quoted strings, so the body contains "reduceOnly":"true" rather than
			// a JSON boolean.
			writer.WriteString("reduceOnly", request.ReduceOnly.Value ? "true" : "false");
		}
		if (request.CloseOnTrigger.HasValue)
		{
			writer.WriteString("closeOnTrigger", request.CloseOnTrigger.Value ? "true" : "false");
		}
		if (request.IsLeverage.HasValue)
		{
			// isLeverage uses "1" and "0" instead of "true" and "false", unlike the two flags
			// above it.
			writer.WriteString("isLeverage", request.IsLeverage.Value ? "1" : "0");
		}
		writer.WriteEndObject();
	}

	/// <summary>
	/// One overload per numeric type keeps every value culture-independent, so 0.5 always becomes
	/// "0.5".
	/// </summary>
	private static string ToInvariantString(short value)
	{
		return value.ToString(CultureInfo.InvariantCulture);
	}

	private static string ToInvariantString(int value)
	{
		return value.ToString(CultureInfo.InvariantCulture);
	}

	private static string ToInvariantString(double value)
	{
		return value.ToString(CultureInfo.InvariantCulture);
	}
}
