namespace TradingPlatform.BusinessLayer;

public static class ExceptionExtensions
{
    /// <summary>The messages of an exception and of its inner exceptions, outermost first.</summary>
    public static string GetFullMessageRecursive(this Exception exception)
    {
        var messages = new List<string>();
        for (var e = exception; e != null; e = e.InnerException)
            messages.Add(e.Message);
        return string.Join(" -> ", messages);
    }

    /// <summary>The messages of the exception and its inner exceptions (as GetFullMessageRecursive).</summary>
    public static string GetMessageRecursive(this Exception exception) => exception.GetFullMessageRecursive();
}
