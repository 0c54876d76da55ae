/*
 * One order-book level as a protobuf contract: price, size and entry identifier.
 */
using ProtoBuf;
namespace EmulatorBasedHelper
{
	[ProtoContract]
	public sealed class PriceLevelItem
	{
		[ProtoMember(1)]
		public double Price { get; set; }
		[ProtoMember(2)]
		public double Size { get; set; }
		[ProtoMember(3)]
		public string Id { get; set; }
	}
}
