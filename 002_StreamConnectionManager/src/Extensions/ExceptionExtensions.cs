/*
 * Returns the innermost exception's message by following InnerException down, or empty for null.
 */
namespace StreamConnectionManager.Extensions;

public static class ExceptionExtensions
{
    public static string GetMessageRecursive(this Exception exception) =>
        exception?.InnerException?.GetMessageRecursive() ?? exception?.Message ?? string.Empty;
}
