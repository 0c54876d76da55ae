/*
 * Serializes a modify-order request into a flat JSON object whose numeric values are written as
 * strings, and refuses to deserialize one. Symbol id, order id and category are always written.
 * Every other field is added only when it has a value, so any modification left unset is omitted
 * from the body instead of being sent as null. Doubles are formatted with the invariant culture.
 */
using System;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;
using BybitV5API.API.Requests;
using BybitV5API.Utils;

namespace BybitV5API.API.JsonConverters;

public sealed class BybitModifyOrderRequestJsonConverter : JsonConverter<BybitModifyOrderRequest>
{
	public override BybitModifyOrderRequest Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
	{
		throw new NotSupportedException("Deserialization is not supported for BybitModifyOrderRequest.");
	}

	public override void Write(Utf8JsonWriter writer, BybitModifyOrderRequest request, JsonSerializerOptions options)
	{
		if (request == null)
		{
			writer.WriteNullValue();
			return;
		}
		writer.WriteStartObject();
		writer.WriteString("symbol", request.Symbol.BybitSymbolId);
		writer.WriteString("orderId", request.OrderId);
		writer.WriteString("category", request.Symbol.Category.GetEnumMember());
		// Each optional value is guarded by HasValue before .Value is read, which also keeps the
		// object free of null entries.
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
		if (request.StopLoss.HasValue)
		{
			writer.WriteString("stopLoss", ToInvariantString(request.StopLoss.Value));
		}
		if (request.TakeProfit.HasValue)
		{
			writer.WriteString("takeProfit", ToInvariantString(request.TakeProfit.Value));
		}
		// Trigger-type enums are written as their enum-member strings through GetEnumMember, not
		// as their numeric values.
		if (request.TakeProfitTriggerType.HasValue)
		{
			writer.WriteString("tpTriggerBy", request.TakeProfitTriggerType.GetEnumMember());
		}
		if (request.StopLossTriggerType.HasValue)
		{
			writer.WriteString("slTriggerBy", request.StopLossTriggerType.GetEnumMember());
		}
		if (request.TriggerPriceType.HasValue)
		{
			writer.WriteString("triggerBy", request.TriggerPriceType.GetEnumMember());
		}
		writer.WriteEndObject();
	}

	/// <summary>
	/// Formats with the invariant culture, so 0.25 is written as "0.25" and never as "0,25".
	/// </summary>
	private static string ToInvariantString(double value)
	{
		return value.ToString(CultureInfo.InvariantCulture);
	}
}
