/*
 * Protobuf enum of weekdays numbered Sunday 0 through Saturday 6, the numbering System.DayOfWeek
 * uses, so a cast converts between them; inside this namespace the name shadows System.DayOfWeek.
 */
using ProtoBuf;

namespace TradingSession2;

[ProtoContract()]
public enum DayOfWeek
{
	[ProtoEnum(Name = @"DAY_OF_WEEK_SUNDAY")]
	DayOfWeekSunday = 0,

	[ProtoEnum(Name = @"DAY_OF_WEEK_MONDAY")]
	DayOfWeekMonday = 1,

	[ProtoEnum(Name = @"DAY_OF_WEEK_TUESDAY")]
	DayOfWeekTuesday = 2,

	[ProtoEnum(Name = @"DAY_OF_WEEK_WEDNESDAY")]
	DayOfWeekWednesday = 3,

	[ProtoEnum(Name = @"DAY_OF_WEEK_THURSDAY")]
	DayOfWeekThursday = 4,

	[ProtoEnum(Name = @"DAY_OF_WEEK_FRIDAY")]
	DayOfWeekFriday = 5,

	[ProtoEnum(Name = @"DAY_OF_WEEK_SATURDAY")]
	DayOfWeekSaturday = 6
}
