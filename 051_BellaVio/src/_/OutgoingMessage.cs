/*
 * Stamps each new outgoing message with the next MID from a shared static counter, starting at 1;
 * Interlocked gives constructors running at the same time distinct values.
 */
#nullable enable
using System.Threading;

namespace 낭;

internal class OutgoingMessage : MessageBase
{
    static long lastMessageId;

    public OutgoingMessage()
    {
        MId = Interlocked.Increment(ref lastMessageId);
    }
}
