/*
 * Custom message carrying a single DateTime, LastQuoteTime, as protobuf field 1; MessageId returns
 * the MESSAGE_ID constant for matching.
 */
using ProtoBuf;
using System;
using TradingPlatform.BusinessLayer.Integration;

namespace EmulatorBasedHelper.CustomMessages;

[ProtoContract]
public class CustomMessageEmulatorProgress : CustomMessage
{
    public const int MESSAGE_ID = 667;
    public override int MessageId => CustomMessageEmulatorProgress.MESSAGE_ID;
    [ProtoMember(1)]
    public DateTime LastQuoteTime { get; set; }
}
