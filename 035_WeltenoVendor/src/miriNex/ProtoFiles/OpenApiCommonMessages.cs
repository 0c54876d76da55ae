#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

#region Messages
namespace miriNex.ProtoFiles
{
[global::ProtoBuf.ProtoContract()]
public enum ProtoOATradingMode
{
[global::ProtoBuf.ProtoEnum(Name = @"ENABLED")]
        Enabled = 0,
[global::ProtoBuf.ProtoEnum(Name = @"DISABLED_WITHOUT_PENDINGS_EXECUTION")]
        DisabledWithoutPendingsExecution = 1,
        [global::ProtoBuf.ProtoEnum(Name = @"DISABLED_WITH_PENDINGS_EXECUTION")]
        DisabledWithPendingsExecution = 2,
        [global::ProtoBuf.ProtoEnum(Name = @"CLOSE_ONLY_MODE")]
        CloseOnlyMode = 3
}

[global::ProtoBuf.ProtoContract()]
public enum ProtoOATimeInForce
{
[global::ProtoBuf.ProtoEnum(Name = @"GOOD_TILL_DATE")]
        GoodTillDate = 1,
[global::ProtoBuf.ProtoEnum(Name = @"GOOD_TILL_CANCEL")]
        GoodTillCancel = 2,
        [global::ProtoBuf.ProtoEnum(Name = @"IMMEDIATE_OR_CANCEL")]
        ImmediateOrCancel = 3,
        [global::ProtoBuf.ProtoEnum(Name = @"FILL_OR_KILL")]
        FillOrKill = 4,
        [global::ProtoBuf.ProtoEnum(Name = @"MARKET_ON_OPEN")]
        MarketOnOpen = 5
}

[global::ProtoBuf.ProtoContract()]
public enum ProtoOATotalMarginCalculationType
{
[global::ProtoBuf.ProtoEnum(Name = @"MAX")]
        Max = 0,
[global::ProtoBuf.ProtoEnum(Name = @"SUM")]
        Sum = 1,
        [global::ProtoBuf.ProtoEnum(Name = @"NET")]
        Net = 2
}

[global::ProtoBuf.ProtoContract()]
public enum ProtoOATradeSide
{
[global::ProtoBuf.ProtoEnum(Name = @"BUY")]
        Buy = 1,
[global::ProtoBuf.ProtoEnum(Name = @"SELL")]
        Sell = 2
}

/// <summary>
/// Trendbar period.
///</summary>
[global::ProtoBuf.ProtoContract()]
public enum ProtoOATrendbarPeriod
{
/// <summary>
/// Values are ordinal codes, not lengths: M10 is 6 and H1 is 9, so the number is not a count of
/// minutes. Members without a ProtoEnum Name use their own name, while Mn1 carries MN1 explicitly.
/// </summary>
M1 = 1,
        M2 = 2,
        M3 = 3,
        M4 = 4,
        M5 = 5,
        M10 = 6,
        M15 = 7,
        M30 = 8,
        H1 = 9,
        H4 = 10,
        H12 = 11,
        D1 = 12,
        W1 = 13,
        [global::ProtoBuf.ProtoEnum(Name = @"MN1")]
        Mn1 = 14
}

[global::ProtoBuf.ProtoContract()]
public enum ProtoPayloadType
{
[global::ProtoBuf.ProtoEnum(Name = @"PROTO_MESSAGE")]
        ProtoMessage = 5,
[global::ProtoBuf.ProtoEnum(Name = @"ERROR_RES")]
        ErrorRes = 50,
        [global::ProtoBuf.ProtoEnum(Name = @"HEARTBEAT_EVENT")]
        HeartbeatEvent = 51
}
}

#endregion

#pragma warning restore 1591, 0612, 3021, 8981
#endregion
