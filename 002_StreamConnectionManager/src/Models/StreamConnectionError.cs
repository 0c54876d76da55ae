/*
 * Error record holding a text and an optional code; the exception constructor uses the innermost
 * message and a criticality flag.
 */
using StreamConnectionManager.Extensions;

namespace StreamConnectionManager.Models;

public record StreamConnectionError(string Text)
{
    public StreamConnectionError(Exception ex, bool isCritical = false) : this(ex.GetMessageRecursive())
    {
        IsCritical = isCritical;
    }

    public int? Code { get; init; }
    public bool IsCritical { get; init; }
}
