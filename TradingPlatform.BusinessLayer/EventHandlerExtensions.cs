namespace TradingPlatform.BusinessLayer;

public static class EventHandlerExtensions
{
    /// <summary>Calls every handler of the event; one that throws is logged and the others still run.</summary>
    public static void InvokeSafely<T>(this EventHandler<T> handler, object sender, T args)
    {
        if (handler == null)
            return;
        foreach (EventHandler<T> single in handler.GetInvocationList())
        {
            try
            {
                single(sender, args);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
    }
}
