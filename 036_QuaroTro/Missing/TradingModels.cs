// The part's absent order-model base and enums, written from their uses in API/Models/Models.cs and the part's files.
using System.Text.Json.Serialization;

namespace QuaroTro.API.Models
{
    /// <summary>Base of the exchange's JSON objects (the order model derives from it).</summary>
    internal abstract class QuavaBexObject { }
}

namespace QuaroTro.API
{
    [JsonConverter(typeof(JsonStringEnumConverter))]
    internal enum QuavaBexOrderType { Limit, Market, Stop, StopLimit, StopMarket, StopLoss, StopLossLimit, Take, TakeProfit, TakeProfitLimit }

    [JsonConverter(typeof(JsonStringEnumConverter))]
    internal enum QuavaBexOrderStatus { Processing, Placed, Open, Amending, Canceling, Cancelingall, Canceled, Closed, Rejected }

    [JsonConverter(typeof(JsonStringEnumConverter))]
    internal enum QuavaBexTimeInForce { Undefined, GTC, IOC, FOK, PostOnly }
}
