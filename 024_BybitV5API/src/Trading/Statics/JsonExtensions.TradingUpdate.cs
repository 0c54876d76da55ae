using BybitV5API.API.Models;
using BybitV5API.API.Responses;
using System.Text.Json;

namespace BybitV5API.Trading.Statics;


public static partial class JsonExtensions
{
    /// <summary>
    /// Convert JSON to wallet event
    /// </summary>
    /// <param name="data">JSON data</param>
    /// <param name="options">Deserialization options</param>
    /// <returns>Event</returns>
    public static BybitWalletBalance ToBybitWalletBalance(this JsonElement data, JsonSerializerOptions options)
    {
        // Deserialize returns null only when the element is the JSON literal null. That case is
        // turned into an ArgumentException, so callers never get a null wallet. Malformed content
        // surfaces as a JsonException from the serializer instead.
        return data.Deserialize<BybitWalletBalance>(options) ??
            throw new ArgumentException("Unable to deserialize event response");
    }

    /// <summary>
    /// Convert JSON to wallet event
    /// </summary>
    /// <param name="data">JSON data</param>
    /// <param name="options">Deserialization options</param>
    /// <returns>Event</returns>
    public static BybitWalletBalance[] ToBybitWalletBalances(this JsonElement data, JsonSerializerOptions options)
    {
        // An empty JSON array yields an empty array, not an exception; only a JSON null throws
        // here.
        return data.Deserialize<BybitWalletBalance[]>(options) ??
            throw new ArgumentException("Unable to deserialize event response");
    }

    /// <summary>
    /// Convert JSON to position event
    /// </summary>
    /// <param name="data">JSON data</param>
    /// <param name="options">Deserialization options</param>
    /// <returns>Event</returns>
    public static BybitPosition ToBybitPosition(this JsonElement data, JsonSerializerOptions options)
    {
        // A JSON null becomes an ArgumentException, so the return value is never null.
        return data.Deserialize<BybitPosition>(options) ??
            throw new ArgumentException("Unable to deserialize event response");
    }

    /// <summary>
    /// Convert JSON to positions event
    /// </summary>
    /// <param name="data">JSON data</param>
    /// <param name="options">Deserialization options</param>
    /// <returns>Event</returns>
    public static BybitPosition[] ToBybitPositions(this JsonElement data, JsonSerializerOptions options)
    {
        // An empty array passes through as an empty result; only a JSON null throws.
        return data.Deserialize<BybitPosition[]>(options) ??
            throw new ArgumentException("Unable to deserialize event response");
    }

    /// <summary>
    /// Convert JSON to order event
    /// </summary>
    /// <param name="data">JSON data</param>
    /// <param name="options">Deserialization options</param>
    /// <returns>Event</returns>
    public static BybitOrder ToBybitOrder(this JsonElement data, JsonSerializerOptions options)
    {
        // A JSON null becomes an ArgumentException, so the return value is never null.
        return data.Deserialize<BybitOrder>(options) ??
            throw new ArgumentException("Unable to deserialize event response");
    }

    /// <summary>
    /// Convert JSON to orders event
    /// </summary>
    /// <param name="data">JSON data</param>
    /// <param name="options">Deserialization options</param>
    /// <returns>Event</returns>
    public static BybitOrder[] ToBybitOrders(this JsonElement data, JsonSerializerOptions options)
    {
        // An empty array passes through as an empty result; only a JSON null throws.
        return data.Deserialize<BybitOrder[]>(options) ??
            throw new ArgumentException("Unable to deserialize event response");
    }

    /// <summary>
    /// Convert JSON to execution event
    /// </summary>
    /// <param name="data">JSON data</param>
    /// <param name="options">Deserialization options</param>
    /// <returns>Event</returns>
    public static BybitExecution ToBybitExecution(this JsonElement data, JsonSerializerOptions options)
    {
        // A JSON null becomes an ArgumentException, so the return value is never null.
        return data.Deserialize<BybitExecution>(options) ??
            throw new ArgumentException("Unable to deserialize event response");
    }

    /// <summary>
    /// Convert JSON to executions event
    /// </summary>
    /// <param name="data">JSON data</param>
    /// <param name="options">Deserialization options</param>
    /// <returns>Event</returns>
    public static BybitExecution[] ToBybitExecutions(this JsonElement data, JsonSerializerOptions options)
    {
        // An empty array passes through as an empty result; only a JSON null throws.
        return data.Deserialize<BybitExecution[]>(options) ??
            throw new ArgumentException("Unable to deserialize event response");
    }
}
