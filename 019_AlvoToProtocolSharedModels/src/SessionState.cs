/*
 * Protobuf enum of session states, with OriginalName keeping the proto value names.
 */
using Google.Protobuf.Reflection;

namespace AlvoTo.Protocol.Shared.Models;

public enum SessionState
{
    /// <summary>
    /// Zero is the proto3 default, so an unset state reads as Undefined.
    /// </summary>
    [OriginalName("UNDEFINED")] Undefined = 0,
    [OriginalName("OPENED")] Opened = 1,
    [OriginalName("CLOSED")] Closed = 2
}
