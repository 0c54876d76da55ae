/*
 * Custom message with no payload; MessageId returns the MESSAGE_ID constant so receivers can match
 * on it.
 */
using ProtoBuf;
using TradingPlatform.BusinessLayer.Integration;

namespace EmulatorBasedHelper.CustomMessages;

[ProtoContract]
public class CustomMessageAllQuotesHaveBeenSent : CustomMessage
{
    public const int MESSAGE_ID = 666;
    public override int MessageId => CustomMessageAllQuotesHaveBeenSent.MESSAGE_ID;
}
