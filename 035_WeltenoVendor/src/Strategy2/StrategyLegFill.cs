/*
 * Protobuf message recording one fill on a strategy leg: the leg order id, its execution id and
 * the filled quantity, all marked required.
 */
using ProtoBuf;

namespace Strategy2
{
    [ProtoContract]
    public class StrategyLegFill :
      global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
        }

        [ProtoMember(1, Name = "leg_order_id", IsRequired = true)]
        public string LegOrderId { get; set; }

        [ProtoMember(2, Name = "leg_execution_id", IsRequired = true)]
        public string LegExecutionId { get; set; }

        /// <summary>
        /// Quantity is a double, so fractional amounts are carried as they are.
        /// </summary>
        [ProtoMember(3, Name = "qty", IsRequired = true)]
        public double Qty { get; set; }
    }
}
