using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// Reply of a cancel-all call: either the cancelled orders (spot and margin reply with an array) or
/// only a code and message (futures). Read by BinanceCancelAllOrdersResultConverter.
/// </summary>
[DataContract]
public class BinanceCancelAllOrdersResult : BinanceResult
{
    public BinanceOrder[] Orders { get; set; }

    public override string ToString() => Orders != null ? $"{Orders.Length} orders" : base.ToString();
}
