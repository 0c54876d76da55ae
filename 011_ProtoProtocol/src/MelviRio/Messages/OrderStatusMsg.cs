/*
 * Carries the outcome of an order request, and FormattedError picks one error text from it. It
 * returns the override error if that is non-empty, otherwise the first non-empty order reason,
 * otherwise the first non-empty bracket reason, and otherwise null.
 */
using System.Collections.Generic;

namespace MelviRio.Messages;

internal class OrderStatusMsg
{
    public IList<ProtoProtocol.OrderInfoMsg>? OrderInfos { get; init; }
    public IList<ProtoProtocol.BracketInfoMsg>? BracketsInfos { get; init; }
    public string? OverrideError { get; init; }
    public long RequestId { get; init; }

    public string? FormattedError
    {
        get
        {
            if (!string.IsNullOrEmpty(OverrideError)) return OverrideError;

            var orderInfoMsgWithReason = OrderInfos?.FirstOrDefault(n => !string.IsNullOrEmpty(n.Reason));
            if (orderInfoMsgWithReason != null) return orderInfoMsgWithReason.Reason;

            var bracketInfoMsgWithReason = BracketsInfos?.FirstOrDefault(n => !string.IsNullOrEmpty(n.Reason));
            if (bracketInfoMsgWithReason != null) return bracketInfoMsgWithReason.Reason;

            return null;
        }
    }
}
