/*
 * Protobuf enum naming the client-side type of an instrument, mostly spread shapes, with Unknown
 * as value 0 so a default or unset field reads as Unknown.
 */
using ProtoBuf;

namespace SymbolBrowsing2;

[ProtoContract()]
public enum InstrumentClientType
{
	/// <summary>
	/// ProtoEnum Name gives the schema name, but the number is what gets serialized, so numbers
	/// must never change.
	/// </summary>
	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_UNKNOWN")]
	InstrumentClientTypeUnknown = 0,

	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_BUNDLE")]
	InstrumentClientTypeSpreadBundle = 1,

	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_CONDOR")]
	InstrumentClientTypeSpreadCondor = 2,

	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_DOUBLE_BUTTERFLY")]
	InstrumentClientTypeSpreadDoubleButterfly = 3,

	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_FUTURES_INTER_COMMODITY")]
	InstrumentClientTypeSpreadFuturesInterCommodity = 4,

	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_BUTTERFLY")]
	InstrumentClientTypeSpreadButterfly = 5,

	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_PACK")]
	InstrumentClientTypeSpreadPack = 6,

	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_PACK_BUTTERFLY")]
	InstrumentClientTypeSpreadPackButterfly = 7,

	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_REDUCED_TICK_CALENDAR")]
	InstrumentClientTypeSpreadReducedTickCalendar = 8,

	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_CALENDAR")]
	InstrumentClientTypeSpreadCalendar = 9,

	/// <summary>
	/// Numbering jumps from 9 to 11; no member has value 10.
	/// </summary>
	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_STRIP")]
	InstrumentClientTypeSpreadStrip = 11,

	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_REVERSE_CALENDAR")]
	InstrumentClientTypeSpreadReverseCalendar = 12,

	/// <summary>
	/// 14 follows 12; no member has value 13, so new members must not reuse these gaps.
	/// </summary>
	[ProtoEnum(Name = @"INSTRUMENT_CLIENT_TYPE_SPREAD_MONTH_VS_PACK")]
	InstrumentClientTypeSpreadMonthVsPack = 14
}
