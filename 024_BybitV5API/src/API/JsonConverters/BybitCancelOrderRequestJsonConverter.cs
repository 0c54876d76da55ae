/*
 * Serializes a cancel-order request as a flat JSON object of string fields and refuses to
 * deserialize one. The request's Symbol supplies both the exchange symbol id and the category, so
 * Symbol must be non-null. orderId is always written, while orderFilter is written only when it
 * has a value.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;
using BybitV5API.API.Requests;
using BybitV5API.Utils;

namespace BybitV5API.API.JsonConverters;

public sealed class BybitCancelOrderRequestJsonConverter : JsonConverter<BybitCancelOrderRequest>
{
	public override BybitCancelOrderRequest Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
	{
		throw new NotSupportedException("Deserialization is not supported for $BybitCancelOrderRequest.");
	}

	public override void Write(Utf8JsonWriter writer, BybitCancelOrderRequest request, JsonSerializerOptions options)
	{
		// A null request is written as a JSON null literal rather than as an empty object.
		if (request == null)
		{
			writer.WriteNullValue();
			return;
		}
		writer.WriteStartObject();
		writer.WriteString("symbol", request.Symbol.BybitSymbolId);
		writer.WriteString("orderId", request.OrderId);
		writer.WriteString("category", request.Symbol.Category.GetEnumMember());
		if (request.OrderFilter.HasValue)
		{
			writer.WriteString("orderFilter", request.OrderFilter.GetEnumMember());
		}
		writer.WriteEndObject();
	}
}
