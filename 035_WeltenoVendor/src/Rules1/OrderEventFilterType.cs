/*
 * Protobuf enum of order-event filter kinds; its only member is 1.
 */
using ProtoBuf;

namespace Rules1;

[ProtoContract()]
public enum OrderEventFilterType
{
	[ProtoEnum(Name = @"ORDER_EVENT_FILTER_TYPE_CONTRIBUTOR_ID")]
	OrderEventFilterTypeContributorId = 1
}
